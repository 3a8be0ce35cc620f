/*
 * Contract for checking whether the ConfigApi answers within a timeout in seconds.
 */
using System.Threading.Tasks;

namespace AlroRex.Api.Client
{
    public interface IHeartbeatClient
    {
        Task<bool> CheckHeartbeatAsync(int timeoutInSeconds = 3);
    }
}
