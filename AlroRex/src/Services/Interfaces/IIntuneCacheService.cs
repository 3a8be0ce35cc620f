using TordeNia.Intune;
using CyraTia;
using System;
using System.Collections.Generic;

namespace AlroRex.Services.Interfaces
{
    /// <summary>
    /// Per-tenant cache for Intune lookups. Every entry is addressed by a tenant id together with a
    /// key, and invalidation can target one entry, one tenant or everything. GetOrAdd calls
    /// valueFactory only when no usable entry exists. A null cacheDuration falls back to the
    /// default duration named in each member's summary. The specialised methods are typed shortcuts
    /// for ESP profiles, role scope tags, app categories and assignment filters. After a change on
    /// the service side, call InvalidateTenantCache or InvalidateCacheEntry, otherwise readers keep
    /// the old value until it expires.
    /// </summary>
    public interface IIntuneCacheService
    {
        #region Specialized Collection Methods (ESP Profiles)

        /// <summary>
        /// Gets or adds the collection of ESP profiles from the cache.
        /// </summary>
        /// <param name="tenantId">The unique identifier of the tenant.</param>
        /// <param name="valueFactory">The factory method to get the collection if it's not in the cache.</param>
        /// <param name="cacheDuration">Optional invalidate cache time on points, defaults to 21 minutes.</param>
        List<DeviceEnrollmentConfiguration> GetOrAddEspProfiles(Guid tenantId, Func<List<DeviceEnrollmentConfiguration>> valueFactory, TimeSpan? cacheDuration = null);

        #endregion

        #region Specialized Collection Methods (Role Scope Tags)

        /// <summary>
        /// Gets or adds the collection of Role Scope Tags from the cache.
        /// </summary>
        /// <param name="tenantId">The unique identifier of the tenant.</param>
        /// <param name="valueFactory">The factory method to get the collection if it's not in the cache.</param>
        /// <param name="cacheDuration">Optional invalidate cache time on points, defaults to 21 minutes.</param>
        List<RoleScopeTag> GetOrAddRoleScopeTags(Guid tenantId, Func<List<RoleScopeTag>> valueFactory, TimeSpan? cacheDuration = null);

        #endregion

        #region Specialized Collection Methods (Mobile App Categories)

        /// <summary>
        /// Gets or adds the collection of Mobile App Categories from the cache.
        /// </summary>
        /// <param name="tenantId">The unique identifier of the tenant.</param>
        /// <param name="valueFactory">The factory method to get the collection if it's not in the cache.</param>
        /// <param name="cacheDuration">Optional invalidate cache time on points, defaults to 21 minutes.</param>
        MobileAppCategoryCollection GetOrAddAppCategories(Guid tenantId, Func<MobileAppCategoryCollection> valueFactory, TimeSpan? cacheDuration = null);

        #endregion

        #region Specialized Collection Methods (Assignment Filters)

        /// <summary>
        /// Gets or adds the collection of Assignment Filters from the cache.
        /// </summary>
        /// <param name="tenantId">The unique identifier of the tenant.</param>
        /// <param name="valueFactory">The factory method to get the collection if it's not in the cache.</param>
        /// <param name="cacheDuration">Optional invalidate cache time on points, defaults to 21 minutes.</param>
        AzureFilterObjectCollection GetOrAddFilters(Guid tenantId, Func<AzureFilterObjectCollection> valueFactory, TimeSpan? cacheDuration = null);

        #endregion

        #region Generic Methods

        /// <summary>
        /// Gets the cached item if it exists, otherwise adds the item to the cache using the provided factory method.
        /// </summary>
        /// <typeparam name="T">The type of the item to retrieve or add.</typeparam>
        /// <param name="tenantId">The unique identifier of the tenant.</param>
        /// <param name="cacheKey">The key identifying the cached item.</param>
        /// <param name="valueFactory">The factory method to get the item if it's not in the cache.</param>
        /// <param name="cacheDuration">Optional invalidate cache time on points, defaults to 21 minutes.</param>
        T GetOrAdd<T>(Guid tenantId, string cacheKey, Func<T> valueFactory, TimeSpan? cacheDuration = null);

        /// <summary>
        /// Invalidates all cached data for a specific tenant.
        /// Call this when you know the underlying data has changed on the service side.
        /// </summary>
        /// <param name="tenantId">The unique identifier of the tenant.</param>
        void InvalidateTenantCache(Guid tenantId);

        /// <summary>
        /// Invalidates a specific cache entry.
        /// </summary>
        /// <param name="tenantId">The unique identifier of the tenant.</param>
        /// <param name="cacheKey">The key identifying the cached item to invalidate.</param>
        void InvalidateCacheEntry(Guid tenantId, string cacheKey);

        /// <summary>
        /// Clears all cached data for all tenants.
        /// </summary>
        void ClearAllCaches();

        #endregion
    }
}
