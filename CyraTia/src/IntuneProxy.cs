/*
 * Wraps the HTTP calls the program makes to Microsoft Graph and to other URLs, using MSAL
 * client-credential tokens for the authenticated calls. The constructor builds two HttpClients
 * over one proxied handler. _httpClient carries the bearer token in its default headers and is
 * also handed to MSAL through HttpClientFactory. _anonymousHttpClient never gets an Authorization
 * header and serves the download and PUT methods. Callers set ApplicationId and either
 * ApplicationCertificate or ApplicationSecret, then call GetAuthorizationHeader or
 * RenewAuthorizationHeader to fill the header, JsonWebToken, IntuneTenantId and
 * AuthHeaderExpirationDate. Failure handling differs by method: some rethrow, some throw
 * AzureException, and some return the body regardless of status.
 */
using Microsoft.Identity.Client;
using Newtonsoft.Json;
using CyraTia.Properties;
using VellaRix;
using TordeNia.Intune;
using TorvaVel;
using System;
using System.Collections.Generic;
using System.IO;
using System.Net;
using System.Net.Http;
using System.Net.Http.Headers;
using System.Security.Claims;
using System.Security.Cryptography.X509Certificates;
using System.Text;
using System.Threading;
using System.Threading.Tasks;
using Logger = VellaRix.Logger;

namespace CyraTia
{
    public class IntuneProxy : IIntuneProxy
    {
        /// <summary>
        /// Chooses whether GetFromIntune adds a ConsistencyLevel header to its request.
        /// </summary>
        public enum ConsistencyLevel
        {
            Default,   //no ConsistencyLevel header
            Eventual   //ConsistencyLevel = eventual
        }


        /// <summary>
        /// 10 × 1,048,576 = 10,485,760 bytes, the size of the read buffer DownloadFromAzure
        /// allocates for each download.
        /// </summary>
        private const int TEN_MEGABYTES = 1048576 * 10;

        private readonly HttpClient _httpClient;
        private readonly HttpClient _anonymousHttpClient;
        private readonly HttpClientFactory _httpClientFactory;

        public string ApplicationId { get; set; } = string.Empty;
        /// <summary>
        /// Used only when ApplicationCertificate is null; see GetAuthenticationResultTaskAsync.
        /// </summary>
        public string ApplicationSecret { get; set; } = string.Empty;
        public string ApplicationCertificateThumbprint { get; set; } = string.Empty;
        public string ApplicationCertificateStoreName { get; set; } = string.Empty;
        public string AuthenticationUrl { get; } = string.Empty;
        /// <summary>
        /// Starts at construction time in UTC. The first RenewAuthorizationHeader call therefore
        /// always fetches a token, because the current time is never earlier than that value minus
        /// 15 minutes.
        /// </summary>
        public DateTime AuthHeaderExpirationDate { get; set; } = DateTime.UtcNow;
        public string Authority { get; } = string.Empty;
        public string BaseUrl { get; } = string.Empty;

        public IntuneProxy(TenantAuth authenticationSettings, IWebProxy webProxy)
        {
            Authority = authenticationSettings.Authority;
            AuthenticationUrl = authenticationSettings.AuthenticationUrl;
            BaseUrl = authenticationSettings.GraphBaseUrl;
            WebProxy = webProxy;
            var httpClientHandler = new HttpClientHandler
            {
                Proxy = webProxy
            };

            // Both clients share httpClientHandler and so use the same proxy; only _httpClient
            // later receives the Authorization default header.
            _httpClient = new HttpClient(httpClientHandler);
            _anonymousHttpClient = new HttpClient(httpClientHandler);
            // MSAL receives _httpClient through this factory, so token requests also go out
            // through the configured proxy.
            _httpClientFactory = new HttpClientFactory(_httpClient);
        }

        public X509Certificate2 ApplicationCertificate { get; set; }

        /// <summary>
        /// Set to the raw access token string each time a header is acquired; null until the first
        /// acquisition.
        /// </summary>
        public string JsonWebToken { get; private set; }

