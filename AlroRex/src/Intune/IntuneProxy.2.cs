/*
 * Wraps Graph-style HTTP calls (GET, POST, batch POST, PATCH, DELETE) and unauthenticated blob
 * PUTs and file downloads behind one proxy-aware object. Authenticated calls go through
 * SendWithRetryAsync, whose send delegate first runs RenewAuthorizationHeaderAsync. That fetches
 * an MSAL client-credentials token when the cached one is within 15 minutes of expiry and writes
 * it into the shared client's default Authorization header. Each attempt gets its own timeout
 * token, and responses with a retryable status are disposed and retried by a Polly policy built
 * from GraphRetryPolicy. Blob and download calls use a second client that never receives the
 * Authorization header.
 */
using Microsoft.Identity.Client;
using velveren.Logger;
using velveren.Logger.Extensions;
using AlroRex.Factories;
using AlroRex.Intune.Interfaces;
using AlroRex.Net;
using TordeNia.Intune;
using Polly;
using Polly.Retry;
using System;
using System.Collections.Generic;
using System.Linq;
using System.Net;
using System.Net.Http;
using System.Net.Http.Headers;
using System.Security.Cryptography.X509Certificates;
using System.Text;
using System.Threading;
using System.Threading.Tasks;
using System.Web.Http;

namespace AlroRex.Intune
{
    /// <summary>
    /// The Authorization header, JsonWebToken, IntuneTenantId and AuthHeaderExpirationDate are
    /// mutable state shared by every call on one instance, and each authenticated call may rewrite
    /// them.
    /// </summary>
    public class IntuneProxy : IIntuneProxy
    {
        /// <summary>
        /// Authenticated client: its DefaultRequestHeaders.Authorization is replaced on every token
        /// renewal, so every request sent through it carries the current token.
        /// </summary>
        private readonly HttpClient _httpClient;
        /// <summary>
        /// Shares the same handler and proxy as _httpClient but never gets an Authorization header,
        /// so blob PUTs and downloads go out with no bearer token.
        /// </summary>
        private readonly HttpClient _anonymousHttpClient;
        /// <summary>
        /// Hands _httpClient to MSAL so token requests also go through the configured proxy.
        /// </summary>
        private readonly HttpClientFactory _httpClientFactory;
        private readonly VelverenLogger? _logger;

        // Buffer size constant for file downloads
        private const int TEN_MEGABYTES = 10485760;

        /// <summary>
        /// Eventual makes GetFromIntuneAsync add a "ConsistencyLevel: eventual" header to that
        /// request only; Default adds nothing.
        /// </summary>
        public enum ConsistencyLevel
        {
            Default,
            Eventual
        }

        public string ApplicationId { get; set; } = string.Empty;
        public string ApplicationSecret { get; set; } = string.Empty;
        public string ApplicationCertificateThumbprint { get; set; } = string.Empty;
        public string ApplicationCertificateStoreName { get; set; } = string.Empty;
        public X509Certificate2? ApplicationCertificate { get; set; }
        public string AuthenticationUrl { get; } = string.Empty;
        /// <summary>
        /// Starts at construction time, so the first RenewAuthorizationHeaderAsync sees the token
        /// as already inside the 15-minute window and fetches one.
        /// </summary>
        public DateTime AuthHeaderExpirationDate { get; set; } = DateTime.UtcNow;
        public string Authority { get; } = string.Empty;
        public string BaseUrl { get; } = string.Empty;
        /// <summary>
        /// Set from the Authorization header parameter, which is the raw access token; it stays
        /// null until the first renewal.
        /// </summary>
        public string? JsonWebToken { get; private set; }
        /// <summary>
        /// Read from the token's "tid" claim at each renewal.
        /// </summary>
        public string? IntuneTenantId { get; private set; }
        public IWebProxy WebProxy { get; }

        /// <summary>
        /// Per-request upload timeout.
        /// </summary>
        private static TimeSpan UploadTimeout => TimeSpan.FromMilliseconds(NetUtil.GetUploadTimeoutValue());

        /// <summary>
        /// Per-request download/operation timeout.
        /// </summary>
        private static TimeSpan DownloadTimeout => TimeSpan.FromMilliseconds(NetUtil.GetDownloadTimeoutValue());

        /// <summary>
        /// Creates a cancellation source that cancels after the given timeout.
        /// Caller is responsible for disposing.
        /// </summary>
        private static CancellationTokenSource CreateTimeoutCts(TimeSpan timeout)
            => new CancellationTokenSource(timeout);


