/*
 * Supplies access tokens for Microsoft Graph mail calls by building an MSAL confidential client
 * from the core settings and acquiring client-credentials tokens with it. Every GetTokenAsync call
 * first runs EnsureInitialized, which reduces the current settings to a signature string and
 * rebuilds the client only when that signature differs from the one last applied. A rebuild runs
 * under a lock and first resets the client, endpoints and cached token. It then picks one of three
 * initializers: global certificate, an Intune tenant's existing app registration, or global client
 * secret. Any configuration that is missing or fails leaves the client null, so GetTokenAsync
 * returns null.
 */
using System;
using System.Security.Cryptography;
using System.Text;
using System.Threading;
using Microsoft.Identity.Client;
using AlroRex.Certificate;
using AlroRex.Factories;
using AlroRex.Notifications;
using AlroRex.Net;
using AlroRex.Services.Interfaces;
using AlroRex.Settings;
using velveren.Logger.Extensions;
using static PelbeFen.Enums;
using TordeNia.Intune;
using System.Linq;

namespace AlroRex.Providers;

/// <summary>
/// Token provider for Microsoft Graph mail operations using OAuth authentication
/// </summary>
public class GraphMailTokenProvider : VelverenTokenProvider
{
    /// <summary>
    /// Version segment appended to the audience when no usable Graph base URL is configured.
    /// </summary>
    private const string DefaultGraphApiVersion = "v1.0";

    private static readonly string DefaultGraphEndpoint = "https://graph.microsoft.com";
    private static readonly string DefaultMailApiBaseUrl = $"{DefaultGraphEndpoint}/{DefaultGraphApiVersion}";

    private readonly ICoreSettingsService _coreSettingsService;
    private readonly IMsalHttpClientFactory _msalHttpClientFactory;
    /// <summary>
    /// Stays null when OAuth is off or initialization stopped early or threw; GetTokenAsync treats
    /// null as "not configured".
    /// </summary>
    private IConfidentialClientApplication? _confidentialApp;
    /// <summary>
    /// Set to true even after a failed or incomplete initialization, so a retry happens only when
    /// the settings signature changes.
    /// </summary>
    private bool _isInitialized;
    private string? _initializedWithApplicationId;
    /// <summary>
    /// Signature of the settings last applied; compared ordinally against a freshly built one on
    /// every token request.
    /// </summary>
    private string? _initializedSignature;
    private readonly velveren.Logger.VelverenLogger _logger;
    /// <summary>
    /// Serializes reinitialization so two threads never rebuild the client at the same time.
    /// </summary>
    private readonly object _lockObject = new();
    /// <summary>
    /// Token audience; reset to the default on each rebuild and overwritten by ApplyGraphEndpoints
    /// when an initializer succeeds.
    /// </summary>
    private string _graphEndpoint = DefaultGraphEndpoint;
    private string _mailApiBaseUrl = DefaultMailApiBaseUrl;

    public GraphMailTokenProvider(ICoreSettingsService coreSettingsService, IMsalHttpClientFactory msalHttpClientFactory, ILoggerFactory loggerFactory)
    {
        _coreSettingsService = coreSettingsService ?? throw new ArgumentNullException(nameof(coreSettingsService));
        _msalHttpClientFactory = msalHttpClientFactory ?? throw new ArgumentNullException(nameof(msalHttpClientFactory));
        _logger = loggerFactory.CreateInstance("GraphMailTokenProvider");
    }

    /// <summary>
    /// Reflects the last initialization only and does not re-read settings, so it can lag until the
    /// next GetTokenAsync call.
    /// </summary>
    public bool IsConfigured => _isInitialized && _confidentialApp != null;

    /// <summary>
    /// Resource URL (audience) used when acquiring client-credentials tokens.
    /// Intune tenants can expose a custom non-Graph audience here.
    /// </summary>
    public string GraphEndpoint => _graphEndpoint;

