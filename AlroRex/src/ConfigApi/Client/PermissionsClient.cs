/*
 * Reads the caller's permission details from the service with one GET on the permissions route,
 * going through the inherited ExecuteRequest with the cancellation token.
 */
using AlroRex.ConfigApi.Client.Interfaces;
using AlroRex.ConfigApi.DTOs;
using AlroRex.Factories;
using TallaLin.Interfaces;
using System.Net.Http;
using System.Threading;
using System.Threading.Tasks;

namespace AlroRex.ConfigApi.Client
{
    /// <summary>
    /// Client for the ConfigApi permission-detail endpoint.
    /// </summary>
    public class PermissionsClient : BaseApiClient, IPermissionsClient
    {
        public PermissionsClient(HttpClient httpClient, IRegistry registry, ILoggerFactory loggerFactory)
            : base(httpClient, "api/permissions", registry, loggerFactory)
        {
        }

        /// <inheritdoc />
        public async Task<PermissionsResponse> GetPermissionsAsync(CancellationToken cancellationToken = default)
        {
            // The route is the base route itself, with no suffix or query string.
            return await ExecuteRequest<PermissionsResponse>(
                (uri, ct) => _httpClient.GetAsync(uri, ct),
                _baseRoute, cancellationToken).ConfigureAwait(false);
        }
    }
}
