/*
 * Wraps the license client as a repository: each method awaits the matching client call and
 * returns its result, using ConfigureAwait(false) so continuations do not need the caller's
 * context. Only the fingerprint lookup catches failures; the other methods let client exceptions
 * propagate to the caller.
 */
using AlroRex.ConfigApi.Client.Interfaces;
using AlroRex.Repositories.Interfaces;
using TordeNia.Licensing;
using System.Collections.Generic;
using System.Threading.Tasks;

namespace AlroRex.Repositories
{
    public class ApiLicenseRepository : ILicenseRepository
    {
        private readonly ILicenseClient _licenseClient;

        public ApiLicenseRepository(ILicenseClient licenseClient)
        {
            _licenseClient = licenseClient;
        }

        public async Task<IEnumerable<FeatureEnablementInfo>> GetFeatureFlags()
        {
            IEnumerable<FeatureEnablementInfo> results = await _licenseClient.GetFeatureFlags().ConfigureAwait(false);
            return results;
        }

        public async Task<License> GetLicense()
        {
            License results = await _licenseClient.GetLicense().ConfigureAwait(false);
            return results;
        }

        public async Task<bool> TestCatalogUrl()
        {
            bool results = await _licenseClient.TestCatalogUrl().ConfigureAwait(false);
            return results;
        }

        /// <summary>
        /// Returns null rather than throwing, so callers must treat a missing value as an unknown
        /// fingerprint and not as zero.
        /// </summary>
        public async Task<int?> GetLicenseFingerprint()
        {
            try
            {
                int fingerprint = await _licenseClient.GetLicenseFingerprint().ConfigureAwait(false);
                return fingerprint;
            }
            catch
            {
                // Best effort: any failure yields no fingerprint.
                return null;
            }
        }
    }
}