    /// <summary>
    /// API path clients should call, e.g. https://graph.microsoft.com/v1.0.
    /// </summary>
    public string MailApiBaseUrl => _mailApiBaseUrl;

    /// <summary>
    /// Gets OAuth authentication token for Microsoft Graph
    /// </summary>
    /// <param name="cancellationToken">Cancellation token</param>
    /// <returns>OAuth token or null if OAuth is not configured</returns>
    public override async System.Threading.Tasks.Task<string?> GetTokenAsync(CancellationToken cancellationToken)
    {
        // Runs on every call so that edited settings take effect on the next token request.
        EnsureInitialized();

        if (_confidentialApp == null)
        {
            _logger?.LogWarning("GraphMailTokenProvider is not configured. OAuth settings may be missing.");
            return null;
        }

        // A new token is requested only when ExpiresSoon reports the cached one within five
        // minutes of expiry; otherwise the cached value is returned without a network call.
        if (JwtTokenHelper.ExpiresSoon(_token, minutes: 5, _logger))
        {
            try
            {
                var scopes = new[] { $"{_graphEndpoint}/.default" };
                var result = await _confidentialApp
                    .AcquireTokenForClient(scopes)
                    .ExecuteAsync(cancellationToken)
                    .ConfigureAwait(false);

                _token = result.AccessToken;

                _logger?.LogDebug("Successfully acquired Graph Mail OAuth token using client credentials");
            }
            catch (MsalException ex)
            {
                _logger?.LogException("Failed to acquire Graph Mail OAuth token", ex);
                // Clearing the cache makes the next call attempt acquisition again instead of
                // returning a stale token.
                _token = null;
                // MSAL failures surface as InvalidOperationException with the original exception
                // kept as the inner exception.
                throw new InvalidOperationException($"Graph Mail OAuth authentication failed: {ex.Message}", ex);
            }
            catch (Exception ex)
            {
                _logger?.LogException("Unexpected error acquiring Graph Mail OAuth token", ex);
                _token = null;
                // Other exceptions, such as a cancellation, are rethrown unchanged with their
                // stack trace.
                throw;
            }
        }

        return _token;
    }

    /// <summary>
    /// Ensures OAuth application is initialized
    /// </summary>
    private void EnsureInitialized()
    {
        // Fast path without the lock: when the signature matches, the existing client is reused.
        var settings = _coreSettingsService.GetCoreSettings();
        var configurationSignature = BuildConfigurationSignature(settings);
        if (_isInitialized && string.Equals(_initializedSignature, configurationSignature, StringComparison.Ordinal))
        {
            return;
        }

        lock (_lockObject)
        {
            // Settings are re-read and re-checked inside the lock because another thread may have
            // reinitialized while this one waited.
            settings = _coreSettingsService.GetCoreSettings();
            configurationSignature = BuildConfigurationSignature(settings);
            if (_isInitialized && string.Equals(_initializedSignature, configurationSignature, StringComparison.Ordinal))
            {
                return;
            }

            // Logged only when an existing client is being replaced, not on first start-up.
            if (_confidentialApp != null)
            {
                _logger?.LogInformation("Graph Mail OAuth configuration changed. Re-initializing...");
            }

            // Everything is reset before an initializer runs, so an early return or exception
            // keeps no client, endpoint or token that belongs to the previous configuration.
            _confidentialApp = null;
            _initializedWithApplicationId = null;
            _graphEndpoint = DefaultGraphEndpoint;
            _mailApiBaseUrl = DefaultMailApiBaseUrl;
            _token = null;

            try
            {
                // Only initialize OAuth if it's explicitly enabled
                if (settings.SmtpAuthMethod != SmtpAuthenticationMethod.OAuth2)
                {
                    // With OAuth disabled the client stays null but the signature is still
                    // recorded, so later calls take the fast path.
                    _logger?.LogDebug("Graph Mail OAuth is not enabled");
                }
                else if (settings.UseOAuthCertificateAuth)
                {
                    // The certificate flag is checked before the existing-app flag, so it wins
                    // when both are set.
                    InitializeWithCertificate(settings);
                }
                // Check if using existing app registration
                else if (settings.UseExistingAppRegistration)
                {
                    InitializeWithExistingAppRegistration(settings);
                }
                else
                {
                    InitializeWithClientSecret(settings);
                }

                // Initializers that return early after logging a warning also reach this point,
                // which records the signature with a null client.
                _isInitialized = true;
                _initializedSignature = configurationSignature;
            }
            catch (Exception ex)
            {
                _logger?.LogException("Failed to initialize Graph Mail OAuth authentication", ex);
                _confidentialApp = null;
                _initializedWithApplicationId = null;
                _graphEndpoint = DefaultGraphEndpoint;
                _mailApiBaseUrl = DefaultMailApiBaseUrl;
                // Marked initialized on failure too, so the same broken settings are not retried
                // on every token request.
                _isInitialized = true;
                _initializedSignature = configurationSignature;
            }
        }
    }

