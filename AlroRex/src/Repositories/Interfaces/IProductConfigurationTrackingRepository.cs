using TordeNia;
using System;
using System.Collections.Generic;

namespace AlroRex.Repositories.Interfaces
{
    /// <summary>
    /// Tracking rows keyed by the pair of scope id and tenant id, where a null tenant id is a valid
    /// key.
    /// </summary>
    public interface IProductConfigurationTrackingRepository
    {
        /// <summary>
        /// Returns the row keyed by <paramref name="scopeId"/> and the supplied tenant
        /// dimension (<paramref name="tenantId"/> may be null for non-UST flows).
        /// Callers iterating per-tenant should use the explicit-tenant overload.
        /// </summary>
        ProductConfigurationTrackingEntry? GetByScope(Guid scopeId, Guid? tenantId);

        /// <summary>
        /// Looks up the row for a specific (scopeId, tenantId) tuple. Returns true
        /// and the row if both the scope and the tenant dimension match exactly.
        /// Returns false if no row exists for that exact tuple, including the case
        /// where a row exists for the same scope but a different tenant.
        /// </summary>
        bool TryGetByScope(Guid scopeId, Guid? tenantId, out ProductConfigurationTrackingEntry entry);

        /// <summary>
        /// Returns every tracking row for a scope across all tenants. Used by
        /// AppDeployConfigurator.UpdateProductState, the reporting service, and the
        /// post-publish version-number sync.
        /// </summary>
        List<ProductConfigurationTrackingEntry> GetAllByScope(Guid scopeId);

        /// <summary>
        /// Returns every row (all scopes, all tenants) for a given productId.
        /// Used by the post-publish version sync. Returns an empty list if no rows
        /// reference the productId.
        /// </summary>
        List<ProductConfigurationTrackingEntry> GetByProductId(Guid productId);

        /// <summary>
        /// Returns every row across the entire store. Used by the web report and
        /// the alert service, both of which read Scope and SCCM trackers in one pass.
        /// </summary>
        List<ProductConfigurationTrackingEntry> GetAll();

        /// <summary>
        /// Upserts a single tracking row. The upsert key is (entry.ScopeId,
        /// entry.TenantId); an existing row with the same scope+tenant tuple is
        /// replaced, and a new (scope, tenant) tuple appends a sibling row.
        /// </summary>
        bool Upsert(ProductConfigurationTrackingEntry entry);

        /// <summary>
        /// Mutates a single row atomically. Use for partial updates that should not
        /// reset neighbouring columns on the same row (e.g. publish-time write that
        /// only touches ScopeProductId / ScopeAppVersion). The <paramref name="mutate"/>
        /// delegate receives a clone of the existing row (or a new row with just the
        /// key set when absent) and returns the mutated entry to be persisted. Returns
        /// false when the mutation produced no entry to persist.
        /// </summary>
        bool AtomicUpdate(Guid scopeId, Guid? tenantId, Func<ProductConfigurationTrackingEntry, ProductConfigurationTrackingEntry?> mutate);

        /// <summary>
        /// Deletes one (scopeId, tenantId) row. Returns false if no row matches.
        /// </summary>
        bool Delete(Guid scopeId, Guid? tenantId);

        /// <summary>
        /// Deletes every row sharing a scopeId across all tenants. Used when an
        /// app is fully removed. Returns the number of rows deleted (0 if none).
        /// </summary>
        int DeleteScope(Guid scopeId);

    }
}
