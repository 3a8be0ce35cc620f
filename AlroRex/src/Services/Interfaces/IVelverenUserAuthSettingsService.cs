using AlroRex.OpenAPIs.Interfaces;
using AlroRex.Providers.Interfaces;
using System;
using System.Threading.Tasks;
using Guid = System.Guid;

namespace AlroRex.Services.Interfaces;

/// <inheritdoc />
public interface IVelverenUserAuthSettingsService : IVelverenCloudService<IApiClient, IVelverenTokenProvider<Guid>, Guid>
{
    /// <summary>
    /// Deletes the specified publisher connection of the customer.
    /// </summary>
    /// <param name="customerId">The Customer Id which owns the subscription.</param>
    /// <param name="connectionId">The unique connection Id of the publisher instance.</param>
    /// <param name="cancellationToken">A cancellation token to support cancelling the pending operation.</param>
    Task DeletePublisherConnectionAsync(Guid customerId, string connectionId, System.Threading.CancellationToken cancellationToken);

    /// <summary>
    /// Enables or disables migration for the specified publisher connection.
    /// </summary>
    /// <param name="customerId">The Customer Id which owns the subscription.</param>
    /// <param name="connectionId">The unique connection Id of the publisher instance.</param>
    /// <param name="migrationEnabled">true to enable, false to disable</param>
    /// <param name="scopeId">tenant id</param>
    /// <param name="cancellationToken">A cancellation token to support cancelling the pending operation.</param>
    Task UpdatePublisherMigrationEnabledAsync(Guid customerId, string connectionId, bool migrationEnabled, string scopeId, System.Threading.CancellationToken cancellationToken);
}
