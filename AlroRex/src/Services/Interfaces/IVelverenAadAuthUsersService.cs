using AlroRex.OpenAPIs.Interfaces;
using AlroRex.Providers.Interfaces;
using System.Threading.Tasks;
using Guid = System.Guid;

namespace AlroRex.Services.Interfaces;

/// <inheritdoc/>
public interface IVelverenAadAuthUsersService<Guid> : IVelverenCloudService<IApiClient, IVelverenTokenProvider>, IVelverenCloudService
{
    /// <summary>
    /// Returns the cached user access token if available.
    /// This method requests the customer management access token from Azure AD after no token has been cached yet or the cached token is expiring after one hour.
    /// </summary>
    /// <param name="customerId">The subscription's customer ID</param>
    /// <param name="cancellationToken">A cancellation token to support cancelling the pending operation.</param>
    /// <returns>user access token</returns>
    Task<string> GetUserAccessTokenAsync(Guid customerId, System.Threading.CancellationToken cancellationToken);
}