        /// <summary>
        /// No token is fetched here; the first authenticated call triggers it.
        /// </summary>
        public IntuneProxy(TenantAuth authenticationSettings, IWebProxy webProxy, ILoggerFactory? loggerFactory = null)
        {
            _logger = loggerFactory?.CreateInstance("IntuneProxy");

            Authority = authenticationSettings.Authority;
            AuthenticationUrl = authenticationSettings.AuthenticationUrl;
            BaseUrl = authenticationSettings.GraphBaseUrl;

            WebProxy = webProxy;
            ApplicationId = authenticationSettings.ApplicationId;

            // Keep the proxy on both the Graph and the anonymous blob/CDN clients.
            // Reusing these clients avoids per-call HttpClient instances.
            var httpClientHandler = new HttpClientHandler
            {
                Proxy = webProxy
            };

            // Both clients wrap one handler, so they share the proxy setting and its connection
            // handling.
            _httpClient = new HttpClient(httpClientHandler);
            _anonymousHttpClient = new HttpClient(httpClientHandler);
            _httpClientFactory = new HttpClientFactory(_httpClient);

            // With the client-level timeout disabled, only the CancellationTokenSource made per
            // attempt or per download limits how long a request may run.
            _httpClient.Timeout = Timeout.InfiniteTimeSpan;
            _anonymousHttpClient.Timeout = Timeout.InfiniteTimeSpan;
        }

        #region Delete
        /// <summary>
        /// The body is read before the status check so that, on failure, the server's error text is
        /// what gets logged before the exception is rethrown.
        /// </summary>
        public async Task DeleteFromIntuneAsync(string url)
        {
            var errorMsg = string.Empty;
            var response = await SendWithRetryAsync(async token =>
            {
                await RenewAuthorizationHeaderAsync().ConfigureAwait(false);
                return await _httpClient.DeleteAsync(url, token).ConfigureAwait(false);
            }, DownloadTimeout, "Delete", GraphRetryPolicy.RetryProfile.Standard).ConfigureAwait(false);

            try
            {
                // On success the body is read but discarded; on failure errorMsg already holds it
                // when the catch runs.
                errorMsg = await response.Content.ReadAsStringAsync().ConfigureAwait(false);
                response.EnsureSuccessStatusCode();
            }
            catch (Exception)
            {
                _logger?.LogError(errorMsg);
                throw;
            }
        }
        #endregion

        #region Create
        /// <summary>
        /// A new MSAL application is built on each renewal, so its in-memory token cache lasts only
        /// for that one acquisition.
        /// </summary>
        public IConfidentialClientApplication CreateApplication(string applicationSecret)
        {
            IConfidentialClientApplication app = ConfidentialClientApplicationBuilder.Create(ApplicationId)
                .WithClientSecret(applicationSecret)
                .WithAuthority(Authority)
                .WithLegacyCacheCompatibility(false)
                .WithHttpClientFactory(_httpClientFactory)
                .Build();
            return app;
        }

        /// <summary>
        /// Same as the secret overload but authenticates with the certificate;
        /// GetAuthenticationResultTaskAsync picks this one whenever ApplicationCertificate is set.
        /// </summary>
        public IConfidentialClientApplication CreateApplication(X509Certificate2 applicationCertificate)
        {
            IConfidentialClientApplication app = ConfidentialClientApplicationBuilder.Create(ApplicationId)
                .WithCertificate(applicationCertificate)
                .WithAuthority(Authority)
                .WithLegacyCacheCompatibility(false)
                .WithHttpClientFactory(_httpClientFactory)
                .Build();
            return app;
        }

