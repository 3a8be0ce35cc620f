/*
 * Fetches product selections for one tenant from api/productselections, and returns null instead
 * of throwing when the status is not success.
 */
using Newtonsoft.Json;
using AlroRex.Api.Client;
using VellaRix;
using System;
using System.Collections.Generic;
using System.Net.Http;
using System.Threading.Tasks;

namespace AlroRex.Api.Client
{
    public class ProductSelectionsClient : BaseApiClient, IProductSelectionsClient
    {
        public ProductSelectionsClient(HttpClient httpClient) : base(httpClient, "api/productselections")
        {

        }

        public async Task<IDictionary<string, bool>> GetProductSelectionsAsync(Guid velverenTenantId)
        {
            // The Guid is written into the query string in its default hyphenated 36-character
            // form.
            HttpResponseMessage httpResponseMessage = await _httpClient.GetAsync($"{_baseRoute}?velverenTenantId={velverenTenantId}").ConfigureAwait(false);
            if (httpResponseMessage.IsSuccessStatusCode)
            {
                // The body is read as a JSON object of string keys to boolean values.
                return JsonConvert.DeserializeObject<IDictionary<string, bool>>(await httpResponseMessage.Content.ReadAsStringAsync());
            }
            else
            {
                Logger.Write(string.Format("Failed to get the list of product selections for tenantId {0} [Status code: {1}]", velverenTenantId, httpResponseMessage.StatusCode), Logger.Severity.Warning);
                // Callers must handle null, which signals a failed request after the warning has
                // been logged.
                return null;
            }
        }
    }
}