        /// <summary>
        /// Read from the token's "tid" claim on each acquisition.
        /// </summary>
        public string IntuneTenantId { get; private set; }

        public IWebProxy WebProxy { get; }

        public void DeleteFromIntune(string url)
        {
            var errorMsg = string.Empty;
            var response = _httpClient.DeleteAsync(url).GetAwaiter().GetResult();
            try
            {
                // The body is read before the status check so that a failing delete can log the
                // service's reply before the exception is rethrown.
                errorMsg = response.Content.ReadAsStringAsync().Result;
                response.EnsureSuccessStatusCode();
            }
            catch (Exception)
            {
                Logger.Write(errorMsg, Logger.Severity.Errors);
                throw;
            }
        }

        public IConfidentialClientApplication CreateApplication(string applicationSecret)
        {
            // The authority is validated, and a new application object is built on every call, so
            // each token request starts from a freshly built client application.
            return ConfidentialClientApplicationBuilder.Create(ApplicationId).WithClientSecret(applicationSecret)
                    .WithAuthority(Authority, true).WithLegacyCacheCompatibility(false)
                    .WithHttpClientFactory(_httpClientFactory).Build();
        }

        public IConfidentialClientApplication CreateApplication(X509Certificate2 applicationCertificate)
        {
            // Same builder chain as the secret overload, with the certificate as the client
            // credential.
            return ConfidentialClientApplicationBuilder.Create(ApplicationId).WithCertificate(applicationCertificate)
                .WithAuthority(Authority, true).WithLegacyCacheCompatibility(false)
                .WithHttpClientFactory(_httpClientFactory).Build();
        }

        public void GetAuthorizationHeader()
        {
            Logger.Write(Resources.Info_GettingAuthHeader + " " + Authority, Logger.Severity.Debug);

            // Blocks on the async token call. Unlike GetAuthorizationHeaderAsync, failures here
            // propagate without being logged.
            var authenticationResult = GetAuthenticationResultTask();
            // Setting DefaultRequestHeaders changes the token sent by every later request on
            // _httpClient.
            _httpClient.DefaultRequestHeaders.Authorization = new AuthenticationHeaderValue(
                authenticationResult.TokenType, authenticationResult.AccessToken);
            // ExpiresOn.DateTime drops the offset; RenewAuthorizationHeaderAsync compares the
            // value with DateTime.UtcNow, treating it as UTC.
            AuthHeaderExpirationDate = authenticationResult.ExpiresOn.DateTime;
            JsonWebToken = _httpClient.DefaultRequestHeaders.Authorization.Parameter;
            IntuneTenantId = JwtTokenHelper.GetClaimFromToken(authenticationResult.AccessToken, "tid");
            Logger.Write(
                $"Authentication header acquired. TenantId: {IntuneTenantId} Expiration date (local time): {AuthHeaderExpirationDate.ToLocalTime()}");
        }

        public async Task GetAuthorizationHeaderAsync()
        {
            Logger.Write(Resources.Info_GettingAuthHeader + " " + Authority, Logger.Severity.Debug);

            try
            {
                var authenticationResult =
                    await GetAuthenticationResultTaskAsync().ConfigureAwait(false);

                _httpClient.DefaultRequestHeaders.Authorization = new AuthenticationHeaderValue(
                    authenticationResult.TokenType, authenticationResult.AccessToken);
                AuthHeaderExpirationDate = authenticationResult.ExpiresOn.DateTime;
                JsonWebToken = _httpClient.DefaultRequestHeaders.Authorization.Parameter;
                IntuneTenantId = JwtTokenHelper.GetClaimFromToken(authenticationResult.AccessToken, "tid");
                Logger.Write(
                    $"Authentication header acquired. TenantId: {IntuneTenantId} Expiration date (local time): {AuthHeaderExpirationDate.ToLocalTime()}");
            }
            catch (MsalServiceException ex)
            {
                // Both catch blocks log the failure and rethrow it unchanged, so callers still see
                // the original MSAL or other exception type.
                Logger.WriteException("while attempting to get the authorization header: ", ex, Logger.Severity.Errors, "https://support.example/intune-authentication-using-azure-app-registration");
                throw;
            }
            catch (Exception ex)
            {
                Logger.WriteException("while attempting to get the authorization header: ", ex, Logger.Severity.Errors, "https://support.example/intune-authentication-using-azure-app-registration");
                throw;
            }
        }

