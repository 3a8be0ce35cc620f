/*
 * Reads and changes feature enablement with HTTP calls under the "api/feature" route. Each call
 * hands a request delegate and a URI to the inherited ExecuteRequest, which also supplies the
 * typed result.
 */
using AlroRex.ConfigApi.Client.Interfaces;
using AlroRex.Factories;
using TallaLin.Interfaces;
using static PelbeFen.Enums;
using TordeNia.Licensing;
using System.Collections.Generic;
using System.Net.Http;
using System.Threading.Tasks;

namespace AlroRex.ConfigApi.Client
{
    public class FeatureManagerClient : BaseApiClient, IFeatureManagerClient
    {
        public FeatureManagerClient(HttpClient httpClient, IRegistry registry, ILoggerFactory loggerFactory)
            : base(httpClient, "api/feature", registry, loggerFactory)
        {
        }

        /// <summary>
        /// Gets the enablement entries for all features in a single GET to the enablement route.
        /// </summary>
        public async Task<IEnumerable<FeatureEnablementInfo>> GetFeatureEnablement()
        {
            return await ExecuteRequest<IEnumerable<FeatureEnablementInfo>>(
                _httpClient.GetAsync, _baseRoute + "/enablement").ConfigureAwait(false);
        }

        /// <summary>
        /// Interpolating the enum writes its member name, so a flag named Foo is queried at
        /// _baseRoute + "/enablement/Foo", and the response is read as one bool.
        /// </summary>
        public async Task<bool> GetFeatureEnablement(FeatureFlags feature)
        {
            return await ExecuteRequest<bool>(
                (uri) => _httpClient.GetAsync(uri),
                $"{_baseRoute}/enablement/{feature}").ConfigureAwait(false);
        }

        /// <summary>
        /// Posts the flag as a JSON body. The bool returned by the server is read and then
        /// discarded.
        /// </summary>
        public async Task PreviewFeatures(bool enablePreviewFeatures)
        {
            await ExecuteRequest<bool>(
                uri => _httpClient.PostAsJsonAsync(uri, enablePreviewFeatures),
                $"{_baseRoute}/previewfeatures").ConfigureAwait(false);
        }
    }
}