    /// <summary>
    /// Joins the fields relevant to the active mode with "|". Example, client-secret mode:
    /// "client-secret|&lt;id&gt;|&lt;authority&gt;|nocert|||||&lt;hash&gt;", where the four empty
    /// fields are the thumbprint, store, authentication URL and Graph base URL.
    /// </summary>
    private string BuildConfigurationSignature(CoreSettings settings)
    {
        if (settings.SmtpAuthMethod != SmtpAuthenticationMethod.OAuth2)
        {
            // When OAuth is off, every other OAuth setting is ignored, so editing them does not
            // trigger a rebuild.
            return "oauth-disabled";
        }

        string mode;
        string? clientId;
        string? tenantId;
        string? clientSecret;
        bool certificateConfigured;
        string? certificateThumbprint;
        string? certificateStoreName;
        string? authenticationUrl;
        string? graphBaseUrl;

        if (settings.UseOAuthCertificateAuth)
        {
            mode = "certificate";
            clientId = settings.OAuthClientId;
            // Uses the same normalization as the initializer, so the signature compares the
            // authority the client would actually be built with.
            tenantId = OAuthAuthorityHelper.NormalizeAuthority(settings.OAuthTenantId);
            clientSecret = null;
            certificateConfigured = true;
            certificateThumbprint = settings.OAuthCertificateThumbprint;
            certificateStoreName = settings.OAuthCertificateStoreName;
            authenticationUrl = null;
            graphBaseUrl = null;
        }
        else if (settings.UseExistingAppRegistration)
        {
            mode = "existing-app";
            // Uses the same tenant choice as InitializeWithExistingAppRegistration. With no usable
            // tenant, every field becomes empty.
            var tenant = ResolveExistingTenant(settings);
            clientId = tenant?.AuthenticationSettings?.ApplicationId;
            tenantId = OAuthAuthorityHelper.NormalizeAuthority(tenant?.AuthenticationSettings?.Authority);
            // The secret counts only when no certificate is configured, matching the branch the
            // initializer takes.
            clientSecret = tenant?.AuthenticationSettings?.CertificateConfigured == true ? null : tenant?.AuthenticationSettings?.ApplicationSecret;
            certificateConfigured = tenant?.AuthenticationSettings?.CertificateConfigured == true;
            certificateThumbprint = tenant?.AuthenticationSettings?.ApplicationCertificateThumbprint;
            certificateStoreName = tenant?.AuthenticationSettings?.ApplicationCertificateStoreName;
            authenticationUrl = tenant?.AuthenticationSettings?.AuthenticationUrl;
            graphBaseUrl = tenant?.AuthenticationSettings?.GraphBaseUrl;
        }
        else
        {
            mode = "client-secret";
            clientId = settings.OAuthClientId;
            tenantId = OAuthAuthorityHelper.NormalizeAuthority(settings.OAuthTenantId);
            clientSecret = settings.OAuthClientSecret;
            certificateConfigured = false;
            certificateThumbprint = null;
            certificateStoreName = null;
            authenticationUrl = null;
            graphBaseUrl = null;
        }

        // Hashing lets a changed secret change the signature without keeping the secret text in
        // the signature field; a null or empty secret contributes an empty string.
        var sourceSecret = string.IsNullOrEmpty(clientSecret) ? string.Empty : ComputeHash(clientSecret);

        return string.Join(
            "|",
            mode,
            clientId ?? string.Empty,
            tenantId ?? string.Empty,
            certificateConfigured ? "cert" : "nocert",
            certificateThumbprint ?? string.Empty,
            certificateStoreName ?? string.Empty,
            authenticationUrl ?? string.Empty,
            graphBaseUrl ?? string.Empty,
            sourceSecret);
    }

