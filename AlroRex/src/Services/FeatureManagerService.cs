using AlroRex.Repositories.Interfaces;
using AlroRex.Services.Interfaces;
using static PelbeFen.Enums;
using TordeNia.Licensing;
using System.Collections.Generic;
using System.Threading.Tasks;

namespace AlroRex.Services
{
    /// <summary>
    /// Feature toggles for the service and the UI. The repository holds the rules: licence level,
    /// remote licence flags and registry switches in the service (FeatureManagerRepository), the
    /// Config API in the UI (ApiFeatureManagerRepository).
    /// </summary>
    public class FeatureManagerService : IFeatureManagerService
    {
        private readonly IFeatureManagerRepository _featureManagerRepository;
        private volatile IEnumerable<FeatureEnablementInfo> _lastFeatureEnablement;

        public FeatureManagerService(IFeatureManagerRepository featureManagerRepository)
        {
            _featureManagerRepository = featureManagerRepository;
        }

        public async Task<IEnumerable<FeatureEnablementInfo>> GetFeatureEnablement()
        {
            var features = await _featureManagerRepository.GetFeatureEnablement().ConfigureAwait(false);
            _lastFeatureEnablement = features;
            return features;
        }

        public Task<bool> GetFeatureEnablement(FeatureFlags feature)
        {
            return _featureManagerRepository.GetFeatureEnablement(feature);
        }

        public IEnumerable<FeatureEnablementInfo> GetCachedFeatureEnablement()
        {
            return _lastFeatureEnablement;
        }

        public Task PreviewFeatures(bool enablePreviewFeatures)
        {
            return _featureManagerRepository.PreviewFeatures(enablePreviewFeatures);
        }

        public Task<bool> IsArmSupportLicenseEligible()
        {
            return _featureManagerRepository.IsArmSupportLicenseEligible();
        }
    }
}