        public AuthenticationResult GetAuthenticationResultTask()
        {
            return GetAuthenticationResultTaskAsync().GetAwaiter().GetResult();
        }

        public async Task<AuthenticationResult> GetAuthenticationResultTaskAsync()
        {
            IConfidentialClientApplication cca;
            // A certificate, when set, takes precedence. The secret is used only if
            // ApplicationCertificate is null, even when the secret is still its empty default.
            if (ApplicationCertificate != null)
            {
                cca = CreateApplication(ApplicationCertificate);
            }
            else
            {
                cca = CreateApplication(ApplicationSecret);
            }

            // Client credentials request the resource's static permissions via /.default, so an
            // AuthenticationUrl of R asks for scope R/.default.
            var authenticationResult = await cca
                .AcquireTokenForClient(new[] { AuthenticationUrl + "/.default" })
                .ExecuteAsync().ConfigureAwait(false);
            return authenticationResult;
        }

        public IEnumerable<Claim> GetGrantedPermissions(string jsonWebToken)
        {
            // Renews the shared header first if it is due, but the roles are parsed from the
            // jsonWebToken argument, not from the refreshed JsonWebToken property.
            RenewAuthorizationHeader();
            return JwtTokenHelper.GetRolesFromToken(jsonWebToken);
        }

        public string GetFromIntune(string url, ConsistencyLevel level)
        {
            // The header is set on this request only, since concurrent GETs share the client's
            // default headers.
            var request = new HttpRequestMessage(HttpMethod.Get, url);
            if (level == ConsistencyLevel.Eventual)
                request.Headers.Add("ConsistencyLevel", "eventual");

            // A non-success status throws without logging the response body.
            var response = _httpClient.SendAsync(request)
                .GetAwaiter().GetResult();
            response.EnsureSuccessStatusCode();

            return response.Content.ReadAsStringAsync().GetAwaiter().GetResult();
        }

        public async Task<string> GetFromIntuneAsync(string url)
        {
            // The body is read before the status check so the error log can include the service's
            // reply alongside the URL.
            var response = await _httpClient.GetAsync(url).ConfigureAwait(false);

            var httpContent = string.Empty;

            try
            {
                httpContent = await response.Content.ReadAsStringAsync().ConfigureAwait(false);
                response.EnsureSuccessStatusCode();
            }
            catch (Exception ex)
            {
                Logger.Write($"GetAsync failed for URI: {url} [{ex}]. {httpContent}", Logger.Severity.Errors);
                throw;
            }

            return httpContent;
        }

        public string PostBatchToAzure(string batch)
        {
            var json = new StringContent(batch, Encoding.UTF8, "application/json");
            // Posts to BaseUrl plus /$batch with no status check, so an error response's body
            // comes back the same way as a success.
            var response = _httpClient.PostAsync(BaseUrl + "/$batch", json)
                .GetAwaiter().GetResult();

            return response.Content.ReadAsStringAsync().Result;
        }

        /// <summary>
        /// The caller supplies the StringContent, so its encoding and media type are the caller's
        /// choice.
        /// </summary>
        public async Task<string> PostBatchToAzureAsync(StringContent batch)
        {
            var response = await _httpClient.PostAsync(BaseUrl + "/$batch", batch).ConfigureAwait(false);

            try
            {
                // A failed batch is logged but not thrown, and the body is still returned, so the
                // caller receives the service's error JSON as the result.
                response.EnsureSuccessStatusCode();
            }
            catch (Exception ex)
            {
                Logger.Write($"PostAsync failed for batch: {batch} [{ex}]", Logger.Severity.Errors);
            }

            return await response.Content.ReadAsStringAsync().ConfigureAwait(false);
        }

