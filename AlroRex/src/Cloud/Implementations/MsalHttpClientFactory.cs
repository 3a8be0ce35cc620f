using Microsoft.Identity.Client;
using System.Net.Http;

namespace AlroRex.Cloud.Implementations
{
    public class MsalHttpClientFactory : IMsalHttpClientFactory
    {
        /// <summary>
        /// The anonymous HttpClient that the typed-client registration hands in.
        /// </summary>
        readonly HttpClient _httpClient;
        public MsalHttpClientFactory(HttpClient httpClient) => _httpClient = httpClient;
        
        public HttpClient GetHttpClient() => _httpClient;
    }
}
