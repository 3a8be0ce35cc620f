/*
 * Wraps Microsoft Graph calls for one tenant. It gets an app-only token through MSAL, keeps it as
 * the default bearer header of one HttpClient, and sends GET, POST, PATCH, DELETE and $batch
 * requests through SendWithRetryAsync. Each authenticated request delegate first calls
 * RenewAuthorizationHeaderAsync, so a token within 15 minutes of expiry is replaced before the
 * send. SendWithRetryAsync adds a per-attempt timeout, Polly retries on retryable status codes and
 * one forced token refresh on HTTP 401. A second HttpClient that never gets an Authorization
 * header here handles file downloads and Azure PUTs. Token state (header, expiry, raw token,
 * tenant id) is instance state that every authenticated call reads and may rewrite.
 */
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Net;
using System.Net.Http;
using System.Net.Http.Headers;
using System.Security.Claims;
using System.Security.Cryptography.X509Certificates;
using System.Text;
using System.Threading;
using System.Threading.Tasks;
using System.Web.Http;
using Microsoft.Identity.Client;
using AlroRex.Factories;
using AlroRex.Intune.Interfaces;
using AlroRex.Net;
using TordeNia.Intune;
using velveren.Logger;
using velveren.Logger.Extensions;
using Polly;
using Polly.Retry;
using ILoggerFactory = AlroRex.Factories.ILoggerFactory;

namespace AlroRex.Intune
{
    public class IntuneProxy : IIntuneProxy
    {
        /// <summary>
        /// Read buffer size for DownloadFromAzure: 10 × 1024 × 1024 bytes.
        /// </summary>
        private const int TEN_MEGABYTES = 10485760;

        /// <summary>
        /// Carries the bearer token in its DefaultRequestHeaders, so every request sent through it
        /// is authenticated with the current token.
        /// </summary>
        private readonly HttpClient _httpClient;
        /// <summary>
        /// Never receives an Authorization header in this class; it is used for downloads and Azure
        /// PUTs, where the URL itself is sent as given.
        /// </summary>
        private readonly HttpClient _anonymousHttpClient;
        /// <summary>
        /// Hands _httpClient to MSAL, so token requests go through the same handler and proxy as
        /// Graph calls.
        /// </summary>
        private readonly HttpClientFactory _httpClientFactory;
        private readonly VelverenLogger? _logger;

        /// <summary>
        /// Builds a default HttpClientHandler that routes all traffic through the given proxy, then
        /// delegates to the internal constructor.
        /// </summary>
        public IntuneProxy(TenantAuth authenticationSettings, IWebProxy webProxy, ILoggerFactory? loggerFactory = null)
            : this(authenticationSettings, webProxy, loggerFactory, new HttpClientHandler { Proxy = webProxy })
        {
        }

        public string ApplicationId { get; set; } = string.Empty;
        public string ApplicationSecret { get; set; } = string.Empty;
        public string ApplicationCertificateThumbprint { get; set; } = string.Empty;
        public string ApplicationCertificateStoreName { get; set; } = string.Empty;
        public string AuthenticationUrl { get; } = string.Empty;
        /// <summary>
        /// Starts at DateTime.MinValue, so the first RenewAuthorizationHeaderAsync check always
        /// triggers a token fetch.
        /// </summary>
        public DateTime AuthHeaderExpirationDate { get; set; } = DateTime.MinValue;
        public string Authority { get; } = string.Empty;
        public string BaseUrl { get; } = string.Empty;

        /// <summary>
        /// Accepts any HttpMessageHandler; both HttpClients are built on that same handler
        /// instance.
        /// </summary>
        internal IntuneProxy(TenantAuth authenticationSettings, IWebProxy webProxy, ILoggerFactory? loggerFactory, HttpMessageHandler httpMessageHandler)
        {
            _logger = loggerFactory?.CreateInstance(nameof(IntuneProxy));
            Authority = authenticationSettings.Authority;
            this.AuthenticationUrl = authenticationSettings.AuthenticationUrl;
            this.BaseUrl = authenticationSettings.GraphBaseUrl;
            this.WebProxy = webProxy;
            this.ApplicationId = authenticationSettings.ApplicationId;
            // Both clients wrap the same handler, so they share its proxy and connection settings.
            _httpClient = new HttpClient(httpMessageHandler);
            _anonymousHttpClient = new HttpClient(httpMessageHandler);
            _httpClientFactory = new HttpClientFactory(_httpClient);
            // Bounded by a per-call CancellationToken so large uploads/downloads are not cut off prematurely.
            _httpClient.Timeout = System.Threading.Timeout.InfiniteTimeSpan;
            // Setting the anonymous client's timeout to infinite as well leaves DownloadTimeout or
            // UploadTimeout tokens as the only time limit on its calls.
            _anonymousHttpClient.Timeout = System.Threading.Timeout.InfiniteTimeSpan;
        }