        /// <summary>
        /// Replaces the shared Authorization header, expiry, JsonWebToken and tenant id in one
        /// pass; any exception is logged and rethrown, so callers of the request see the token
        /// failure.
        /// </summary>
        private async Task GetAuthorizationHeaderAsync()
        {
            _logger?.LogInformation($"Getting authorization header from: {Authority}");
            try
            {
                var authenticationResult = await GetAuthenticationResultTaskAsync().ConfigureAwait(false);
                // The header scheme comes from the token result (typically "Bearer"), and the
                // value is the access token itself.
                _httpClient.DefaultRequestHeaders.Authorization =
                    new AuthenticationHeaderValue(authenticationResult.TokenType, authenticationResult.AccessToken);
                // ExpiresOn is a DateTimeOffset; its DateTime part is stored and compared against
                // DateTime.UtcNow in RenewAuthorizationHeaderAsync.
                AuthHeaderExpirationDate = authenticationResult.ExpiresOn.DateTime;
                JsonWebToken = _httpClient.DefaultRequestHeaders.Authorization.Parameter;
                IntuneTenantId = JwtTokenHelper.GetClaimFromToken(authenticationResult.AccessToken, "tid", _logger);
                _logger?.LogDebug(
                    $"Authentication header acquired. TenantId: {IntuneTenantId} Expiration date (local time): {AuthHeaderExpirationDate.ToLocalTime()}");
            }
            catch (MsalServiceException m)
            {
                _logger?.LogException("while attempting to get the authorization header: ", m,
                    "https://vendor-docs.example/ui-doc-azure-app-registration-win32");
                throw;
            }
            catch (Exception ex)
            {
                _logger?.LogException("while attempting to get the authorization header: ", ex,
                    "https://vendor-docs.example/ui-doc-azure-app-registration-win32");
                throw;
            }
        }

        private async Task<AuthenticationResult> GetAuthenticationResultTaskAsync()
        {
            // A certificate takes precedence over ApplicationSecret; the secret is used only when
            // ApplicationCertificate is null.
            var applicationClient = ApplicationCertificate != null ? CreateApplication(ApplicationCertificate) : CreateApplication(ApplicationSecret);
            // Client-credentials flow with the ".default" scope of the resource, so the token
            // carries the app's statically granted roles; for an AuthenticationUrl of "X" the
            // scope is "X/.default".
            var result = await applicationClient.AcquireTokenForClient(new[]
                {
                    AuthenticationUrl + "/.default"
                })
                .ExecuteAsync().ConfigureAwait(false);

            return result;
        }

        /// <summary>
        /// Renews first so JsonWebToken is populated, then returns the values of the role claims in
        /// the cached token without calling the server.
        /// </summary>
        public async Task<IEnumerable<string>> GetGrantedPermissionsAsync()
        {
            await RenewAuthorizationHeaderAsync().ConfigureAwait(false);
            return JwtTokenHelper.GetRolesFromToken(JsonWebToken, _logger).Select(r => r.Value);
        }
        #endregion

        #region Get
        /// <summary>
        /// Non-success responses that remain after retries become an HttpResponseException carrying
        /// the response; on success the body is returned as a string.
        /// </summary>
        public async Task<string> GetFromIntuneAsync(string url, ConsistencyLevel level = ConsistencyLevel.Default, bool lightweightRetry = false)
        {
            // The lightweight flag only changes the retry profile passed to GraphRetryPolicy; the
            // timeout stays DownloadTimeout.
            var profile = lightweightRetry ? GraphRetryPolicy.RetryProfile.Lightweight : GraphRetryPolicy.RetryProfile.Standard;
            var response = await SendWithRetryAsync(async token =>
            {
                // ConsistencyLevel is set on each request message, so concurrent GETs with
                // different levels do not share one header collection. A new message is built per
                // attempt since an HttpRequestMessage can be sent only once.
                var request = new HttpRequestMessage(HttpMethod.Get, url);
                if (level == ConsistencyLevel.Eventual)
                {
                    request.Headers.Add("ConsistencyLevel", "eventual");
                }

                await RenewAuthorizationHeaderAsync().ConfigureAwait(false);
                return await _httpClient.SendAsync(request, token).ConfigureAwait(false);
            }, DownloadTimeout, "Get", profile).ConfigureAwait(false);

            // Logs the URL through NetUtil.GetSanitizedUrl rather than raw, then throws with the
            // last response, which the retry policy did not dispose.
            if (!response.IsSuccessStatusCode)
            {
                _logger?.LogWarning($"Graph GET request to {NetUtil.GetSanitizedUrl(url)} failed with HTTP {(int)response.StatusCode} ({response.ReasonPhrase}).");
                throw new HttpResponseException(response);
            }

            var result = await response.Content.ReadAsStringAsync().ConfigureAwait(false);
            return result;
        }
        #endregion

        #region Post
        /// <summary>
        /// Blocking wrapper: wraps the JSON text and waits on the async batch post.
        /// </summary>
        public string PostBatchToAzure(string batch)
        {
            var httpPayload = new StringContent(batch, Encoding.UTF8, "application/json");
            return PostBatchToAzureAsync(httpPayload).GetAwaiter().GetResult();
        }

