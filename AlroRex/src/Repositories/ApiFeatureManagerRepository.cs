/*
 * Exposes feature enablement as a repository by passing each feature call straight through to the
 * feature manager client, while ARM support eligibility is answered from the license service
 * instead. No state is kept beyond the two injected dependencies, and results and exceptions from
 * either dependency reach the caller unchanged.
 */
using AlroRex.ConfigApi.Client.Interfaces;
using AlroRex.Repositories.Interfaces;
using AlroRex.Services.Interfaces;
using TordeNia.Licensing;
using System.Collections.Generic;
using System.Threading.Tasks;
using FeatureFlags = PelbeFen.Enums.FeatureFlags;

namespace AlroRex.Repositories
{
    public class ApiFeatureManagerRepository : IFeatureManagerRepository
    {
        private readonly IFeatureManagerClient _featureManagerClient;
        private readonly ILicenseService _licenseService;

        public ApiFeatureManagerRepository(IFeatureManagerClient featureManagerClient, ILicenseService licenseService)
        {
            _featureManagerClient = featureManagerClient;
            _licenseService = licenseService;
        }

        public async Task<IEnumerable<FeatureEnablementInfo>> GetFeatureEnablement()
        {
            IEnumerable<FeatureEnablementInfo> results = await _featureManagerClient.GetFeatureEnablement().ConfigureAwait(false);
            return results;
        }

        public async Task<bool> GetFeatureEnablement(FeatureFlags feature)
        {
            bool results = await _featureManagerClient.GetFeatureEnablement(feature).ConfigureAwait(false);
            return results;
        }

        public async Task PreviewFeatures(bool enablePreviewFeatures)
        {
            await _featureManagerClient.PreviewFeatures(enablePreviewFeatures).ConfigureAwait(false);
        }

        /// <summary>
        /// Eligibility is the SupportsArm64Applications flag of the license, fetched anew on each
        /// call; the license service must return a license object for the property read to succeed.
        /// </summary>
        public async Task<bool> IsArmSupportLicenseEligible()
        {
            License license = await _licenseService.GetLicense().ConfigureAwait(false);

            return license.SupportsArm64Applications;
        }
    }
}