        /// <summary>
        /// Re-read from NetUtil, in milliseconds, on every access, so each call uses the current
        /// configured value.
        /// </summary>
        private static TimeSpan UploadTimeout => TimeSpan.FromMilliseconds(NetUtil.GetUploadTimeoutValue());

        private static TimeSpan DownloadTimeout => TimeSpan.FromMilliseconds(NetUtil.GetDownloadTimeoutValue());

        /// <summary>
        /// The returned source cancels its token once the timeout elapses; callers dispose it with
        /// using.
        /// </summary>
        private static CancellationTokenSource CreateTimeoutCts(TimeSpan timeout)
        {
            return new CancellationTokenSource(timeout);
        }

        public X509Certificate2? ApplicationCertificate { get; set; }

        /// <summary>
        /// Raw access token string, copied from the Authorization header parameter after each
        /// acquisition; GetGrantedPermissionsAsync reads roles from it.
        /// </summary>
        public string? JsonWebToken { get; private set; }

        /// <summary>
        /// Value of the token's "tid" claim, refreshed with every new token.
        /// </summary>
        public string? IntuneTenantId { get; private set; }

        public IWebProxy WebProxy { get; }

        public async Task DeleteFromIntuneAsync(string url)
        {
            var errorMsg = string.Empty;
            // The delegate runs once per attempt, so the header check and DeleteAsync repeat on
            // each retry.
            var response = await this.SendWithRetryAsync(
                    async token =>
                    {
                        await this.RenewAuthorizationHeaderAsync().ConfigureAwait(false);
                        return await _httpClient.DeleteAsync(url, token).ConfigureAwait(false);
                    }, DownloadTimeout, "Delete")
                .ConfigureAwait(false);
            try
            {
                // The body is read before the status check so the failure log can include the
                // server's error text.
                errorMsg = await response.Content.ReadAsStringAsync().ConfigureAwait(false);
                response.EnsureSuccessStatusCode();
            }
            catch (Exception)
            {
                this._logger?.LogError(errorMsg);
                throw;
            }
        }

        public IConfidentialClientApplication CreateApplication(string applicationSecret)
        {
            // EnableSharedCacheOptions makes MSAL keep its token cache across application
            // instances. Building a new app on each call can still return a cached token unless
            // forceRefresh is set.
            var app = ConfidentialClientApplicationBuilder.Create(ApplicationId)
                .WithClientSecret(applicationSecret)
                .WithAuthority(this.Authority)
                .WithLegacyCacheCompatibility(false)
                .WithCacheOptions(CacheOptions.EnableSharedCacheOptions)
                .WithHttpClientFactory(_httpClientFactory)
                .Build();
            return app;
        }

        public IConfidentialClientApplication CreateApplication(X509Certificate2 applicationCertificate)
        {
            // Same configuration as the secret overload, but the client authenticates with the
            // certificate's key.
            var app = ConfidentialClientApplicationBuilder.Create(ApplicationId)
                .WithCertificate(applicationCertificate)
                .WithAuthority(this.Authority)
                .WithLegacyCacheCompatibility(false)
                .WithCacheOptions(CacheOptions.EnableSharedCacheOptions)
                .WithHttpClientFactory(_httpClientFactory)
                .Build();
            return app;
        }