        /// <summary>
        /// Posts to BaseUrl + "/$batch", e.g. a BaseUrl of "B" posts to "B/$batch", and returns the
        /// response body once the status is a success.
        /// </summary>
        public async Task<string> PostBatchToAzureAsync(StringContent batch)
        {
            // The content is read to a string once so each retry attempt can build its own
            // StringContent from the same text.
            var payload = await batch.ReadAsStringAsync().ConfigureAwait(false);
            var response = await SendWithRetryAsync(async token =>
            {
                await RenewAuthorizationHeaderAsync().ConfigureAwait(false);
                var httpPayload = new StringContent(payload, Encoding.UTF8, "application/json");
                return await _httpClient.PostAsync(BaseUrl + "/$batch", httpPayload, token).ConfigureAwait(false);
            }, UploadTimeout, "Batch", GraphRetryPolicy.RetryProfile.Standard).ConfigureAwait(false);
            var msg = await response.Content.ReadAsStringAsync().ConfigureAwait(false);
            try
            {
                response.EnsureSuccessStatusCode();
            }
            catch (HttpRequestException httpRequestException)
            {
                _logger?.LogException($"during a Post: HttpStatus: {response.StatusCode}",
                    httpRequestException);
                throw;
            }

            return msg;
        }
        #endregion

        #region Patch
        /// <summary>
        /// Returns the response itself on success, leaving the caller to read and dispose it; on
        /// failure the body and tracing headers are logged before rethrowing.
        /// </summary>
        public async Task<HttpResponseMessage> PatchToIntuneAsync(string url, string body)
        {
            var response = await SendWithRetryAsync(async token =>
            {
                var request = new HttpRequestMessage(new HttpMethod("PATCH"), url)
                {
                    Content = new StringContent(body, Encoding.UTF8, "application/json")
                };
                await RenewAuthorizationHeaderAsync().ConfigureAwait(false);
                return await _httpClient.SendAsync(request, token).ConfigureAwait(false);
            }, UploadTimeout, "Patch", GraphRetryPolicy.RetryProfile.Standard).ConfigureAwait(false);
            try
            {
                response.EnsureSuccessStatusCode();
            }
            catch (HttpRequestException ex)
            {
                // The body is read only on failure, so a successful response's content is left
                // unread for the caller.
                var content = await response.Content.ReadAsStringAsync().ConfigureAwait(false);
                _logger?.LogException($"during a Patch: HttpStatus: {response.StatusCode}. {DescribeFailedResponse(url, response, content)}",
                    ex);
                throw;
            }

            return response;
        }

        /// <summary>
        /// Blocking wrapper over PatchToIntuneAsync; exceptions surface directly because
        /// GetAwaiter().GetResult() does not wrap them.
        /// </summary>
        public HttpResponseMessage PatchToIntune(string url, string body)
        {
            return PatchToIntuneAsync(url, body).GetAwaiter().GetResult();
        }
        #endregion

        #region Post
        /// <summary>
        /// Blocking wrapper that returns only the response body; a non-success status throws from
        /// PostToIntuneAsync before the body is read here.
        /// </summary>
        public string PostToIntune(string url, string body)
        {
            var responseMessage = PostToIntuneAsync(url, body).GetAwaiter().GetResult();
            return responseMessage.Content.ReadAsStringAsync().GetAwaiter().GetResult();
        }

        /// <summary>
        /// Unlike PostBatchToAzureAsync, the caller supplies the full URL and gets back the
        /// response message rather than its body.
        /// </summary>
        public async Task<HttpResponseMessage> PostToIntuneAsync(string url, string body)
        {
            var response = await SendWithRetryAsync(async token =>
            {
                await RenewAuthorizationHeaderAsync().ConfigureAwait(false);
                var httpPayload = new StringContent(body, Encoding.UTF8, "application/json");
                return await _httpClient.PostAsync(url, httpPayload, token).ConfigureAwait(false);
            }, UploadTimeout, "Post", GraphRetryPolicy.RetryProfile.Standard).ConfigureAwait(false);
            // Read up front so it is available both for the failure log and, on success, still
            // buffered for the caller.
            var errorMessage = await response.Content.ReadAsStringAsync().ConfigureAwait(false);
            try
            {
                response.EnsureSuccessStatusCode();
            }
            catch (HttpRequestException httpRequestException)
            {
                _logger?.LogException($"during a Post: HttpStatus: {response.StatusCode}. {DescribeFailedResponse(url, response, errorMessage)}",
                    httpRequestException);
                throw;
            }

            return response;
        }
        #endregion
        /// <summary>
        /// Builds a failure description for Graph error responses: the sanitized URL
        /// (<see cref="NetUtil.GetSanitizedUrl"/>), the response body and the request-id,
        /// client-request-id and Date headers when present.
        /// </summary>
        private static string DescribeFailedResponse(string url, HttpResponseMessage? response, string content)
        {
            return $"Url: {NetUtil.GetSanitizedUrl(url)}, Response: {content}, "
                 + $"request-id: {GetHeaderValue(response, "request-id")}, "
                 + $"client-request-id: {GetHeaderValue(response, "client-request-id")}, "
                 + $"Date: {GetHeaderValue(response, "Date")}";
        }