    /// <summary>
    /// Order matters: the mail API base URL falls back to a path built from the resource resolved
    /// first.
    /// </summary>
    private void ApplyGraphEndpoints(string? authority, string? configuredResource, string? configuredGraphBaseUrl)
    {
        _graphEndpoint = ResolveGraphResource(authority, configuredResource);
        _mailApiBaseUrl = ResolveMailApiBaseUrl(_graphEndpoint, configuredGraphBaseUrl);
    }

    internal static string ResolveGraphResource(string? authority, string? configuredResource)
    {
        if (!IsUsableHttpUrl(configuredResource))
        {
            return OAuthAuthorityHelper.GetGraphEndpoint(authority);
        }

        return configuredResource!.Trim().TrimEnd('/');
    }

    internal static string ResolveMailApiBaseUrl(string graphResource, string? configuredGraphBaseUrl)
    {
        if (!IsUsableHttpUrl(configuredGraphBaseUrl))
        {
            return $"{graphResource.TrimEnd('/')}/{DefaultGraphApiVersion}";
        }

        return configuredGraphBaseUrl!.Trim().TrimEnd('/');
    }

    /// <summary>
    /// Accepts only absolute http or https URLs; blank values, relative paths and other schemes
    /// such as ftp are rejected.
    /// </summary>
    private static bool IsUsableHttpUrl(string? value)
    {
        if (string.IsNullOrWhiteSpace(value))
        {
            return false;
        }

        if (!Uri.TryCreate(value.Trim(), UriKind.Absolute, out var uri))
        {
            return false;
        }

        return uri.Scheme == Uri.UriSchemeHttp || uri.Scheme == Uri.UriSchemeHttps;
    }

    /// <summary>
    /// Prefers the properly configured tenant whose ApplicationId equals the selected registration.
    /// If the selection is blank or matches none, it takes the first properly configured tenant. It
    /// returns null when there is none.
    /// </summary>
    private static Tenant? ResolveExistingTenant(CoreSettings settings)
    {
        if (settings.IntuneTenants == null || settings.IntuneTenants.Count == 0)
        {
            return null;
        }

        Tenant? selectedTenant = null;
        if (!string.IsNullOrWhiteSpace(settings.SelectedExistingAppRegistration))
        {
            selectedTenant = settings.IntuneTenants.FirstOrDefault(t =>
                t.AuthenticationSettings.IsProperlyConfigured() &&
                t.AuthenticationSettings.ApplicationId == settings.SelectedExistingAppRegistration);
        }

        selectedTenant ??= settings.IntuneTenants.FirstOrDefault(t => t.AuthenticationSettings.IsProperlyConfigured());
        return selectedTenant;
    }

    /// <summary>
    /// SHA-256 over the UTF-8 bytes, Base64-encoded, so every input yields a 44-character string.
    /// </summary>
    private static string ComputeHash(string value)
    {
        using var sha256 = SHA256.Create();
        var hash = sha256.ComputeHash(Encoding.UTF8.GetBytes(value));
        return Convert.ToBase64String(hash);
    }

