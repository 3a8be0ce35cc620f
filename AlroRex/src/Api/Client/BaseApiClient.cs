/*
 * Holds the shared HttpClient and the route prefix that each derived API client appends to its
 * requests.
 */
using System.Net.Http;

namespace AlroRex.Api.Client
{
    public class BaseApiClient
    {
        internal readonly HttpClient _httpClient;
        internal readonly string _baseRoute;

        public BaseApiClient(HttpClient httpClient, string baseRoute)
        {
            _httpClient = httpClient;
            _baseRoute = baseRoute;
        }
    }
}
