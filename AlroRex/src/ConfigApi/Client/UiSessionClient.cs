/*
 * Client side of the UI session lock that the service keeps under api/uisession. Acquire, renew,
 * release, demote and takeover each send one request, and GetStatusAsync only reads the lock
 * state. All of them go through ExecuteRequestOrDefault, so callers must handle a null result.
 * AcquireAsync is the only method that writes UiSessionContext.CurrentSessionId, and it sets the
 * id before the request is sent, so the id is set even when the acquire fails.
 */
using AlroRex.ConfigApi.Client.Interfaces;
using AlroRex.ConfigApi.DTOs;
using TallaLin.Interfaces;
using AlroRex.Factories;
using Newtonsoft.Json;
using velveren.Logger.Extensions;
using System.Net.Http;
using System.Text;
using System.Threading.Tasks;

namespace AlroRex.ConfigApi.Client
{
    /// <summary>
    /// API client for UI session locking.
    /// </summary>
    public class UiSessionClient : BaseApiClient, IUiSessionClient
    {
        public UiSessionClient(
            HttpClient httpClient,
            IRegistry registry,
            ILoggerFactory loggerFactory)
            : base(httpClient, "api/uisession", registry, loggerFactory)
        {
        }

        /// <inheritdoc/>
        public async Task<UiSessionLockResponse> GetStatusAsync()
        {
            var status = await ExecuteRequestOrDefault<UiSessionLockResponse>(
                (uri, ct) => _httpClient.GetAsync(uri, ct),
                _baseRoute,
                "checking UI session status").ConfigureAwait(false);
            return status;
        }

        /// <inheritdoc/>
        public async Task<UiSessionLockResponse> AcquireAsync(UiSessionInfo session)
        {
            // The session this program asks for is the one its later requests name (UiSessionHeaderHandler).
            UiSessionContext.CurrentSessionId = session?.SessionId;
            // A null session serializes to the JSON text null, which is still posted.
            var content = new StringContent(JsonConvert.SerializeObject(session), Encoding.UTF8, "application/json");

            var response = await ExecuteRequestOrDefault<UiSessionLockResponse>(
                (uri, ct) => _httpClient.PostAsync(uri, content, ct),
                _baseRoute + "/acquire",
                "acquiring UI session lock").ConfigureAwait(false);
            return response;
        }

        /// <inheritdoc/>
        public async Task<UiSessionLockResponse> RenewAsync(string sessionId)
        {
            // sessionId is concatenated into the path as given, so it must already be URL-safe; a
            // null id leaves the route ending in /renew/.
            var response = await ExecuteRequestOrDefault<UiSessionLockResponse>(
                (uri, ct) => _httpClient.PostAsync(uri, null, ct),
                _baseRoute + "/renew/" + sessionId,
                "renewing UI session").ConfigureAwait(false);
            return response;
        }

        /// <inheritdoc/>
        public async Task<bool> ReleaseAsync(string sessionId)
        {
            // The release body is read into the private UiSessionReleaseResult, which maps only a
            // Released flag.
            var result = await ExecuteRequestOrDefault<UiSessionReleaseResult>(
                (uri, ct) => _httpClient.PostAsync(uri, null, ct),
                _baseRoute + "/release/" + sessionId,
                "releasing UI session lock").ConfigureAwait(false);
            // A null result becomes false, so false covers both a refused release and a request
            // that did not succeed.
            return result?.Released ?? false;
        }

        /// <inheritdoc/>
        public async Task<UiSessionLockResponse> DemoteAsync(string sessionId)
        {
            // Like renew and release, the id goes into the path unescaped and no body is sent.
            var response = await ExecuteRequestOrDefault<UiSessionLockResponse>(
                (uri, ct) => _httpClient.PostAsync(uri, null, ct),
                _baseRoute + "/demote/" + sessionId,
                "demoting UI session to read-only").ConfigureAwait(false);
            return response;
        }

        /// <inheritdoc/>
        public async Task<UiSessionLockResponse> TakeoverAsync(UiSessionInfo session, string sessionIdToEvict = null)
        {
            var endpoint = _baseRoute + "/takeover";
            // The evict id is optional. When it is null or empty, no query string is added;
            // otherwise it is escaped, e.g. "a b" becomes ?evictSessionId=a%20b.
            if (!string.IsNullOrEmpty(sessionIdToEvict))
                endpoint += "?evictSessionId=" + System.Uri.EscapeDataString(sessionIdToEvict);

            // Unlike AcquireAsync, takeover leaves UiSessionContext.CurrentSessionId untouched.
            var content = new StringContent(JsonConvert.SerializeObject(session), Encoding.UTF8, "application/json");
            var response = await ExecuteRequestOrDefault<UiSessionLockResponse>(
                (uri, ct) => _httpClient.PostAsync(uri, content, ct),
                endpoint,
                "taking over UI session lock").ConfigureAwait(false);
            return response;
        }

        // Small internal type for deserializing release response
        private class UiSessionReleaseResult
        {
            public bool Released { get; set; }
        }
    }
}
