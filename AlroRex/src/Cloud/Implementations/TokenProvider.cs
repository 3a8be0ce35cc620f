/*
 * Supplies bearer tokens for cloud calls in two stages: MSAL signs the user in to Azure AD,
 * silently from its cache or else interactively, and that AAD token is exchanged at the Users API
 * InternalToken endpoint for a user access token tied to CustomerId. Both tokens are cached in
 * fields and renewed only when forced, missing, or within one minute of expiry, and an access
 * token renewal asks for the AAD token first. Failures are logged rather than thrown to the header
 * methods, and a failed exchange leaves an empty access token.
 */
using AlroRex.Settings;
using Microsoft.Identity.Client;
using Newtonsoft.Json;
using AlroRex.Cloud.Api.Users;
using VellaRix;
using System;
using System.IdentityModel.Tokens.Jwt;
using System.Linq;
using System.Net.Http;
using System.Net.Http.Headers;
using System.Security.Claims;
using System.Threading;
using System.Threading.Tasks;
using AlroRex.Net;
using Logger = VellaRix.Logger;

namespace AlroRex.Cloud.Implementations
{
    public class TokenProvider : ITokenProvider
    {
        /// <summary>
        /// Registry value name; any non-empty value stored under it turns on MSAL's embedded web
        /// view.
        /// </summary>
        private const string MSAL_USE_EMBEDDED_REG_FLAG = "MsalUseEmbeddedWebView";

        /// <summary>
        /// Dedicated proxied client for the Users API; the exchange sets its default Authorization
        /// header, while MSAL uses ServiceLocator's anonymous client instead.
        /// </summary>
        private readonly HttpClient _userAccTokHttpClient = NetUtil.GetProxyfiedHttpClient(ServiceLocator.InternetProxy);
        private readonly string _apiVersion;
        private readonly IPublicClientApplication _publicClientApplication;
        private readonly string[] _scopes;
        private readonly UsersApiClient _userAccTokApiClient;

        private bool _useEmbeddedWebView;
        /// <summary>
        /// Cached tokens, reused until they come within a minute of their exp claim.
        /// </summary>
        private string _userAccessToken;
        private string _userAadToken;

        public string CustomerId { get; set; } = null;
        /// <summary>
        /// Forwards to the Users API client, so setting it changes where the token exchange is
        /// sent.
        /// </summary>
        public string BaseUrl { get => _userAccTokApiClient.BaseUrl;
                     set => _userAccTokApiClient.BaseUrl = value; }

        public TokenProvider(CoreSettings settings)
        {
            _useEmbeddedWebView = !string.IsNullOrEmpty(RegistryHelper.GetRegistryValue(MSAL_USE_EMBEDDED_REG_FLAG));

            CustomerId = settings.CustomerId;
            var clientId = settings.AadClientId;

            _apiVersion = "1.0";
            
            //
            // Define the scopes to request
            //

            _scopes = new string[] { settings.AadUserImpersonationScope,
                                     "openid",
                                     "profile",
                                     "offline_access" };

            //
            // Construct a public client application
            //
            
            var pcaBuilder = PublicClientApplicationBuilder.Create(clientId)
                .WithAuthority("https://login.microsoftonline.com/common", true)
                .WithExperimentalFeatures(true)
                .WithLogging(new MicrosoftIdentityLogger(), false)
                .WithHttpClientFactory(new MsalHttpClientFactory(ServiceLocator.AnonymousHttpClient));

            if (_useEmbeddedWebView)
            {
                pcaBuilder.WithDefaultRedirectUri();
            }
            else
            {
                var useNativeBrokerRedirect = settings.AadClientId.Equals("YOUR-NATIVE-BROKER-CLIENT-ID", StringComparison.InvariantCultureIgnoreCase);
                var redirectUri = useNativeBrokerRedirect ? "http://localhost" : "http://localhost:9876/publisher";
                pcaBuilder.WithRedirectUri(redirectUri);
            }

            _publicClientApplication = pcaBuilder.Build();
            
            // Added once as a default header, so the key goes out on every Users API call made
            // through this client.
            if (!string.IsNullOrWhiteSpace(settings.CloudApiKey))
            {
                _userAccTokHttpClient.DefaultRequestHeaders.Add("x-api-key", settings.CloudApiKey);
            }

            _userAccTokApiClient = new UsersApiClient(
                settings.UsersApiBaseUrl,
                _userAccTokHttpClient);
        }

        /// <summary>
        /// Reads the token without validating its signature; ReadJwtToken throws on a malformed
        /// token and First throws when the claim is absent, and both cases return an empty string.
        /// </summary>
        public static string GetClaimFromToken(string token, string claimType)
        {
            try
            {
                var jwtToken = new JwtSecurityTokenHandler().ReadJwtToken(token);
                return jwtToken.Claims.First(claim => claim.Type == claimType).Value;
            }
            catch (Exception ex)
            {
                Logger.WriteException($"while attempting to get claim {claimType} from token", ex);
                return string.Empty;
            }
        }

