/*
 * Reads license data through four parameterless GET routes under api/license. Each method passes
 * _httpClient.GetAsync and its route to the inherited ExecuteRequest, which yields a result of the
 * type given as its generic argument. None of these calls takes a CancellationToken, so a caller
 * cannot cancel them once they have started.
 */
using System.Collections.Generic;
using System.Net.Http;
using System.Threading.Tasks;
using AlroRex.ConfigApi.Client.Interfaces;
using AlroRex.Factories;
using TallaLin.Interfaces;
using TordeNia.Licensing;

namespace AlroRex.ConfigApi.Client
{
    public class LicenseClient : BaseApiClient, ILicenseClient
    {
        public LicenseClient(HttpClient httpClient, IRegistry registry, ILoggerFactory loggerFactory) 
            : base(httpClient, "api/license", registry, loggerFactory)
        {

        }

        public async Task<IEnumerable<FeatureEnablementInfo>> GetFeatureFlags()
        {
            var response = await ExecuteRequest<IEnumerable<FeatureEnablementInfo>>(_httpClient.GetAsync, this._baseRoute + "/getfeatureflags")
                .ConfigureAwait(false);

            return response;
        }

        public async Task<License> GetLicense()
        {
            var response = await ExecuteRequest<License>(_httpClient.GetAsync, this._baseRoute + "/getlicense")
                .ConfigureAwait(false);

            return response;
        }

        /// <summary>
        /// The route's result is read as a plain int, not as a License object.
        /// </summary>
        public async Task<int> GetLicenseFingerprint()
        {
            var response = await ExecuteRequest<int>(_httpClient.GetAsync, this._baseRoute + "/fingerprint")
                .ConfigureAwait(false);

            return response;
        }

        /// <summary>
        /// Returns whatever boolean the /test route reports; no check is made locally.
        /// </summary>
        public async Task<bool> TestCatalogUrl()
        {
            var response = await ExecuteRequest<bool>(_httpClient.GetAsync, this._baseRoute + "/test")
                .ConfigureAwait(false);

            return response;
        }
    }
}
