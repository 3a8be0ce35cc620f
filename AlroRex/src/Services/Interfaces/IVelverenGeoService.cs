using AlroRex.Cloud.Api.Geo;
using AlroRex.OpenAPIs.Interfaces;
using AlroRex.Providers.Interfaces;
using System.Collections.Generic;
using System.Threading.Tasks;

namespace AlroRex.Services.Interfaces;

/// <summary>
/// Cloud client for region data; the three calls differ only in which set of regions or user access
/// they return.
/// </summary>
public interface IVelverenGeoService : IVelverenCloudService<IApiClient, IVelverenTokenProvider>, IVelverenCloudService
{
    /// <summary>
    /// Gets data for user with access per region.
    /// </summary>
    /// <param name="cancellationToken">A cancellation token to support cancelling the pending operation.</param>
    /// <returns>N/A</returns>
    Task<ICollection<UserWithAccessPerRegionModel>> CheckUserWithAccessPerRegionAsync(System.Threading.CancellationToken cancellationToken);

    /// <summary>
    /// Gets all available regions.
    /// </summary>
    /// <param name="cancellationToken">A cancellation token to support cancelling the pending operation.</param>
    /// <returns>N/A</returns>
    Task<ICollection<Region>> GetAvailableRegionsAsync(System.Threading.CancellationToken cancellationToken);

    /// <summary>
    /// Gets all regions.
    /// </summary>
    /// <param name="cancellationToken">A cancellation token to support cancelling the pending operation.</param>
    /// <returns>N/A</returns>
    Task<ICollection<Region>> GetRegionsAsync(System.Threading.CancellationToken cancellationToken);
}
