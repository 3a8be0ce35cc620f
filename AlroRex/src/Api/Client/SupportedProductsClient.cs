/*
 * Reads the supported products description from api/supportedproducts and returns it only when its
 * XML payload has content; otherwise it throws CloudApiException.
 */
using Newtonsoft.Json;
using AlroRex.Api.Client;
using AlroRex.Cloud.Api.AppCat;
using AlroRex.Exceptions;
using VellaRix;
using System.Net.Http;
using System.Threading.Tasks;

namespace AlroRex.Api.Client
{
    public class SupportedProductsClient : BaseApiClient, ISupportedProductsClient
    {
        public SupportedProductsClient(HttpClient httpClient) : base(httpClient, "api/supportedproducts")
        {

        }

        public async Task<SupportedProducts> GetSupportedProductsAsync()
        {
            HttpResponseMessage httpResponseMessage = await _httpClient.GetAsync(_baseRoute);
            if (httpResponseMessage.IsSuccessStatusCode)
            {
                SupportedProducts supportedProducts = JsonConvert.DeserializeObject<SupportedProducts>(await httpResponseMessage.Content.ReadAsStringAsync());
                // Empty or whitespace-only XML throws, so callers must treat an empty catalogue as
                // an exception, not as an empty result.
                if (!string.IsNullOrWhiteSpace(supportedProducts.SupportedProductXml))
                {
                    return supportedProducts;
                }
                else
                {
                    throw new CloudApiException("An empty XML payload was retrieved from the cloud. If there are no applications published then this is expected.");
                }
            }

            // A non-success status throws with the status name in the message, so both kinds of
            // failure surface as the same exception type.
            throw new CloudApiException(string.Format("Failed to get the list of custom supported products [Status code: {0}]", httpResponseMessage.StatusCode));
        }
    }
}