        /// <summary>
        /// Replaces the default Authorization header on _httpClient. Requests already started keep
        /// their header, and later ones use the new token. forceRefresh makes MSAL skip its cache.
        /// </summary>
        internal virtual async Task GetAuthorizationHeaderAsync(bool forceRefresh = false)
        {
            this._logger?.LogDebug($"Getting authorization header from: {Authority}");
            try
            {
                var authenticationResultTask = await this.GetAuthenticationResultTaskAsync(forceRefresh).ConfigureAwait(false);
                var authenticationResult = authenticationResultTask;

                _httpClient.DefaultRequestHeaders.Authorization = new AuthenticationHeaderValue(authenticationResult.TokenType, authenticationResult.AccessToken);

                // The expiry set here drives RenewAuthorizationHeaderAsync. A token that expires
                // at 10:00 is renewed by the first call made after 9:45.
                AuthHeaderExpirationDate = authenticationResult.ExpiresOn.DateTime;
                JsonWebToken = _httpClient.DefaultRequestHeaders.Authorization.Parameter;
                IntuneTenantId = JwtTokenHelper.GetClaimFromToken(authenticationResult.AccessToken, "tid", this._logger);

                this._logger?.LogDebug($"Authentication header acquired. TenantId: {this.IntuneTenantId} Expiration date (local time): {AuthHeaderExpirationDate.ToLocalTime()}");
            }
            catch (MsalServiceException msalException)
            {
                // Both catch blocks log with the same help reference and rethrow, so callers still
                // see the original exception.
                this._logger?.LogException("while attempting to get the authorization header: ", msalException, "https://docs.example/ui-doc-azure-app-registration-win32");
                throw;
            }
            catch (Exception e)
            {
                this._logger?.LogException("while attempting to get the authorization header: ", e, "https://docs.example/ui-doc-azure-app-registration-win32");
                throw;
            }
        }

        private async Task<AuthenticationResult> GetAuthenticationResultTaskAsync(bool forceRefresh)
        {
            IConfidentialClientApplication app;

            // A certificate takes precedence: ApplicationSecret is used only when
            // ApplicationCertificate is null.
            if (ApplicationCertificate != null)
            {
                app = CreateApplication(ApplicationCertificate);
            }
            else
            {
                app = CreateApplication(ApplicationSecret);
            }

            // Requests the app-only scope formed as AuthenticationUrl + "/.default". For example,
            // AuthenticationUrl "X" gives the scope "X/.default".
            var new_authentication_result = await app.AcquireTokenForClient(new []{AuthenticationUrl + "/.default"})
                .WithForceRefresh(forceRefresh)
                .ExecuteAsync().ConfigureAwait(false);
            return new_authentication_result;
        }

        public async Task<IEnumerable<string>> GetGrantedPermissionsAsync()
        {
            // Makes sure JsonWebToken holds a current token before its role claims are read.
            await this.RenewAuthorizationHeaderAsync().ConfigureAwait(false);
            var result = JwtTokenHelper.GetRolesFromToken(JsonWebToken, this._logger);
            return result.Select(r => r.Value);
        }

        public async Task<string> GetFromIntuneAsync(string url, ConsistencyLevel level = ConsistencyLevel.Default, bool lightweightRetry = false)
        {
            // The Poll profile changes the retry count and delays used by BuildGraphRetryPolicy.
            // Standard is used otherwise.
            var profile = lightweightRetry ? GraphRetryPolicy.RetryProfile.Poll : GraphRetryPolicy.RetryProfile.Standard;
            var response = await this.SendWithRetryAsync(
                    async token =>
                    {
                        // The header is set on this attempt's own request, since concurrent GETs
                        // share the client's default headers. Graph requires it for advanced
                        // queries such as $count and $search.
                        var request = new HttpRequestMessage(HttpMethod.Get, url);
                        // Eventual consistency is only requested when the caller asks for it.
                        if (level == ConsistencyLevel.Eventual)
                            request.Headers.Add("ConsistencyLevel", "eventual");
                        await this.RenewAuthorizationHeaderAsync().ConfigureAwait(false);
                        return await _httpClient.SendAsync(request, token).ConfigureAwait(false);
                    }, DownloadTimeout, "Get", profile)
                .ConfigureAwait(false);

            if (!response.IsSuccessStatusCode)
            {
                this._logger?.LogWarning($"Graph GET request to {NetUtil.GetSanitizedUrl(url)} failed with HTTP {(int)response.StatusCode} ({response.ReasonPhrase}).");
                // HttpResponseException carries the full response, so callers can inspect the
                // status and body.
                throw new HttpResponseException(response);
            }

            return await response.Content.ReadAsStringAsync().ConfigureAwait(false);
        }

