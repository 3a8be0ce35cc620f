using AlroRex.OpenAPIs.Interfaces;
using AlroRex.Providers.Interfaces;
using TordeNia;
using System.Threading.Tasks;

namespace AlroRex.Services.Interfaces;

/// <summary>
/// Calls run against the publisher connection configured for this organization, so neither method
/// takes an id.
/// </summary>
public interface IVelverenPublisherAuthUsersService : IVelverenCloudService<IApiClient, IVelverenTokenProvider>, IVelverenCloudService
{
    /// <summary>
    /// Returns information about the enrolled publisher connection for the organization.
    /// </summary>
    /// <param name="cancellationToken">A cancellation token to support cancelling the pending operation.</param>
    /// <returns>N/A</returns>
    Task<PublisherConnection> GetPublisherConnectionAsync(System.Threading.CancellationToken cancellationToken);

    /// <summary>
    /// Connection Heartbeat. Tests connection between publisher connection specified via ConnectionSettings and center.
    /// </summary>
    /// <param name="cancellationToken">A cancellation token to support cancelling the pending operation.</param>
    /// <returns>N/A</returns>
    Task<bool> TestPublisherConnectionAsync(System.Threading.CancellationToken cancellationToken);
}
