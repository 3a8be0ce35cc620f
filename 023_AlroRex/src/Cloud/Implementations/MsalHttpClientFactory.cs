using Microsoft.Identity.Client;
using System.Net.Http;

namespace AlroRex.Cloud.Implementations
{
    public class MsalHttpClientFactory : IMsalHttpClientFactory
    {
        /// <summary>
        /// One HttpClient is shared by every MSAL instance, set once when the type is first used.
        /// </summary>
        static readonly HttpClient _httpClient;
        static MsalHttpClientFactory() => _httpClient = ServiceLocator.AnonymousHttpClient;
        
        public HttpClient GetHttpClient() => _httpClient;
    }
}
