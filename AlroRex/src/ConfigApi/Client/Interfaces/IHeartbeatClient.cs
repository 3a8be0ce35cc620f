/*
 * One heartbeat check with a three-second default timeout, which may return null.
 */
using AlroRex.ConfigApi.Controllers;
using System.Threading.Tasks;

namespace AlroRex.ConfigApi.Client.Interfaces
{
    public interface IHeartbeatClient
    {
        Task<HeartbeatResponse?> CheckHeartbeatAsync(int timeoutInSeconds = 3);
    }
}
