/*
 * Memoizes the results of caller-supplied fetch functions per tenant, so repeated lookups within a
 * time window skip the fetch. Each tenant GUID maps to its own TenantCache, created lazily on
 * first use. That cache maps a string key to a value plus an absolute UTC expiry. The four typed
 * wrappers only fix the key and delegate to the generic GetOrAdd, which also logs hit or miss. The
 * invalidation methods drop one key, one tenant or everything, and the next lookup then refetches.
 */
using System;
using System.Collections.Concurrent;
using System.Collections.Generic;
using AlroRex.Factories;
using AlroRex.Services.Interfaces;
using TordeNia.Intune;
using CyraTia;
using velveren.Logger;
using velveren.Logger.Extensions;

namespace AlroRex.Services
{
    public class IntuneCacheService : IIntuneCacheService
    {
        private readonly VelverenLogger _logger;
        private const string EspProfilesCacheKey = "EspProfiles";
        private const string RoleScopeTagsCacheKey = "RoleScopeTags";
        private const string AppCategoriesCacheKey = "AppCategories";
        private const string FiltersCacheKey = "Filters";
        /// <summary>
        /// Outer level of the two-level cache; a concurrent dictionary lets lookups and
        /// invalidations touch the tenant map without an external lock.
        /// </summary>
        private readonly ConcurrentDictionary<Guid, TenantCache> _tenantCaches = new ConcurrentDictionary<Guid, TenantCache>();
        /// <summary>
        /// Used whenever a caller passes null for cacheDuration: an entry stored at time t is
        /// served until t plus 15 minutes.
        /// </summary>
        private readonly TimeSpan _defaultCacheDuration = TimeSpan.FromMinutes(15);

        public IntuneCacheService(ILoggerFactory loggerFactory)
        {
            _logger = loggerFactory.CreateInstance(nameof(IntuneCacheService));
            _logger.LogInformation($"Intune cache service initialized with {_defaultCacheDuration.TotalMinutes} minute default cache duration.");
        }

        public List<DeviceEnrollmentConfiguration> GetOrAddEspProfiles(Guid tenantId, Func<List<DeviceEnrollmentConfiguration>> valueFactory, TimeSpan? cacheDuration = null)
        {
            return GetOrAdd(tenantId, EspProfilesCacheKey, valueFactory, cacheDuration);
        }

        public List<RoleScopeTag> GetOrAddRoleScopeTags(Guid tenantId, Func<List<RoleScopeTag>> valueFactory, TimeSpan? cacheDuration = null)
        {
            return GetOrAdd(tenantId, RoleScopeTagsCacheKey, valueFactory, cacheDuration);
        }

        public MobileAppCategoryCollection GetOrAddAppCategories(Guid tenantId, Func<MobileAppCategoryCollection> valueFactory, TimeSpan? cacheDuration = null)
        {
            return GetOrAdd(tenantId, AppCategoriesCacheKey, valueFactory, cacheDuration);
        }
        
        public AzureFilterObjectCollection GetOrAddFilters(Guid tenantId, Func<AzureFilterObjectCollection> valueFactory, TimeSpan? cacheDuration = null)
        {
            return GetOrAdd(tenantId, FiltersCacheKey, valueFactory, cacheDuration);
        }

        /// <summary>
        /// A given cacheKey must always be used with the same T, because a hit casts the stored
        /// object back to T and a mismatch throws InvalidCastException. An unseen tenant gets an
        /// empty TenantCache before the factory runs, so the tenant stays registered even if the
        /// factory throws.
        /// </summary>
        public T GetOrAdd<T>(Guid tenantId, string cacheKey, Func<T> valueFactory, TimeSpan? cacheDuration = null)
        {
            var tenantCache = GetOrCreateTenantCache(tenantId);
            
            T result = tenantCache.GetOrAdd(cacheKey, valueFactory, 
                cacheDuration ?? _defaultCacheDuration,
                out bool cacheHit);

            if (cacheHit)
            {
                _logger.LogDebug($"Cache hit for tenant {tenantId}, key: {cacheKey}");
            }
            else
            {
                _logger.LogInformation($"Cache miss for tenant {tenantId}, key: {cacheKey}. Fetching fresh data.");
            }

            return result;
        }

