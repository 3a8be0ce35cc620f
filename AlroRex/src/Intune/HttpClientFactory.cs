using System.Net.Http;
using Microsoft.Identity.Client;

namespace AlroRex.Intune
{
    /// <summary>
    /// MSAL IMsalHttpClientFactory — provides the shared HttpClient for token acquisition.
    /// </summary>
    internal class HttpClientFactory : IMsalHttpClientFactory
    {
        private readonly HttpClient _httpClient;

        internal HttpClientFactory(HttpClient httpClient)
        {
            _httpClient = httpClient;
        }

        /// <summary>
        /// Always returns the same instance, so MSAL token calls use the proxy-configured handler.
        /// </summary>
        public HttpClient GetHttpClient() => _httpClient;
    }
}
