using AlroRex.Cloud.Api.AppCat;
using AlroRex.OpenAPIs.Interfaces;
using AlroRex.Providers.Interfaces;
using System.Collections.Generic;
using System.Collections.Immutable;
using System.Threading.Tasks;

namespace AlroRex.Services.Interfaces;

/// <inheritdoc/>
public interface IVelverenCloudCatalogService : IVelverenCloudService<IApiClient, IVelverenTokenProvider>, IVelverenCloudService
{
    /// <summary>
    /// Returns information about the specified product.
    /// </summary>
    /// <param name="productId">The VELVEREN Product GUID to query its details</param>
    /// <param name="cancellationToken">A cancellation token to support cancelling the pending operation.</param>
    /// <returns>N/A</returns>
    Task<Sdp> GetSdpByIdAsync(string productId, System.Threading.CancellationToken cancellationToken);


    /// <summary>
    /// Gets the supported products.
    /// </summary>
    /// <param name="decrypt">Whether the response should be decrypted.</param>
    /// <param name="cancellationToken">A cancellation token to support cancelling the pending operation.</param>
    /// <returns>N/A</returns>
    Task<SupportedProducts> GetSupportedProductsAsync(bool? decrypt, System.Threading.CancellationToken cancellationToken);


    /// <summary>
    /// Returns the latest update for a specified product.
    /// </summary>
    /// <param name="productId">The VELVEREN Product GUID to query its details</param>
    /// <param name="cancellationToken">A cancellation token to support cancelling the pending operation.</param>
    /// <returns>N/A</returns>
    Task<ProductUpdate> GetLatestCompletedUpdateByProductIdAsync(string productId, System.Threading.CancellationToken cancellationToken);

    /// <summary>
    /// Gets the WinGet supported products.
    /// </summary>
    /// <param name="decrypt">Whether the response should be decrypted.</param>
    /// <param name="cancellationToken">A cancellation token to support cancelling the pending operation.</param>
    /// <returns>N/A</returns>
    Task<ExternalSupportedProductsDto> GetWinGetSupportedProductsAsync(bool? decrypt, System.Threading.CancellationToken cancellationToken);

    /// <summary>
    /// Returns information about the specified product.
    /// </summary>
    /// <param name="productId">The WinGet Product name to query its details</param>
    /// <param name="cancellationToken">A cancellation token to support cancelling the pending operation.</param>
    /// <returns>N/A</returns>
    Task<ICollection<ExternalSdp>> GetWinGetSdpsByProductIdAsync(string productId, System.Threading.CancellationToken cancellationToken);

    /// <summary>
    /// Get latest revision by product / category id
    /// </summary>
    Task<ExternalSdp> GetWinGetLatestSdpByCategoryIdAsync(string productId, string categoryId, System.Threading.CancellationToken cancellationToken);

    /// <summary>
    /// Get specific revision by a update id
    /// </summary>
    Task<ExternalSdp> GetWinGetSdpByUpdateIdAsync(string productId, string updateId, System.Threading.CancellationToken cancellationToken);

    /// <summary>
    /// Returns the latest update for a specified product.
    /// </summary>
    /// <param name="productId">The VELVEREN Product GUID to query its details</param>
    /// <param name="cancellationToken">A cancellation token to support cancelling the pending operation.</param>
    /// <returns>N/A</returns>
    Task<ProductUpdate> GetLatestWinGetUpdateByProductIdAsync(string productId, System.Threading.CancellationToken cancellationToken);
}