        private static string GetHeaderValue(HttpResponseMessage? response, string headerName)
        {
            // The out variable is shared by both TryGetValues calls, so whichever succeeds fills
            // values before it is joined.
            if (response?.Headers != null && (response.Headers.TryGetValues(headerName, out var values) ||
                                              (response.Content?.Headers != null && response.Content.Headers.TryGetValues(headerName, out values))))
            {
                return string.Join(",", values);
            }

            return "<none>";
        }

        /// <summary>
        /// Called inside each send delegate, so every retry attempt checks expiry again and may
        /// renew in the middle of a sequence of retries.
        /// </summary>
        private async Task RenewAuthorizationHeaderAsync()
        {
            // Renews once now is 15 minutes or less before expiry: with an expiry of 10:00, any
            // call at 09:45 or later fetches a new token.
            if (DateTime.Compare(DateTime.UtcNow, AuthHeaderExpirationDate.AddMinutes(-15)) >= 0)
            {
                await GetAuthorizationHeaderAsync().ConfigureAwait(false);
            }
        }

        #region File Download
        /// <summary>
        /// Blocking download that streams the response into the target file. The request is
        /// bounded by the download timeout.
        /// </summary>
        public void DownloadFromAzure(string url, string path)
        {
            // The cancellation token is passed only to SendAsync, so the timeout bounds the wait
            // for the response headers; the read loop below takes no token.
            int count;
            // One 10 MB buffer per call; each Read may return fewer bytes than that, and only
            // count bytes are written.
            var data = new byte[TEN_MEGABYTES];
            // ResponseHeadersRead lets the body stream straight to disk instead of being buffered
            // in memory first.
            using (var timeoutCts = CreateTimeoutCts(DownloadTimeout))
            using (var request = new HttpRequestMessage(HttpMethod.Get, url))
            using (var response = _anonymousHttpClient
                .SendAsync(request, HttpCompletionOption.ResponseHeadersRead, timeoutCts.Token).GetAwaiter().GetResult())
            {
                response.EnsureSuccessStatusCode();
                using var stream = response.Content.ReadAsStreamAsync().GetAwaiter().GetResult();
                using (var writer = System.IO.File.Open(path, System.IO.FileMode.Create, System.IO.FileAccess.Write))
                {
                    // Read returns 0 only at the end of the stream, which ends the loop.
                    while ((count = stream.Read(data, 0, data.Length)) != 0)
                    {
                        writer.Write(data, 0, count);
                    }

                    writer.Flush();
                    writer.Close();                  
                }
            }
        }

        /// <summary>
        /// Unlike DownloadFromAzure, both the send and the copy honour the linked token, so either
        /// the caller's token or the download timeout cancels the whole transfer.
        /// </summary>
        public async Task DownloadFile(string url, string path, CancellationToken ct)
        {
            using var timeoutCts = CreateTimeoutCts(DownloadTimeout);
            // Cancels when either source cancels: the caller's ct or the timeout that starts
            // counting here.
            using var linkedCts = CancellationTokenSource.CreateLinkedTokenSource(ct, timeoutCts.Token);
            using var request = new HttpRequestMessage(HttpMethod.Get, url);
            using var response = await _anonymousHttpClient
                .SendAsync(request, HttpCompletionOption.ResponseHeadersRead, linkedCts.Token).ConfigureAwait(false);
            response.EnsureSuccessStatusCode();
            using var stream = await response.Content.ReadAsStreamAsync().ConfigureAwait(false);
            // File.Create truncates an existing file, so a cancelled copy can leave a partial file
            // at path.
            using var writer = System.IO.File.Create(path);
            // Copies in 4096-byte chunks, checking the linked token between chunks.
            await stream.CopyToAsync(writer, 4096, linkedCts.Token).ConfigureAwait(false);
        }
        #endregion

        #region Put
        /// <summary>
        /// Blocking wrapper over PutToAzureAsync.
        /// </summary>
        public HttpResponseMessage PutToAzure(string url, string body)
        {
            return PutToAzureAsync(url, body).GetAwaiter().GetResult();
        }

