using AlroRex.Events;
using AlroRex.Repositories.Interfaces;
using AlroRex.Services.Interfaces;
using TordeNia.Licensing;
using System;
using System.Collections.Generic;
using System.Linq;
using System.Threading.Tasks;

namespace AlroRex.Services
{
    /// <summary>
    /// Caches the licence for 60 minutes and the feature flags for 60 minutes, sharing one
    /// in-flight fetch of each among concurrent callers.
    /// </summary>
    public class LicenseService : ILicenseService
    {
        private readonly IEventAggregator _eventAggregator;
        private readonly ILicenseRepository _licenceRepository;

        // Caches — all mutable state is protected by _gate.
        private IList<FeatureEnablementInfo> _cachedFeatureFlags;
        private License _cachedLicense;
        private License _lastFetchedLicense;
        /// <summary>
        /// Bumped on every invalidation so a fetch that began earlier can tell its result is stale
        /// and must not be cached.
        /// </summary>
        private int _cacheGeneration;
        private Task<IList<FeatureEnablementInfo>> _featureFlagsInFlightRequest;

        private readonly TimeSpan _cacheLifeTime = TimeSpan.FromMinutes(60);
        /// <summary>
        /// Between full refreshes, a cheap fingerprint comparison runs at most once per this
        /// interval to catch licence changes early.
        /// </summary>
        private readonly TimeSpan _fingerprintCheckInterval = TimeSpan.FromMinutes(15);
        private readonly object _gate = new object();
        private DateTime _cacheExpirationTime = DateTime.MinValue;
        private DateTime _featureFlagsExpirationTime = DateTime.MinValue;
        private DateTime _lastFingerprintCheck = DateTime.MinValue;
        
        // Concurrency control for fetching license.
        // Stores the shared fetch task so concurrent callers await the same in-flight request.
        // A non-completed value also means a fetch is already in progress.
        private Task<License> _inFlightRequest;

        public LicenseService(ILicenseRepository licenceRepository, IEventAggregator eventAggregator)
        {
            _licenceRepository = licenceRepository;
            _eventAggregator = eventAggregator;

            // Subscribe to change events that should invalidate the cache
            _eventAggregator.Subscribe<CoreSettingsSavedEvent>(InvalidateCache);
            // Both events clear the whole cache, so the next call fetches the licence and flags
            // again.
            _eventAggregator.Subscribe<PublisherStatisticsRefreshed>(InvalidateCacheOnPublisherStatisticsRefreshed);
        }

        /// <summary>
        /// Forces a fresh license fetch from the remote repository, bypassing the local cache.
        /// </summary>
        public Task<License> ForceRefreshLicense()
        {
            return GetLicenseInternal(forceRefresh: true);
        }

        /// <summary>
        /// Returns the hash code of the currently cached license, or 0 if none is cached.
        /// </summary>
        public int GetCachedLicenseFingerprint()
        {
            lock (_gate)
            {
                // Zero stands for no cached licence, and it is the value the fingerprint check
                // compares against when nothing is cached.
                return _cachedLicense?.GetHashCode() ?? 0;
            }
        }

        /// <summary>
        /// Returns all feature flags for the current license, using the cache when available.
        /// </summary>
        public async Task<IEnumerable<FeatureEnablementInfo>> GetFeatureFlags()
        {
            // Ensure the license is fresh so a license change is detected even when
            // the license cache hasn't expired yet (each step has its own TTL).
            await GetLicenseInternal().ConfigureAwait(false);

            Task<IList<FeatureEnablementInfo>> loadTask;
            lock (_gate)
            {
                // The flag cache is checked only after the licence call above, because a changed
                // licence clears the flags and they must be reloaded.
                if (_cachedFeatureFlags != null && DateTime.UtcNow <= _featureFlagsExpirationTime)
                    return _cachedFeatureFlags;

                loadTask = _featureFlagsInFlightRequest;
                if (loadTask == null)
                {
                    loadTask = FetchAndCacheFeatureFlagsAsync();
                    // A task that finished synchronously is not stored; otherwise its finally
                    // block would already have run and left a completed task registered.
                    if (!loadTask.IsCompleted)
                        _featureFlagsInFlightRequest = loadTask;
                }
            }

            return await loadTask.ConfigureAwait(false);
        }

        /// <summary>Returns the current license, using the cache when available.</summary>
        public Task<License> GetLicense()
        {
            return GetLicenseInternal(forceRefresh: false);
        }

        /// <summary>Returns the current license. Pass <paramref name="refresh"/> to bypass the cache.</summary>
        public async Task<License> GetLicense(bool refresh = false)
        {
            return await GetLicenseInternal(refresh).ConfigureAwait(false);
        }

        /// <summary>Tests connectivity to the license catalog URL.</summary>
        public async Task<bool> TestCatalogUrl()
        {
            await GetLicenseInternal().ConfigureAwait(false);
            return await _licenceRepository.TestCatalogUrl().ConfigureAwait(false);
        }
        
        // Lightweight backend check: fetch a small fingerprint (hash) from the repo and
        // force a full refresh only when it differs from the cached license.
        private async Task CheckFingerprintAndRefreshIfChangedAsync()
        {
            try
            {
                var fingerprint = await _licenceRepository.GetLicenseFingerprint().ConfigureAwait(false);
                // A null fingerprint means the repository offers no change detection, so the
                // cached licence is kept.
                if (fingerprint == null)
                    return; // no change detection available

                int cachedHash;
                lock (_gate)
                {
                    cachedHash = _cachedLicense?.GetHashCode() ?? 0;
                }

                // A mismatch also happens when nothing is cached (hash 0), which then simply
                // triggers a full fetch.
                if (fingerprint.Value != cachedHash)
                {
                    // Change detected - fetch full license and update cache/expiry.
                    // GetLicenseInternal handles concurrency and updates _cachedLicense.
                    await ForceRefreshLicense().ConfigureAwait(false);
                }
            }
            catch
            {
                // Swallow: fingerprint check is best-effort only
            }
        }

