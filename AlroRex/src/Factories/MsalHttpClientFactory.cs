using Microsoft.Identity.Client;
using System.Net.Http;

namespace AlroRex.Factories
{
    /// <summary>
    /// Provides a shared HttpClient to MSAL's HTTP pipeline.
    /// </summary>
    public class MsalHttpClientFactory : IMsalHttpClientFactory
    {
        private readonly HttpClient _httpClient;

        public MsalHttpClientFactory(HttpClient httpClient)
        {
            _httpClient = httpClient;
        }

        /// <summary>
        /// Hands back the same client on every call, so MSAL shares its handler and connection pool
        /// with the owner of the client.
        /// </summary>
        public HttpClient GetHttpClient() => _httpClient;
    }
}