    /// <summary>
    /// Initializes using certificate from global OAuth settings
    /// </summary>
    private void InitializeWithCertificate(CoreSettings settings)
    {
        var clientId = settings.OAuthClientId;
        var tenantId = OAuthAuthorityHelper.NormalizeAuthority(settings.OAuthTenantId);
        var certificateThumbprint = settings.OAuthCertificateThumbprint;
        // An empty store name defaults to "My".
        var certificateStoreName = string.IsNullOrEmpty(settings.OAuthCertificateStoreName) ? "My" : settings.OAuthCertificateStoreName;

        // Each early return below leaves the client null; EnsureInitialized still records the
        // signature.
        if (string.IsNullOrEmpty(clientId) || string.IsNullOrEmpty(tenantId))
        {
            _logger?.LogWarning("Graph Mail OAuth certificate auth missing ClientId or TenantId");
            return;
        }

        if (string.IsNullOrEmpty(certificateThumbprint))
        {
            _logger?.LogWarning("Graph Mail OAuth certificate auth missing certificate thumbprint");
            return;
        }

        // Looks the certificate up by thumbprint in the named store; null means it was not found.
        var certificate = CertManager.GetCertificate(certificateThumbprint, certificateStoreName);
        if (certificate == null)
        {
            _logger?.LogError($"Graph Mail OAuth certificate with thumbprint '{certificateThumbprint}' not found in '{certificateStoreName}' store");
            return;
        }

        // The normalized tenant value is passed as the MSAL authority, and the injected factory
        // supplies MSAL's HTTP clients.
        _confidentialApp = ConfidentialClientApplicationBuilder.Create(clientId)
                                                               .WithCertificate(certificate)
                                                               .WithAuthority(tenantId)
                                                               .WithHttpClientFactory(_msalHttpClientFactory)
                                                               .Build();

        _initializedWithApplicationId = clientId;
        // Global settings carry no custom resource or base URL, so both endpoints are derived from
        // the authority.
        ApplyGraphEndpoints(tenantId, configuredResource: null, configuredGraphBaseUrl: null);

        _logger?.LogInformation($"Graph Mail OAuth initialized with certificate authentication (Thumbprint: {certificateThumbprint}, GraphEndpoint: {_graphEndpoint}, MailApiBaseUrl: {_mailApiBaseUrl})");
    }

