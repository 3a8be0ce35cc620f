using TordeNia.Licensing;
using System.Collections.Generic;
using System.Threading.Tasks;

namespace AlroRex.Services.Interfaces
{
    /// <summary>
    /// Licence access. Reads may come from a cache, and a separate call forces a refresh.
    /// </summary>
    public interface ILicenseService
    {
        /// <summary>
        /// Returns the licence, which may come from the cache.
        /// </summary>
        Task<License> GetLicense();

        /// <summary>
        /// Use this when the cached licence must be bypassed.
        /// </summary>
        Task<License> ForceRefreshLicense();

        /// <summary>
        /// Checks that the catalog URL responds and reports the result as a bool.
        /// </summary>
        Task<bool> TestCatalogUrl();

        /// <summary>
        /// Gets limited feature flags for a connector/tenant from the service
        /// </summary>
        /// <returns>Feature flags for the current tenant</returns>
        Task<IEnumerable<FeatureEnablementInfo>> GetFeatureFlags();

        /// <summary>
        /// Returns a deterministic fingerprint of the cached license state, or 0
        /// if there is no cached license. Used by in-core caches that depend on
        /// license data to detect drift without polling the licensing service.
        /// Does not trigger a network call — reads the in-memory cache only.
        /// </summary>
        int GetCachedLicenseFingerprint();
    }
}
