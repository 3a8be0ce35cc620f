using AlroRex.Cloud.Api.Users;
using AlroRex.OpenAPIs.Interfaces;
using AlroRex.Providers.Interfaces;
using System.Threading.Tasks;

namespace AlroRex.Services.Interfaces;

/// <inheritdoc/>
public interface IVelverenAnonAuthUsersService : IVelverenCloudService<IApiClient, IVelverenTokenProvider>, IVelverenCloudService
{
    /// <summary>
    /// Requests a publisher access token for the connection described by <paramref name="body"/>.
    /// </summary>
    /// <returns>A copy of Cloud.Api.Users.GetPublisherAccessTokenResponseModel</returns>
    Task<GetPublisherAccessTokenResponseModel> GetPublisherAccessTokenAsync(GetPublisherAccessTokenRequestModel body, System.Threading.CancellationToken cancellationToken);
}
