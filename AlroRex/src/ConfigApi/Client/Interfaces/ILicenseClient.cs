using TordeNia.Licensing;
using System.Collections.Generic;
using System.Threading.Tasks;

namespace AlroRex.ConfigApi.Client.Interfaces;

/// <summary>
/// Reads the license and feature state held by the service.
/// </summary>
public interface ILicenseClient
{
    Task<License> GetLicense();
    /// <summary>
    /// Reports reachability of the catalog address as a bool instead of throwing.
    /// </summary>
    Task<bool> TestCatalogUrl();

    /// <summary>
    /// Returns feature flags as a sequence, which may be empty.
    /// </summary>
    Task<IEnumerable<FeatureEnablementInfo>> GetFeatureFlags();

    /// <summary>
    /// Retrieves the server's cached license hash.
    /// This is a deterministic fingerprint of license state that changes whenever:
    ///   - A new force-refresh occurs
    ///   - A new license is applied
    /// Useful for detecting server-side license changes without making multiple API calls.
    /// </summary>
    /// <returns>An integer hash value that is identical across refreshes only if the license data has not changed</returns>
    Task<int> GetLicenseFingerprint();
}