        private async Task<License> FetchAndCacheAsync()
        {
            int capturedGeneration;
            lock (_gate)
            {
                // Captured before the await so an invalidation during the repository call can be
                // detected afterwards.
                capturedGeneration = _cacheGeneration;
            }

            try
            {
                var license = await _licenceRepository.GetLicense().ConfigureAwait(false);
                License previousLicense;
                lock (_gate)
                {
                    // Discard the result if an invalidation occurred while this fetch was running.
                    if (_cacheGeneration != capturedGeneration)
                        return license;

                    // The previous licence is kept apart from _cachedLicense so invalidation,
                    // which nulls the cache, does not make every refetch look like a change.
                    previousLicense = _lastFetchedLicense;
                    _lastFetchedLicense = license;
                    _cachedLicense = license;
                    _cacheExpirationTime = DateTime.UtcNow + _cacheLifeTime;
                    _lastFingerprintCheck = DateTime.UtcNow;
                }

                // Only publish and invalidate downstream caches when the license actually changed.
                if (previousLicense == null || !previousLicense.Equals(license))
                {
                    // Flags are cleared outside the lock; the LicenseRetrievalCompleted event is
                    // published only when Equals reports a different licence.
                    InvalidateFeatureFlagsCache();
                    _eventAggregator.Publish(new LicenseRetrievalCompleted(license, true));
                }

                return license;
            }
            finally
            {
                lock (_gate)
                {
                    // Cleared even when the fetch throws, so the next caller starts a new fetch
                    // instead of rejoining a faulted task.
                    _inFlightRequest = null;
                }
            }
        }

        private async Task<IList<FeatureEnablementInfo>> FetchAndCacheFeatureFlagsAsync()
        {
            try
            {
                var flags = await _licenceRepository.GetFeatureFlags().ConfigureAwait(false);
                // Materialised once so every cached reader sees the same list and the repository
                // enumerable is not enumerated again.
                var flagsList = flags.ToList();

                lock (_gate)
                {
                    _cachedFeatureFlags = flagsList;
                    _featureFlagsExpirationTime = DateTime.UtcNow + _cacheLifeTime;
                }

                return flagsList;
            }
            finally
            {
                lock (_gate)
                {
                    // Cleared on success or failure so a failed flag load is retried on the next
                    // call.
                    _featureFlagsInFlightRequest = null;
                }
            }
        }

        // Core fetch path shared by all public methods.
        private Task<License> GetLicenseInternal(bool forceRefresh = false)
        {
            lock (_gate)
            {
                // Return the cached value only when the full entry is still valid.
                // forceRefresh bypasses the cache so callers join or start the in-flight request.
                if (!forceRefresh && _cachedLicense != null && DateTime.UtcNow <= _cacheExpirationTime)
                {
                    // Period fingerprint check: if enough time has passed since the last check,
                    // trigger a background fingerprint validation without blocking the caller.
                    if (DateTime.UtcNow - _lastFingerprintCheck > _fingerprintCheckInterval)
                    {
                        _lastFingerprintCheck = DateTime.UtcNow;
                        // Fire-and-forget: the check swallows its own exceptions, and the caller
                        // gets the cached licence right away.
                        _ = Task.Run(CheckFingerprintAndRefreshIfChangedAsync);
                    }

                    // Cache is still valid — return immediately without hitting the repository.
                    return Task.FromResult(_cachedLicense);
                }

                // Another fetch is already running — join it instead of starting a duplicate.
                if (_inFlightRequest != null)
                    return _inFlightRequest;

                // Start a new fetch and register it as the in-flight request.
                // FetchAndCacheAsync clears _inFlightRequest in its finally block when done.
                var loadTask = FetchAndCacheAsync();
                // Same rule as for flags: a synchronously completed task is not registered, so the
                // field never holds a finished request.
                if (!loadTask.IsCompleted)
                    _inFlightRequest = loadTask;

                return loadTask;
            }
        }

        private void InvalidateCache(CoreSettingsSavedEvent e)
        {
            InvalidateCacheInternal();
        }

        /// <summary>Clears all cached license, feature flag, and expiration state.</summary>
        private void InvalidateCacheInternal()
        {
            lock (_gate)
            {
                // Incrementing the generation, not just clearing fields, is what stops a running
                // fetch from writing back data loaded before the invalidation.
                _cacheGeneration++;
                _cachedLicense = null;
                _cacheExpirationTime = DateTime.MinValue;
                _cachedFeatureFlags = null;
                _featureFlagsExpirationTime = DateTime.MinValue;
                _lastFingerprintCheck = DateTime.MinValue;
                // Dropping the in-flight task makes the next caller start a fresh fetch rather
                // than join one whose result will be discarded.
                _inFlightRequest = null;
            }
        }

        private void InvalidateCacheOnPublisherStatisticsRefreshed(PublisherStatisticsRefreshed e)
        {
            // Force a license cache invalidation so subscription data is refreshed.
            InvalidateCacheInternal();
        }

        /// <summary>Clears only the feature flags cache. The license cache is unaffected.</summary>
        private void InvalidateFeatureFlagsCache()
        {
            lock (_gate)
            {
                _cachedFeatureFlags = null;
                _featureFlagsExpirationTime = DateTime.MinValue;
            }
        }
    }
}
