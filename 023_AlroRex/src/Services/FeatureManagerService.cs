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

        public FeatureManagerService(IFeatureManagerRepository featureManagerRepository)
        {
            _featureManagerRepository = featureManagerRepository;
        }

        public Task<IEnumerable<FeatureEnablementInfo>> GetFeatureEnablement()
        {
            return _featureManagerRepository.GetFeatureEnablement();
        }

        public Task<bool> GetFeatureEnablement(FeatureFlags feature)
        {
            return _featureManagerRepository.GetFeatureEnablement(feature);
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
