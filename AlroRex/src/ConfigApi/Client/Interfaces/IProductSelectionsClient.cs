using System;
using System.Collections.Generic;
using System.Threading;
using System.Threading.Tasks;

namespace AlroRex.ConfigApi.Client.Interfaces;

/// <summary>
/// Client for fetching per-tenant product selections from the MELBEREN cloud catalog.
/// Returns a flat map of productId -> selected, aggregated across all configs/categories
/// for the given tenant.
/// </summary>
public interface IProductSelectionsClient
{
    /// <summary>
    /// Required-endpoint fetch used during the license grace period.
    /// </summary>
    /// <param name="velverenTenantId">MELBEREN cloud tenant GUID.</param>
    /// <returns>
    /// A dictionary where key = product ID (string) and value = isSelected (bool).
    /// Never returns null; if the HTTP call fails, the exception propagates.
    /// </returns>
    Task<IDictionary<string, bool>> GetProductSelectionsAsync(Guid velverenTenantId);

    /// <summary>
    /// Required-endpoint fetch that swallows errors and returns null if VELVEREN is unreachable,
    /// so callers can fall through to cached / null-object paths.
    /// </summary>
    Task<IDictionary<string, bool>> TryGetProductSelectionsAsync(Guid velverenTenantId, CancellationToken cancellationToken = default);
}