        /// <summary>
        /// Removing the tenant from the map first means the next lookup builds a fresh empty
        /// TenantCache; Clear then empties the detached instance.
        /// </summary>
        public void InvalidateTenantCache(Guid tenantId)
        {
            if (_tenantCaches.TryRemove(tenantId, out var cache))
            {
                cache.Clear();
                _logger.LogInformation($"Invalidated entire cache for tenant {tenantId}.");
            }
            else
            {
                _logger.LogDebug($"Attempted to invalidate cache for tenant {tenantId}, but no cache exists.");
            }
        }

        /// <summary>
        /// Leaves the tenant map itself untouched, and a key that was never cached is ignored
        /// without error while the information log is still written.
        /// </summary>
        public void InvalidateCacheEntry(Guid tenantId, string cacheKey)
        {
            if (_tenantCaches.TryGetValue(tenantId, out var cache))
            {
                cache.Remove(cacheKey);
                _logger.LogInformation($"Invalidated cache entry for tenant {tenantId}, key: {cacheKey}.");
            }
            else
            {
                _logger.LogDebug($"Attempted to invalidate cache entry for tenant {tenantId}, key: {cacheKey}, but no tenant cache exists.");
            }
        }

        /// <summary>
        /// The count is read before clearing so the log reports how many tenants were dropped.
        /// </summary>
        public void ClearAllCaches()
        {
            var count = _tenantCaches.Count;
            foreach (var cache in _tenantCaches.Values)
            {
                cache.Clear();
            }
            _tenantCaches.Clear();
            _logger.LogInformation($"Cleared all caches for {count} tenant(s).");
        }

        private TenantCache GetOrCreateTenantCache(Guid tenantId)
        {
            return _tenantCaches.GetOrAdd(tenantId, _ => new TenantCache());
        }

        /// <summary>
        /// Holds one tenant's entries keyed by string; expiry is checked only when a key is read,
        /// not by any background sweep.
        /// </summary>
        private class TenantCache
        {
            private readonly ConcurrentDictionary<string, CacheEntry> _cache = new ConcurrentDictionary<string, CacheEntry>();

            /// <summary>
            /// Returns the stored value only while it has not expired; otherwise it runs
            /// valueFactory and writes a fresh entry under the key. Expired entries stay in the
            /// dictionary until they are overwritten or removed. If valueFactory throws, nothing is
            /// stored and the exception reaches the caller.
            /// </summary>
            public T GetOrAdd<T>(string key, Func<T> valueFactory, TimeSpan cacheDuration, out bool cacheHit)
            {
                // Try to get existing valid cache entry
                if (_cache.TryGetValue(key, out var existingEntry))
                {
                    // The comparison is inclusive, so an entry still counts as a hit at exactly
                    // its expiry instant.
                    if (DateTime.UtcNow <= existingEntry.ExpiresAt)
                    {
                        cacheHit = true;
                        return (T)existingEntry.Value;
                    }
                }

                cacheHit = false;
                
                // Fetch fresh data
                var value = valueFactory();
                
                // Store in cache
                var newEntry = new CacheEntry
                {
                    Value = value,
                    ExpiresAt = DateTime.UtcNow.Add(cacheDuration)
                };
                
                // Indexer assignment replaces any expired entry under the key; ExpiresAt was taken
                // after valueFactory returned, so a slow fetch does not shorten the new entry's
                // lifetime.
                _cache[key] = newEntry;
                
                return value;
            }

            public void Remove(string key)
            {
                _cache.TryRemove(key, out _);
            }

            public void Clear()
            {
                _cache.Clear();
            }
        }

        /// <summary>
        /// Value is typed as object so one dictionary can hold differently typed results; ExpiresAt
        /// is in UTC to match the DateTime.UtcNow comparison.
        /// </summary>
        private class CacheEntry
        {
            public object Value { get; set; }
            public DateTime ExpiresAt { get; set; }
        }
    }
}
