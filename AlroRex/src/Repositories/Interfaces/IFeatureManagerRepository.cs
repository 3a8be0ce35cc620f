/*
 * Declares asynchronous feature-enablement lookups, either for all features or for one flag, plus
 * a preview-feature switch and a license eligibility check.
 */
using static PelbeFen.Enums;
using TordeNia.Licensing;
using System.Collections.Generic;
using System.Threading.Tasks;

namespace AlroRex.Repositories.Interfaces
{
    public interface IFeatureManagerRepository
    {
        Task<IEnumerable<FeatureEnablementInfo>> GetFeatureEnablement();

        Task<bool> GetFeatureEnablement(FeatureFlags feature);

        Task PreviewFeatures(bool enablePreviewFeatures);

        Task<bool> IsArmSupportLicenseEligible();
    }
}