        public string PostBatchToAzure(string batch)
        {
            var batchContent = new StringContent(batch, Encoding.UTF8, "application/json");
            // Wraps the string as UTF-8 JSON and blocks the calling thread until the async batch
            // post completes.
            return PostBatchToAzureAsync(batchContent).GetAwaiter().GetResult();
        }

        public async Task<string> PostBatchToAzureAsync(StringContent batch)
        {
            var result = string.Empty;
            // The body is read once into a string, and each attempt builds new StringContent from
            // it, because content that has been sent cannot be sent again.
            var batchBody = await batch.ReadAsStringAsync().ConfigureAwait(false);
            var response = await this.SendWithRetryAsync(
                    async token =>
                    {
                        await this.RenewAuthorizationHeaderAsync().ConfigureAwait(false);
                        var batchRequest = new StringContent(batchBody, Encoding.UTF8, "application/json");
                        // The batch endpoint is BaseUrl plus "/$batch". For BaseUrl "X" the POST
                        // goes to "X/$batch".
                        return await _httpClient.PostAsync(this.BaseUrl + "/$batch", batchRequest, token).ConfigureAwait(false);
                    }, UploadTimeout, "Batch")
                .ConfigureAwait(false);
            result = await response.Content.ReadAsStringAsync().ConfigureAwait(false);
            try
            {
                // If every retry returned a retryable status, the last response arrives here and
                // this call throws for it.
                response.EnsureSuccessStatusCode();
            }
            catch (HttpRequestException exception)
            {
                this._logger?.LogException($"during a Post: HttpStatus: {response.StatusCode}", exception);
                throw;
            }
            return result;
        }

        public async Task<HttpResponseMessage> PatchToIntuneAsync(string url, string body)
        {
            var response = await this.SendWithRetryAsync(
                    async token =>
                    {
                        // A new HttpRequestMessage is built on every attempt, since a request
                        // message can be sent only once.
                        var request = new HttpRequestMessage(new HttpMethod("PATCH"), url)
                        {
                            Content = new StringContent(body, Encoding.UTF8, "application/json")
                        };

                        await this.RenewAuthorizationHeaderAsync().ConfigureAwait(false);
                        return await _httpClient.SendAsync(request, token).ConfigureAwait(false);
                    }, UploadTimeout, "Patch")
                .ConfigureAwait(false);
            // The body is read before the status check so the log entry can include it through
            // DescribeFailedResponse.
            var result = await response.Content.ReadAsStringAsync().ConfigureAwait(false);
            try
            {
                response.EnsureSuccessStatusCode();
            }
            catch (HttpRequestException exception)
            {
                this._logger?.LogException($"during a Patch: HttpStatus: {response.StatusCode}. {DescribeFailedResponse(url, response, result)}", exception);
                throw;
            }
            // Returns the response itself, not the string read above, so callers can check headers
            // and status.
            return response;
        }

        public HttpResponseMessage PatchToIntune(string url, string body)
        {
            return PatchToIntuneAsync(url, body).GetAwaiter().GetResult();
        }

        public string PostToIntune(string url, string body)
        {
            // Blocks on the async post, then reads the response body as the return value.
            var response = PostToIntuneAsync(url, body).GetAwaiter().GetResult();
            return response.Content.ReadAsStringAsync().GetAwaiter().GetResult();
        }

        public async Task<HttpResponseMessage> PostToIntuneAsync(string url, string body)
        {
            var response = await this.SendWithRetryAsync(
                    async token =>
                    {
                        await this.RenewAuthorizationHeaderAsync().ConfigureAwait(false);
                        var request = new StringContent(body, Encoding.UTF8, "application/json");
                        return await _httpClient.PostAsync(url, request, token).ConfigureAwait(false);
                    }, UploadTimeout, "Post")
                .ConfigureAwait(false);
            var result = await response.Content.ReadAsStringAsync().ConfigureAwait(false);
            try
            {
                response.EnsureSuccessStatusCode();
            }
            catch (HttpRequestException exception)
            {
                this._logger?.LogException($"during a Post: HttpStatus: {response.StatusCode}. {DescribeFailedResponse(url, response, result)}", exception);
                throw;
            }
            return response;
        }

