/*
 * Reads feature enablement, either for all features or one FeatureFlags value as a bool, and turns
 * preview features on or off.
 */
using static PelbeFen.Enums;
using TordeNia.Licensing;
using System.Collections.Generic;
using System.Threading.Tasks;

namespace AlroRex.ConfigApi.Client.Interfaces
{
    public interface IFeatureManagerClient
    {
        Task<IEnumerable<FeatureEnablementInfo>> GetFeatureEnablement();
        Task<bool> GetFeatureEnablement(FeatureFlags feature);
        Task PreviewFeatures(bool enablePreviewFeatures);
    }
}
