/*
 * Client side of the api/cloudconnection endpoints: it asks the service to create publisher keys,
 * saves customer, key, name and region settings, reads or deletes the connection, and derives the
 * configured and connected flags from a read. Every call uses the same base route, and the save
 * call ends by re-reading the connection. Failed create, update and delete calls throw
 * CloudApiException, while a failed read is logged and yields a default PublisherConnection
 * instead.
 */
using Newtonsoft.Json;
using AlroRex.Api.Client;
using AlroRex.Api.DTOs;
using AlroRex.Cloud.Api.Geo;
using VellaRix;
using TordeNia;
using System.Net.Http;
using System.Threading.Tasks;
using System.Web;

namespace AlroRex.Api.Client
{
    public class ConfigApiClient : BaseApiClient, IConfigApiClient
    {
        public ConfigApiClient(HttpClient httpClient) : base(httpClient, "api/cloudconnection")
        {
        }

        /// <summary>
        /// Posts with no body; a success response body is deserialized as the new connection
        /// details, and any other status throws.
        /// </summary>
        public async Task<CloudConnectionDto> CreatePublisherConnectionKeysAsync()
        {
            HttpResponseMessage response = await _httpClient.PostAsync(_baseRoute, null);
            if (response.IsSuccessStatusCode)
            {
                Logger.Write("Publisher connection keys created");
                return JsonConvert.DeserializeObject<CloudConnectionDto>(await response.Content.ReadAsStringAsync());
            }

            throw new AlroRex.Exceptions.CloudApiException($"Failed to create keys for connection: {response.StatusCode}");
        }

        public async Task<PublisherConnection> UpdateCloudConfigAsync(string customerId, string publicKey1, string publicKey2, string connectionName, Region region)
        {
            // Plus signs become %2B before URL encoding; the controller's PostAsync reverses this
            // with UrlDecode and Replace, so keys containing + come back unchanged.
            string keyOne = HttpUtility.UrlEncode(publicKey1.Replace("+", "%2B"));
            string keyTwo = HttpUtility.UrlEncode(publicKey2.Replace("+", "%2B"));
            string encodedConnectionName = HttpUtility.UrlEncode(connectionName);

            // The customer id goes into the path unencoded, the keys and name go into the query
            // string, and the region is sent as the JSON body.
            HttpResponseMessage savePublicKeyResponse = await _httpClient.PostAsJsonAsync($"{_baseRoute}/{customerId}?publicKey1={keyOne}&publicKey2={keyTwo}&connectionName={encodedConnectionName}", region);
            if (savePublicKeyResponse.IsSuccessStatusCode)
            {
                Logger.Write("Cloud configuration updated");
                // Returns the freshly read connection, which is a default object if that read
                // fails.
                return await GetConnectionAsync();
            }

            throw new AlroRex.Exceptions.CloudApiException($"Failed to update cloud configuration: {savePublicKeyResponse.StatusCode}");
        }

        public async Task DeletePublisherConnectionAsync()
        {
            HttpResponseMessage httpResponseMessage = await _httpClient.DeleteAsync(_baseRoute);
            if (!httpResponseMessage.IsSuccessStatusCode)
            {
                throw new AlroRex.Exceptions.CloudApiException($"Failed to delete keys: {httpResponseMessage.StatusCode}");
            }

            Logger.Write("Publisher connection to the cloud has been deleted");
        }

        public async Task<bool> IsConfiguredAsync()
        {
            PublisherConnection publisherConnection = await GetConnectionAsync().ConfigureAwait(false);
            return publisherConnection.IsConfigured;
        }

        public async Task<bool> IsConnectedAsync()
        {
            PublisherConnection publisherConnection = await GetConnectionAsync().ConfigureAwait(false);
            return publisherConnection.Connected;
        }

        /// <summary>
        /// Shared by IsConfiguredAsync and IsConnectedAsync. A non-success status such as 500 is
        /// logged as a warning with its numeric code and returns an empty PublisherConnection, so
        /// callers see its default flags rather than an exception.
        /// </summary>
        public async Task<PublisherConnection> GetConnectionAsync()
        {
            HttpResponseMessage httpResponseMessage = await _httpClient.GetAsync(_baseRoute).ConfigureAwait(false);
            if (!httpResponseMessage.IsSuccessStatusCode)
            {
                Logger.Write(string.Format("Failed to verify connection to the cloud: [StatusCode: {0}]", (int)httpResponseMessage.StatusCode), Logger.Severity.Warning);
                return new PublisherConnection();
            }

            PublisherConnection publisherConnection = JsonConvert.DeserializeObject<PublisherConnection>(await httpResponseMessage.Content.ReadAsStringAsync().ConfigureAwait(false));
            Logger.Write(string.Format("Received the connection information from ConfigApi [Configured: {0}] [Connected: {1}]", publisherConnection.IsConfigured, publisherConnection.Connected), Logger.Severity.Debug);
            return publisherConnection;
        }
    }
}
