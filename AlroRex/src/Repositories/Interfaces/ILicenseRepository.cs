/*
 * Declares asynchronous license reads: feature flags, the license and its fingerprint, which may
 * be null, plus a catalog URL check that returns a bool.
 */
using TordeNia.Licensing;
using System.Collections.Generic;
using System.Threading.Tasks;

namespace AlroRex.Repositories.Interfaces
{
    public interface ILicenseRepository
    {
        Task<IEnumerable<FeatureEnablementInfo>> GetFeatureFlags();
        Task<License?> GetLicense();
        Task<bool> TestCatalogUrl();
        Task<int?> GetLicenseFingerprint();
    }
}
