using AlroRex.Cloud.Api.Settings;
using AlroRex.OpenAPIs.Interfaces;
using AlroRex.Providers.Interfaces;
using System;
using System.Collections.Generic;
using System.Threading.Tasks;

namespace AlroRex.Services.Interfaces;

/// <inheritdoc/>
public interface IVelverenPublisherAuthSettingsService : IVelverenCloudService<IApiClient, IVelverenTokenProvider>, IVelverenCloudService
{
    /// <summary>
    /// Returns a dictionary of per-product flags, where each key is a product ID and each value indicates whether at least one application has been created for that product.
    /// </summary>
    /// <param name="productIds">Concatenated product ids joined by comma</param>
    /// <param name="cancellationToken">A cancellation token to support cancelling the pending operation.</param>
    Task<IDictionary<string, bool>> GetIntuneProductSelectionSummaryAsync(Guid tenantId, string productIds, System.Threading.CancellationToken cancellationToken);

    /// <summary>
    /// Sets and deletes product selections for publisher connections.
    /// </summary>
    /// <param name="body">selections to change</param>
    /// <param name="cancellationToken">A cancellation token to support cancelling the pending operation.</param>
    Task<bool> SetPublisherProductSelectionsAsync(string environmentId, IEnumerable<AddProductSelectionDto> body, System.Threading.CancellationToken cancellationToken);

    /// <summary>
    /// Enables migration for tenant id
    /// </summary>
    /// <param name="scopeId">tenant id</param>
    /// <param name="cancellationToken">A cancellation token to support cancelling the pending operation.</param>
    Task EnablePublisherMigrationAsync(string scopeId, System.Threading.CancellationToken cancellationToken);

    /// <summary>
    /// enable/disable product migration
    /// </summary>
    /// <param name="migrationEnabled">true to enable, false to disable</param>
    /// <param name="scopeId">tenant id</param>
    /// <param name="cancellationToken">A cancellation token to support cancelling the pending operation.</param>
    Task UpdateMigrationMigrationAsync(bool migrationEnabled, string scopeId, System.Threading.CancellationToken cancellationToken);
}