        /// <summary>
        /// Returns the final response without checking its status; a status that is still retryable
        /// after the last attempt comes back as is, so the caller must inspect it.
        /// </summary>
        public async Task<HttpResponseMessage> PutToAzureAsync(string url, string body)
        {
            var response = await SendWithRetryAsync(token =>
            {
                // Encoded as ISO-8859-1 with StringContent's default text/plain media type.
                var httpContent = new StringContent(body, Encoding.GetEncoding("iso-8859-1"));
                // Goes through the anonymous client, so no bearer token is sent; any access rights
                // must already be in the URL.
                return _anonymousHttpClient.PutAsync(url, httpContent, token);
            }, UploadTimeout, "Azure Put", GraphRetryPolicy.RetryProfile.Standard).ConfigureAwait(false);
            return response;
        }
        #endregion

        /// <summary>
        /// Sends an Intune/Azure call with a bounded per-request timeout and retries responses
        /// that <see cref="GraphRetryPolicy"/> treats as retryable. A fresh request (and
        /// cancellation token) is supplied by <paramref name="send"/> for every attempt since
        /// a request message cannot be re-sent.
        /// </summary>
        private async Task<HttpResponseMessage> SendWithRetryAsync(
            Func<CancellationToken, Task<HttpResponseMessage>> send,
            TimeSpan timeout,
            string operation,
            GraphRetryPolicy.RetryProfile profile = GraphRetryPolicy.RetryProfile.Standard)
        {
            // The policy is rebuilt per call so its log messages carry this operation's name and
            // profile.
            return await BuildGraphRetryPolicy(operation, profile).ExecuteAsync(async () =>
            {
                // Each attempt gets its own timeout, so the limit applies per try, not to the
                // whole sequence of retries and back-off delays.
                using var cts = CreateTimeoutCts(timeout);
                return await send(cts.Token).ConfigureAwait(false);
            }).ConfigureAwait(false);
        }

        /// <summary>
        /// Polly policy for Intune Graph HTTP operations: retries responses with a retryable
        /// status code, waiting for the Retry-After value when present and otherwise backing off
        /// according to the retry profile.
        /// </summary>
        private AsyncRetryPolicy<HttpResponseMessage> BuildGraphRetryPolicy(string operation, GraphRetryPolicy.RetryProfile profile = GraphRetryPolicy.RetryProfile.Standard)
        {
            // Only results are handled: an exception thrown by send, including a cancellation from
            // the timeout, bypasses the retries and propagates to the caller.
            return Policy
                .HandleResult<HttpResponseMessage>(r => GraphRetryPolicy.IsRetryableStatus((int)r.StatusCode))
                .WaitAndRetryAsync(
                    GraphRetryPolicy.GetMaxAttempts(profile),
                    (attempt, outcome, _) => GraphRetryPolicy.GetDelay(GraphRetryPolicy.GetRetryAfter(outcome.Result), attempt - 1, profile),
                    (outcome, delay, attempt, _) =>
                    {
                        // Polly passes the discarded result here just before waiting for the next
                        // attempt.
                        var response = outcome.Result;
                        if (response != null)
                        {
                            // Only chooses the wording of the log line; the delay itself was
                            // already computed by the sleep-duration function.
                            var viaRetryAfter = GraphRetryPolicy.GetRetryAfter(response).HasValue;
                            _logger?.LogWarning($"{operation} returned HTTP {(int)response.StatusCode} ({response.StatusCode}). "
                                               + $"Retry {attempt}/{GraphRetryPolicy.GetMaxAttempts(profile)} in {delay.TotalSeconds:F1}s "
                                               + (viaRetryAfter ? "(honoring Retry-After)." : "(exponential back-off)."));
                            // The superseded response is disposed because the caller only ever
                            // receives the last one.
                            response.Dispose();
                        }

                        return Task.CompletedTask;
                    });
        }
    }

    /// <summary>
    /// Gives MSAL the proxy-configured client rather than letting it create its own.
    /// </summary>
    internal class HttpClientFactory : IMsalHttpClientFactory
    {
        private readonly HttpClient _httpClient;

        internal HttpClientFactory(HttpClient httpClient)
        {
            _httpClient = httpClient;
        }

        /// <summary>
        /// Returns the same instance on every call, so MSAL's token requests share the handler and
        /// proxy of the Graph calls.
        /// </summary>
        public HttpClient GetHttpClient() => _httpClient;
    }
}