    /// <summary>
    /// Initializes using existing app registration
    /// </summary>
    private void InitializeWithExistingAppRegistration(CoreSettings settings)
    {
        // ResolveExistingTenant would also return null here; this check only gives the empty-list
        // case its own warning.
        if (settings.IntuneTenants == null || settings.IntuneTenants.Count == 0)
        {
            _logger?.LogWarning("Graph Mail OAuth using existing app registration but no Intune tenants configured");
            return;
        }

        var selectedTenant = ResolveExistingTenant(settings);

        if (selectedTenant == null)
        {
            _logger?.LogWarning("Graph Mail OAuth using existing app registration but no properly configured Intune tenants found");
            return;
        }

        var applicationId = selectedTenant.AuthenticationSettings?.ApplicationId;
        var authority = OAuthAuthorityHelper.NormalizeAuthority(selectedTenant.AuthenticationSettings?.Authority);

        if (string.IsNullOrEmpty(applicationId) || string.IsNullOrEmpty(authority))
        {
            _logger?.LogWarning("Graph Mail OAuth using existing app registration missing ApplicationId or Authority");
            return;
        }

        // Check for certificate auth first
        if (selectedTenant.AuthenticationSettings.CertificateConfigured)
        {
            var certificateThumbprint = selectedTenant.AuthenticationSettings.ApplicationCertificateThumbprint;
            // As in the global certificate path, an empty store name defaults to "My".
            var certificateStoreName = string.IsNullOrEmpty(selectedTenant.AuthenticationSettings.ApplicationCertificateStoreName)
                ? "My"
                : selectedTenant.AuthenticationSettings.ApplicationCertificateStoreName;
            var certificate = CertManager.GetCertificate(certificateThumbprint, certificateStoreName);
            if (certificate == null)
            {
                _logger?.LogError($"Graph Mail OAuth certificate with thumbprint '{certificateThumbprint}' not found in '{certificateStoreName}' store");
                return;
            }

            _confidentialApp = ConfidentialClientApplicationBuilder.Create(applicationId)
                                                                   .WithCertificate(certificate)
                                                                   .WithAuthority(authority)
                                                                   .WithHttpClientFactory(_msalHttpClientFactory)
                                                                   .Build();

            _initializedWithApplicationId = applicationId;
            // A tenant may override the token audience with AuthenticationUrl and the API path
            // with GraphBaseUrl; unusable values fall back to derived defaults.
            ApplyGraphEndpoints(
                authority,
                selectedTenant.AuthenticationSettings?.AuthenticationUrl,
                selectedTenant.AuthenticationSettings?.GraphBaseUrl);

            _logger?.LogInformation($"Graph Mail OAuth initialized with existing app registration using certificate authentication (Thumbprint: {certificateThumbprint}, Tenant: {selectedTenant.Id}, GraphEndpoint: {_graphEndpoint}, MailApiBaseUrl: {_mailApiBaseUrl})");
        }
        else
        {
            // Fall back to client secret
            var clientSecret = selectedTenant.AuthenticationSettings?.ApplicationSecret;
            // Without a certificate, a secret is required; a missing one leaves the client null.
            if (string.IsNullOrEmpty(clientSecret))
            {
                _logger?.LogWarning("Graph Mail OAuth using existing app registration missing ApplicationSecret");
                return;
            }

            _confidentialApp = ConfidentialClientApplicationBuilder.Create(applicationId)
                                                                   .WithClientSecret(clientSecret)
                                                                   .WithAuthority(authority)
                                                                   .WithHttpClientFactory(_msalHttpClientFactory)
                                                                   .Build();

            _initializedWithApplicationId = applicationId;
            ApplyGraphEndpoints(
                authority,
                selectedTenant.AuthenticationSettings?.AuthenticationUrl,
                selectedTenant.AuthenticationSettings?.GraphBaseUrl);

            _logger?.LogInformation($"Graph Mail OAuth initialized with existing app registration (Intune tenant: {selectedTenant.Id}, GraphEndpoint: {_graphEndpoint}, MailApiBaseUrl: {_mailApiBaseUrl})");
        }
    }

    /// <summary>
    /// Initializes using client secret from global OAuth settings
    /// </summary>
    private void InitializeWithClientSecret(CoreSettings settings)
    {
        var clientId = settings.OAuthClientId;
        var tenantId = OAuthAuthorityHelper.NormalizeAuthority(settings.OAuthTenantId);
        var clientSecret = settings.OAuthClientSecret;

        // Client id and authority are both required before the secret is checked.
        if (string.IsNullOrEmpty(clientId) || string.IsNullOrEmpty(tenantId))
        {
            _logger?.LogWarning("Graph Mail OAuth client secret auth missing ClientId or TenantId");
            return;
        }

        if (string.IsNullOrEmpty(clientSecret))
        {
            _logger?.LogWarning("Graph Mail OAuth client secret auth missing client secret");
            return;
        }

        // Same builder chain as the certificate path, with the secret as the credential.
        _confidentialApp = ConfidentialClientApplicationBuilder.Create(clientId)
                                                               .WithClientSecret(clientSecret)
                                                               .WithAuthority(tenantId)
                                                               .WithHttpClientFactory(_msalHttpClientFactory)
                                                               .Build();

        _initializedWithApplicationId = clientId;
        ApplyGraphEndpoints(tenantId, configuredResource: null, configuredGraphBaseUrl: null);

        _logger?.LogInformation($"Graph Mail OAuth initialized with client secret authentication (GraphEndpoint: {_graphEndpoint}, MailApiBaseUrl: {_mailApiBaseUrl})");
    }
}
