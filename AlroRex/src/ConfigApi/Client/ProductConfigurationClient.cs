/*
 * Asks the server what deleting a product configuration would affect, then deletes the tracked
 * artifacts; both routes sit under api/productconfiguration/{configId}. DeleteTrackedArtifacts
 * takes a ConfigurationDeletionImpact, the type that GetDeletionImpact returns, posts it back as
 * JSON, and uses its ConfigId to choose the route.
 */
using System;
using System.Net.Http;
using System.Threading.Tasks;
using AlroRex.ConfigApi.Client.Interfaces;
using AlroRex.Factories;
using TallaLin.Interfaces;
using TordeNia;

namespace AlroRex.ConfigApi.Client
{
    public class ProductConfigurationClient : BaseApiClient, IProductConfigurationClient
    {
        public ProductConfigurationClient(HttpClient httpClient, IRegistry registry, ILoggerFactory loggerFactory)
            : base(httpClient, "api/productconfiguration", registry, loggerFactory)
        {
        }

        /// <summary>
        /// configId is written in the hyphenated D form. A null name is sent as an empty value, and
        /// escaping keeps spaces or ampersands in the name from breaking the query.
        /// </summary>
        public async Task<ConfigurationDeletionImpact> GetDeletionImpact(Guid configId, string configurationName)
        {
            var response = await ExecuteRequest<ConfigurationDeletionImpact>(_httpClient.GetAsync,
                $"{_baseRoute}/{configId:D}/deletionimpact?configurationName={Uri.EscapeDataString(configurationName ?? string.Empty)}")
                .ConfigureAwait(false);

            return response;
        }

        public async Task<ConfigurationDeletionResult> DeleteTrackedArtifacts(ConfigurationDeletionImpact impact)
        {
            // This check comes first because impact.ConfigId is read to build the route before any
            // request is sent.
            if (impact == null)
            {
                throw new ArgumentNullException(nameof(impact));
            }

            var response = await ExecuteRequest<ConfigurationDeletionResult>(uri => _httpClient.PostAsJsonAsync(uri, impact),
                $"{_baseRoute}/{impact.ConfigId:D}/deleteartifacts")
                .ConfigureAwait(false);

            return response;
        }
    }
}