        public async Task<HttpResponseMessage> PatchToIntuneAsync(string url, string body)
        {
            var errorMsg = string.Empty;
            // The request method is built from the string PATCH, and the body is sent as UTF-8
            // JSON.
            var httpRequestMessage = new HttpRequestMessage(new HttpMethod("PATCH"), url)
            {
                Content = new StringContent(body, Encoding.UTF8, "application/json")
            };
            var response = await _httpClient.SendAsync(httpRequestMessage).ConfigureAwait(false);

            try
            {
                errorMsg = await response.Content.ReadAsStringAsync().ConfigureAwait(false);
                response.EnsureSuccessStatusCode();
            }
            catch (Exception)
            {
                Logger.Write(errorMsg, Logger.Severity.Errors);
                throw;
            }

            return response;
        }

        public HttpResponseMessage PatchToIntune(string url, string body)
        {
            // Blocks on PatchToIntuneAsync, so failures are logged and rethrown exactly as in the
            // async version.
            return PatchToIntuneAsync(url, body)
                .GetAwaiter().GetResult();
        }

        public string Post(string url, string body)
        {
            // Allows at most four attempts. A non-retryable status (GetWaitingDelay returns zero)
            // throws AzureException at once; otherwise the thread sleeps for the delay and the
            // loop retries. Example: four 503 replies without Retry-After cause four one-minute
            // sleeps, the last followed by the AzureException after the loop.
            var numberOfTries = 0;
            string httpContent;
            do
            {
                var content = new StringContent(body, Encoding.UTF8, "application/json");
                var response = _httpClient.PostAsync(url, content)
                    .GetAwaiter().GetResult();
                httpContent = response.Content.ReadAsStringAsync().GetAwaiter().GetResult();

                if (response.IsSuccessStatusCode)
                {
                    return httpContent;
                }

                Logger.Write($"Error during a Post: HttpStatus: {response.StatusCode}.{httpContent}", Logger.Severity.Errors);
                numberOfTries++;
                var delay = GetWaitingDelay(response);
                if (delay == TimeSpan.Zero)
                {
                    throw new AzureException(httpContent);
                }

                // The format prints a one-minute delay as 0d 0h 1m 0s.
                Logger.Write($@"Will retry in {delay:d\d\ h\h\ m\m\ s\s}…", Logger.Severity.Debug);
                // Thread.Sleep blocks the calling thread for the whole delay, which may be minutes
                // when Retry-After asks for it.
                System.Threading.Thread.Sleep(delay);
            }
            while (numberOfTries < 4);
            // Reached only after the fourth retryable failure; httpContent holds the last response
            // body.
            throw new AzureException(httpContent);
        }

        public async Task<HttpResponseMessage> PostToIntuneAsync(string url, string body)
        {
            var errorMsg = string.Empty;
            var content = new StringContent(body, Encoding.UTF8, "application/json");
            var response = await _httpClient.PostAsync(url, content);

            try
            {
                errorMsg = await response.Content.ReadAsStringAsync();
                response.EnsureSuccessStatusCode();
            }
            catch (Exception)
            {
                Logger.Write(errorMsg, Logger.Severity.Errors);
                try
                {
                    // Exactly one retry, after a fixed two-second Thread.Sleep that blocks the
                    // thread even though the method is async. A second failure is logged and
                    // turned into an AzureException carrying that reply's body.
                    Thread.Sleep(2000);
                    Logger.Write("Retrying…", Logger.Severity.Debug);
                    content = new StringContent(body, Encoding.UTF8, "application/json");
                    response = await _httpClient.PostAsync(url, content);
                    errorMsg = await response.Content.ReadAsStringAsync();
                    response.EnsureSuccessStatusCode();
                }
                catch (Exception)
                {
                    Logger.Write(errorMsg, Logger.Severity.Errors);
                    throw new AzureException(errorMsg);
                }
            }

            // Returns either the first successful response or the successful one from the retry.
            return response;
        }