        /// <summary>
        /// Builds a one-line diagnostic that includes the sanitized URL, the response body and the
        /// Graph correlation headers request-id, client-request-id and Date.
        /// </summary>
        private static string DescribeFailedResponse(string url, HttpResponseMessage response, string content) =>
            "Url: " + NetUtil.GetSanitizedUrl(url) +
            ", Response: " + content +
            ", request-id: " + GetHeaderValue(response, "request-id") +
            ", client-request-id: " + GetHeaderValue(response, "client-request-id") +
            ", Date: " + GetHeaderValue(response, "Date");

        private static string GetHeaderValue(HttpResponseMessage response, string headerName)
        {
            if (response?.Headers is not null)
            {
                if (response.Headers.TryGetValues(headerName, out var values) ||
                    (response.Content?.Headers is not null && response.Content.Headers.TryGetValues(headerName, out values)))
                {
                    return string.Join(",", values!);
                }
            }
            return "<none>";
        }

        private async Task RenewAuthorizationHeaderAsync()
        {
            // Refreshes once the token has less than 15 minutes left. For example, at 9:50 UTC
            // with expiry at 10:00, 10:05 ≥ 10:00, so a new token is fetched.
            if (DateTime.UtcNow.AddMinutes(15d) >= AuthHeaderExpirationDate)
                await this.GetAuthorizationHeaderAsync().ConfigureAwait(false);
        }

        public void DownloadFromAzure(string url, string path)
        {
            var bytesRead = 0;
            // One buffer is reused for every read; each chunk copies only bytesRead bytes, so a
            // short final read writes no stale data.
            var buffer = new byte[TEN_MEGABYTES];

            using var timeoutCts = CreateTimeoutCts(DownloadTimeout);
            using var request = new HttpRequestMessage(HttpMethod.Get, url);
            // ResponseHeadersRead returns as soon as the headers arrive, so the body is streamed
            // to disk rather than buffered in memory.
            using var response = _anonymousHttpClient.SendAsync(request, HttpCompletionOption.ResponseHeadersRead, timeoutCts.Token)
                .GetAwaiter().GetResult();
            response.EnsureSuccessStatusCode();

            using var myResponseStream = response.Content.ReadAsStreamAsync().GetAwaiter().GetResult();
            // FileMode.Create truncates any existing file at path.
            using var myFileStream = File.Open(path, FileMode.Create, FileAccess.Write);

            // Read returns 0 only at the end of the stream, which ends the loop.
            while ((bytesRead = myResponseStream.Read(buffer, 0, buffer.Length)) != 0)
            {
                myFileStream.Write(buffer, 0, bytesRead);
            }

            myFileStream.Flush();
            myFileStream.Close();
        }

        public async Task DownloadFile(string url, string path, CancellationToken ct)
        {
            using var timeoutCts = CreateTimeoutCts(DownloadTimeout);
            // Linking the two tokens stops the download when either the caller cancels or
            // DownloadTimeout elapses.
            using var linkedCts = CancellationTokenSource.CreateLinkedTokenSource(ct, timeoutCts.Token);
            using var request = new HttpRequestMessage(HttpMethod.Get, url);
            using var response = await this._anonymousHttpClient
                .SendAsync(request, HttpCompletionOption.ResponseHeadersRead, linkedCts.Token)
                .ConfigureAwait(false);

            response.EnsureSuccessStatusCode();

            using var stream = await response.Content.ReadAsStreamAsync().ConfigureAwait(false);
            // File.Create overwrites an existing file at path.
            using var writer = File.Create(path);
            // The linked token also bounds the body copy, not only the wait for response headers.
            await stream.CopyToAsync(writer, 4096, linkedCts.Token).ConfigureAwait(false);
        }

        public HttpResponseMessage PutToAzure(string url, string body)
        {
            return PutToAzureAsync(url, body).GetAwaiter().GetResult();
        }

        public async Task<HttpResponseMessage> PutToAzureAsync(string url, string body)
        {
            var response = await this.SendWithRetryAsync(
                    token =>
                    {
                        // The body is encoded as ISO-8859-1 text, and new content is built for
                        // each attempt.
                        var request = new StringContent(body, Encoding.GetEncoding("iso-8859-1"));
                        // Uses the anonymous client. refreshOnUnauthorized is false, because
                        // refreshing the Graph token would not change this request.
                        return _anonymousHttpClient.PutAsync(url, request, token);
                    }, UploadTimeout, "Azure Put", refreshOnUnauthorized: false)
                .ConfigureAwait(false);
            return response;
        }

