/*
 * Declares token providers that return either a raw token string or a ready authentication header,
 * along with ClearToken. The generic form takes one extra argument in both getters and does not
 * inherit the plain interface, so a class offering both must implement each.
 */
using System.Net.Http.Headers;
using System.Threading;
using System.Threading.Tasks;

namespace AlroRex.Providers.Interfaces
{
    public interface IVelverenTokenProvider
    {
        Task<AuthenticationHeaderValue> GetTokenHeaderAsync(CancellationToken cancellationToken);
        Task<string> GetTokenAsync(CancellationToken cancellationToken);
        void ClearToken();
    }

    public interface IVelverenTokenProvider<Param1Type>
    {
        Task<AuthenticationHeaderValue> GetTokenHeaderAsync(CancellationToken cancellationToken, Param1Type param1);
        Task<string> GetTokenAsync(CancellationToken cancellationToken, Param1Type param1);
        void ClearToken();
    }
}
