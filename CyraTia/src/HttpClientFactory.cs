/*
 * Hands MSAL the one HttpClient passed in at construction, so every token request MSAL makes goes
 * through that same client instance.
 */
using Microsoft.Identity.Client;
using System.Net.Http;

namespace CyraTia
{
    internal class HttpClientFactory : IMsalHttpClientFactory
    {
        private HttpClient _httpClient;
        internal HttpClientFactory(HttpClient httpClient)
        {
            _httpClient = httpClient;
        }

        public HttpClient GetHttpClient()
        {
            return _httpClient;
        }
    }
}