        /// <summary>
        /// Sends a single Graph/Azure request with per-attempt timeout, transient retry (Polly) and optional single 401 token-refresh retry.
        /// The <paramref name="send"/> delegate creates a fresh HttpRequestMessage/content on every invocation so request content is re-sendable.
        /// </summary>
        internal async Task<HttpResponseMessage> SendWithRetryAsync(
            Func<CancellationToken, Task<HttpResponseMessage>> send,
            TimeSpan timeout,
            string operation,
            GraphRetryPolicy.RetryProfile profile = GraphRetryPolicy.RetryProfile.Standard,
            bool refreshOnUnauthorized = true)
        {
            // Each attempt gets its own timeout source, so a retry gets a full timeout window
            // instead of the time left over from earlier attempts.
            async Task<HttpResponseMessage> AttemptAsync()
            {
                using var cts = CreateTimeoutCts(timeout);
                return await send(cts.Token).ConfigureAwait(false);
            }

            async Task<HttpResponseMessage> ExecuteWithRetryAsync()
            {
                // A new policy is built for each call, so its retry count and log text match this
                // operation and profile.
                return await this.BuildGraphRetryPolicy(operation, profile).ExecuteAsync(AttemptAsync).ConfigureAwait(false);
            }

            var response = await ExecuteWithRetryAsync().ConfigureAwait(false);

            // A 401 is handled here rather than by Polly: the stale response is disposed, a new
            // token is forced, and the full retry sequence runs one more time. At most two rounds
            // of attempts are made.
            if (refreshOnUnauthorized && response.StatusCode == HttpStatusCode.Unauthorized)
            {
                response.Dispose();
                this._logger?.LogWarning($"{operation} returned HTTP 401. Refreshing token and retrying once.");
                // forceRefresh updates AuthHeaderExpirationDate as well, so
                // RenewAuthorizationHeaderAsync in the next round does not fetch again.
                await this.GetAuthorizationHeaderAsync(forceRefresh: true).ConfigureAwait(false);
                response = await ExecuteWithRetryAsync().ConfigureAwait(false);
            }

            return response;
        }

        /// <summary>
        /// Retries responses with a retryable HTTP status. Honors Retry-After, otherwise backs off exponentially.
        /// Individual request/network timeouts (TaskCanceledException from a linked timeout CTS) are NOT retried.
        /// </summary>
        private AsyncRetryPolicy<HttpResponseMessage> BuildGraphRetryPolicy(string operation, GraphRetryPolicy.RetryProfile profile = GraphRetryPolicy.RetryProfile.Standard) =>
            Policy<HttpResponseMessage>
                .HandleResult(r => GraphRetryPolicy.IsRetryableStatus((int)r.StatusCode))
                .WaitAndRetryAsync(
                    GraphRetryPolicy.GetMaxAttempts(profile),
                    (attempt, outcome, _) =>
                    {
                        // Polly's attempt number starts at 1, so attempt − 1 gives GetDelay a
                        // zero-based index. A Retry-After value from the response is passed along
                        // for GetDelay to use.
                        var retryAfter = GraphRetryPolicy.GetRetryAfter(outcome.Result);
                        return GraphRetryPolicy.GetDelay(retryAfter, attempt - 1, profile);
                    },
                    (outcome, delay, attempt, _) =>
                    {
                        // Only handled results reach here; exceptions such as timeout
                        // cancellations are not handled by this policy and pass straight to the
                        // caller.
                        var response = outcome.Result;
                        if (response != null)
                        {
                            var hasRetryAfter = GraphRetryPolicy.GetRetryAfter(response).HasValue;
                            this._logger?.LogWarning($"{operation} returned HTTP {(int)response.StatusCode} ({response.StatusCode}). " +
                                                     $"Retry {attempt}/{GraphRetryPolicy.GetMaxAttempts(profile)} in {delay.TotalSeconds:F1}s " +
                                                     (hasRetryAfter ? "(honoring Retry-After)." : "(exponential back-off)."));
                            // The discarded response is disposed before the next attempt so its
                            // connection is released.
                            response.Dispose();
                        }
                        return Task.CompletedTask;
                    });

        public enum ConsistencyLevel
        {
            Default = 0,
            /// <summary>
            /// Makes GetFromIntuneAsync add the "ConsistencyLevel: eventual" header.
            /// </summary>
            Eventual = 1,
        }
    }
}