        /// <summary>
        /// Gets the expiration time of the provided token.
        /// </summary>
        /// <returns><c>DateTime?</c> - The expiration date time in local time.</returns>
        public static DateTime? GetExpirationTimeFromAccessToken(string accessToken)
        {
            // Null means only that there is no token; an unreadable exp returns DateTime.MinValue,
            // which always counts as expired in the refresh checks.
            if (string.IsNullOrWhiteSpace(accessToken))
            {
                Logger.Write($"A token has not been acquired yet");
                return null;
            }

            try
            {
                string expInClaim = GetClaimFromToken(accessToken, "exp");

                if (!string.IsNullOrWhiteSpace(expInClaim)
                    && long.TryParse(expInClaim, out long secondsSinceEpoch))
                {
                    // exp holds seconds since the Unix epoch in UTC, turned into local time here
                    // so it can be compared with DateTime.Now.
                    var tokenExpirationTime = DateTimeOffset.FromUnixTimeSeconds(secondsSinceEpoch);
                    return tokenExpirationTime.LocalDateTime;
                }

                Logger.Write($"The token does not contain a valid expiration claim", Logger.Severity.Errors);
                return DateTime.MinValue;
            }
            catch (Exception ex)
            {
                Logger.WriteException("while attempting to get 'exp' expiration claim from token", ex);
                return DateTime.MinValue;
            }
        }

        /// <summary>
        /// If acquisition fails the header is still returned, carrying an empty token.
        /// </summary>
        public async Task<AuthenticationHeaderValue> GetUserAccessTokenHeaderAsync()
        {
            var accessToken = await GetUserAccessTokenAsync().ConfigureAwait(false);
            return new AuthenticationHeaderValue("Bearer", accessToken);
        }

        private async Task<string> GetUserAadTokenAsync(bool forceRefresh = false)
        {
            Logger.Write($"Getting a User Aad Token - [ForceRefresh: {forceRefresh}]");

            try
            {
                // Returns whatever token is in the field; a failed refresh is logged inside
                // RefreshUserAadTokenAsync and leaves the previous value there.
                await RefreshUserAadTokenAsync(forceRefresh).ConfigureAwait(false);
                return _userAadToken;
            }
            catch (Exception ex)
            {
                Logger.WriteException($"while attempting to authenticate to Aad", ex);
                return string.Empty;
            }
        }

        public async Task<AuthenticationHeaderValue> GetUserAadTokenHeaderAsync()
        {
            var accessToken = await GetUserAadTokenAsync().ConfigureAwait(false);
            return new AuthenticationHeaderValue("Bearer", accessToken);
        }

        private async Task<string> GetUserAccessTokenAsync(bool forceRefresh = false)
        {
            Logger.Write($"Getting a UserAccess Token - [ForceRefresh: {forceRefresh}]");

            try
            {
                await RefreshUserAccessTokenAsync(forceRefresh).ConfigureAwait(false);
                return _userAccessToken;
            }
            catch (Exception ex)
            {
                Logger.WriteException($"while attempting to get a user access token", ex);
                return string.Empty;
            }
        }

        private async Task RefreshUserAccessTokenAsync(bool forceRefresh)
        {
            // Renews when forced, missing, or expiring within a minute: a token with 30 seconds
            // left expires before Now plus 60 seconds, so it is refreshed.
            if (forceRefresh || string.IsNullOrWhiteSpace(_userAccessToken)
                || GetExpirationTimeFromAccessToken(_userAccessToken) <= DateTime.Now.AddMinutes(1))
            {
                // forceRefresh is passed down, so a forced access token refresh also forces a new
                // AAD token.
                var userAadToken = await GetUserAadTokenAsync(forceRefresh).ConfigureAwait(false);

                // The AAD token reaches InternalTokenAsync as the shared client's default
                // Authorization header and stays set there afterwards.
                _userAccTokHttpClient.DefaultRequestHeaders.Authorization = new AuthenticationHeaderValue("Bearer", userAadToken);
                // Guid.Parse throws if CustomerId is null or not a GUID; GetUserAccessTokenAsync
                // catches that and returns an empty string.
                var token = await _userAccTokApiClient.InternalTokenAsync(Guid.Parse(CustomerId), _apiVersion, CancellationToken.None).ConfigureAwait(false);
                _userAccessToken = token;

                if (!string.IsNullOrWhiteSpace(_userAccessToken))
                {
                    Logger.Write($"User Access token acquired");
                }
                else
                {
                    Logger.Write($"Failed to acquire user access token", Logger.Severity.Errors);
                }
            }
        }

        private async Task RefreshUserAadTokenAsync(bool forceRefresh)
        {
            if (forceRefresh || string.IsNullOrWhiteSpace(_userAadToken)
                || GetExpirationTimeFromAccessToken(_userAadToken) <= DateTime.Now.AddMinutes(1))
            {
                AuthenticationResult result;

                try
                {
                    // Only the first cached account is tried; with none cached the account is
                    // null.
                    var accounts = await _publicClientApplication.GetAccountsAsync().ConfigureAwait(false);
                    var account = accounts.FirstOrDefault();

                    try
                    {
                        result = await _publicClientApplication.AcquireTokenSilent(_scopes, account)
                            .ExecuteAsync().ConfigureAwait(false);
                    }
                    catch (MsalUiRequiredException)
                    {
                        // Prompt.ForceLogin makes the user enter credentials even when a browser
                        // session exists, and the cached account, if any, is passed as the sign-in
                        // account.
                        result = await _publicClientApplication.AcquireTokenInteractive(_scopes)
                            .WithAccount(account)
                            .WithUseEmbeddedWebView(_useEmbeddedWebView)
                            .WithPrompt(Prompt.ForceLogin)
                            .ExecuteAsync().ConfigureAwait(false);
                    }

                    _userAadToken = result.AccessToken;

                    if (!string.IsNullOrWhiteSpace(result?.AccessToken))
                    {
                        Logger.Write($"Azure Aad token acquired");
                    }
                    else
                    {
                        Logger.Write($"Failed to acquire user Aad token", Logger.Severity.Errors);
                    }
                }
                catch (Exception ex)
                {
                    // Exceptions here are swallowed, so callers then read whatever token the field
                    // already held.
                    Logger.WriteException($"while checking the token cache for a Aad token.", ex);
                }
            }
        }
    }
}