        public void RenewAuthorizationHeader()
        {
            RenewAuthorizationHeaderAsync().GetAwaiter().GetResult();
        }

        public async Task RenewAuthorizationHeaderAsync()
        {
            // Renews once the current time reaches 15 minutes before expiry. Example: with a token
            // expiring at 10:00 UTC, calls before 09:45 do nothing, and any call from 09:45 on
            // fetches a new token.
            if (DateTime.Compare(DateTime.UtcNow, AuthHeaderExpirationDate.AddMinutes(-15)) >= 0)
            {
                Logger.Write(Resources.Info_RenewingAuthHeader, Logger.Severity.Debug);

                await GetAuthorizationHeaderAsync().ConfigureAwait(false);
            }
        }

        public void DownloadFromAzure(string url, string path)
        {
            var readSoFar = 0;
            var buffer = new byte[TEN_MEGABYTES];
            // Uses the client without an Authorization header, so the bearer token is not sent to
            // the download URL.
            using (var stream = _anonymousHttpClient.GetStreamAsync(url).Result)
            {
                // FileMode.Create overwrites any existing file at path.
                using (var fileStream = File.Open(path, FileMode.Create, FileAccess.Write))
                {
                    // Read may return fewer bytes than the buffer holds, so only readSoFar bytes
                    // are written on each pass; a return of 0 marks the end of the stream.
                    while ((readSoFar = stream.Read(buffer, 0, buffer.Length)) != 0)
                    {
                        fileStream.Write(buffer, 0, readSoFar);
                    }
                    fileStream.Flush();
                    fileStream.Close();
                }
            }
        }

        public async Task DownloadFile(string url, string path, CancellationToken ct)
        {
            // The token ct applies only to the copy, not to the initial GetStreamAsync call;
            // File.Create overwrites any existing file.
            using (var stream = await _anonymousHttpClient.GetStreamAsync(url))
            using (var writer = File.Create(path))
            {
                // Copies in 4096-byte chunks rather than through the 10 MB buffer used by
                // DownloadFromAzure.
                await stream.CopyToAsync(writer, 4096, ct);
            }
        }

        public HttpResponseMessage PutToAzure(string url, string headerKey, string headerValue, string body)
        {
            // The body is encoded as ISO-8859-1, and the caller's header goes onto the content
            // headers, so Add rejects a standard header name that belongs only on requests.
            var content = new StringContent(body, Encoding.GetEncoding("iso-8859-1"));
            content.Headers.Add(headerKey, headerValue);
            var response = _anonymousHttpClient.PutAsync(url, content)
                .GetAwaiter().GetResult();

            if (!response.IsSuccessStatusCode) response.Content.ReadAsStringAsync().GetAwaiter().GetResult();
            return response;
        }

        public HttpResponseMessage PutToAzure(string url, string body)
        {
            // StringContent without an encoding or media type sends UTF-8 text/plain, and the
            // response is returned without any status check.
            var content = new StringContent(body);
            var response = _anonymousHttpClient
                .PutAsync(url, content)
                .GetAwaiter().GetResult();
            return response;
        }

        private static TimeSpan GetWaitingDelay(HttpResponseMessage message)
        {
            // A Retry-After given as a delta is used as is. A missing header, or one given as a
            // date, leaves Delta null and falls back to one minute.
            var delay = message.Headers?.RetryAfter?.Delta ?? TimeSpan.FromMinutes(1);

            // Only 429 and the server or gateway errors 500, 502, 503 and 504 are retryable. For
            // example, a 503 with Retry-After: 30 yields 30 seconds, while a 400 yields zero and
            // makes Post throw immediately.
            switch (message.StatusCode)
            {
                case (HttpStatusCode)429:
                case HttpStatusCode.InternalServerError:
                case HttpStatusCode.BadGateway:
                case HttpStatusCode.ServiceUnavailable:
                case HttpStatusCode.GatewayTimeout:
                    return delay;

                default:
                    return TimeSpan.Zero;
            }
        }
    }
}
