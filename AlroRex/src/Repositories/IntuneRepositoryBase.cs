/*
 * Connects a derived Intune repository to one tenant from the core settings and holds the
 * connection state that subclasses use. Connect and ConnectWithoutUpload look up the tenant by ID
 * and build a new proxy and a URL factory for the tenant's Graph base URL. Connect also builds an
 * Azure storage uploader. Both then give the proxy either a certificate or a client secret, ask it
 * for the granted roles and store them in CurrentRoles. GetRolesAsync builds a separate proxy, so
 * it can query roles for any TenantAuth without changing the current connection. Each connect
 * replaces the connection fields, and members that use _intuneProxy, _urlFactory or AzureUploader
 * need a connect to have run first.
 */
using Newtonsoft.Json;
using velveren.Logger;
using velveren.Logger.Extensions;
using AlroRex.Certificate;
using AlroRex.Factories;
using AlroRex.Factories.Interfaces;
using AlroRex.Intune;
using AlroRex.Intune.Interfaces;
using AlroRex.Services.Interfaces;
using TordeNia.Intune;
using TordeNia.Licensing;
using System;
using System.Collections.Generic;
using System.Linq;
using System.Net;
using System.Threading.Tasks;
using UrlFactory = AlroRex.Intune.UrlFactory;

namespace AlroRex.Repositories
{
    /// <summary>
    /// Represents a repository for performing rich operations against Intune.
    /// </summary>
    public abstract class IntuneRepositoryBase
    {
        /// <summary>
        /// Supplies the tenant list, which is read again on every connect call.
        /// </summary>
        protected readonly ICoreSettingsService _coreSettingsService;

        /// <summary>
        /// Gets the logger for internal logging purposes.
        /// </summary>
        protected readonly VelverenLogger _intuneRepositoryLogger;
        /// <summary>
        /// Called each time a proxy or uploader is built, so each of them is given the instance
        /// returned by its own call.
        /// </summary>
        protected readonly IFactory<IWebProxy> _proxyFactory;
        /// <summary>
        /// Null until the first connect, and replaced with a new proxy on every connect; the
        /// Configure overloads write credentials into it.
        /// </summary>
        protected IIntuneProxy _intuneProxy;
        protected ILicenseService _licenseService;
        protected readonly ILoggerFactory _loggerFactory;
        /// <summary>
        /// Null until a connect call sets it from the tenant's Graph base URL.
        /// </summary>
        protected UrlFactory _urlFactory;
        /// <summary>
        /// Assigned only by Connect; ConnectWithoutUpload does not assign it.
        /// </summary>
        protected AzureStorageUploader AzureUploader;

        /// <summary>
        /// Read once when an uploader is created, so changing it after a connect does not change
        /// that connection's uploader.
        /// </summary>
        protected int AzureUploaderMaxThreadCount { get; set; } = 10;

        /// <summary>
        /// Use a chunk size of 12 MB by default.
        /// </summary>
        /// <inheritdoc cref="AzureStorageUploader.ChunkSize"/>
        protected long ChunkSize { get; set; } = 12582912L;

        /// <summary>
        /// Contains the ID of the current tenant. This is the one which is used to perform operations against Intune.
        /// </summary>
        protected Guid _currentTenantId;

        /// <summary>
        /// Contains the Azure roles which the configured Intune Server Proxy have.
        /// </summary>
        protected IEnumerable<string> CurrentRoles { get; private set; } = Enumerable.Empty<string>();

        /// <summary>
        /// Use these settings when generating JSON.
        /// </summary>
        protected readonly JsonSerializerSettings _jsonSettings = new JsonSerializerSettings
        {
            DefaultValueHandling = DefaultValueHandling.Ignore,
            NullValueHandling = NullValueHandling.Ignore,
            Formatting = Formatting.Indented,
            DateFormatHandling = DateFormatHandling.IsoDateFormat,
        };

        /// <summary>
        /// Only the logger factory is checked here; the other dependencies are stored as given and
        /// are first used on connect.
        /// </summary>
        protected IntuneRepositoryBase(
            ICoreSettingsService coreSettingsService,
            IFactory<IWebProxy> webProxyFactory,
            ILoggerFactory loggerFactory,
            ILicenseService licenseService)
        {
            _coreSettingsService = coreSettingsService;
            _proxyFactory = webProxyFactory;
            _loggerFactory = loggerFactory;
            // The null-conditional call plus the throw turns a null logger factory into an
            // ArgumentNullException before any field that depends on it is used.
            _intuneRepositoryLogger = loggerFactory?.CreateInstance("IntuneRepository") ?? throw new ArgumentNullException(nameof(loggerFactory));
            
            _licenseService = licenseService;
        }

        /// <summary>
        /// Configures this <see cref="IntuneRepository"/> to handle connections with the provided <see cref="Tenant"/>.
        /// </summary>
        /// <param name="tenantId">The tenant to connect to.</param>
        /// <exception cref="InvalidOperationException"></exception>
        public async Task<IEnumerable<string>> Connect(Guid tenantId)
        {
            // NOTE - Throwing exceptions is required by GUI clients to handle connection fails. This is used in UI connect dialog.
            var settings = _coreSettingsService.GetCoreSettings().IntuneTenants.FirstOrDefault(t => t.Id == tenantId);
            // Thrown straight to the caller, and no connection field has changed yet at this
            // point.
            if (settings is null) throw new InvalidOperationException($"No tenant found with settings tenant ID: {tenantId}");

            var tenantAuthSettings = settings.AuthenticationSettings;
            // Equals tenantId, because the lookup above matched on it.
            _currentTenantId = settings.Id;

            // Must run before the uploader is created and before ConnectAndGetRoles, since both
            // use _intuneProxy.
            InitializeIntuneProxy(tenantAuthSettings);
            _urlFactory = new UrlFactory(tenantAuthSettings.GraphBaseUrl);

            // The uploader is built while the proxy has no credentials; ConnectAndGetRoles sets
            // them on _intuneProxy afterwards.
            AzureUploader = CreateAzureUploader(tenantAuthSettings);
            
            // A failure here comes out of the await before any roles are requested, but the
            // tenant, proxy, URL factory and uploader have already been replaced.
            License currentLicense            = await _licenseService.GetLicense().ConfigureAwait(false);
            var     requiredPermissions = IntunePermissionFactory.GetRequiredPermissions(currentLicense.SubscriptionLevel);

            try
            {
                // Chooses certificate or secret authentication from the tenant settings and
                // returns the roles reported by the proxy.
                var result = await ConnectAndGetRoles(tenantAuthSettings)
                    .ConfigureAwait(false);

                // Set only on success, so a failed connect leaves the previous roles in place even
                // though the proxy now points at the new tenant.
                CurrentRoles = result;
                return result;
            }
            catch (Microsoft.Identity.Client.MsalServiceException e)
            {
                // Only MSAL service exceptions are logged here; other exceptions reach the caller
                // without logging, and the bare throw keeps the original stack trace.
                _intuneRepositoryLogger.LogException(
                    "while connecting to Intune with your Azure App Resigration: ", e,
                    "https://docs.example/ui-doc-azure-app-registration-win32");
                throw;
            }
        }
        
        /// <summary>
        /// Connecting to Intune without creating azure uploader, used to create/association device apps without file uploads.
        /// </summary>
        /// <param name="tenantId">The tenant to connect to.</param>
        /// <exception cref="InvalidOperationException"></exception>
        public async Task<IEnumerable<string>> ConnectWithoutUpload(Guid tenantId)
        {
            // Throwing exceptions is required by GUI clients to handle connection fails. This is used in UI connect dialog.
            var settings = _coreSettingsService.GetCoreSettings().IntuneTenants.FirstOrDefault(t => t.Id == tenantId);
            // Same steps as Connect up to this point, except that no uploader is created below.
            if (settings is null) throw new InvalidOperationException($"No tenant found with settings tenant ID: {tenantId}");

            var tenantAuthSettings = settings.AuthenticationSettings;
            _currentTenantId = settings.Id;

            InitializeIntuneProxy(tenantAuthSettings);
            _urlFactory = new UrlFactory(tenantAuthSettings.GraphBaseUrl);

            License currentLicense = await _licenseService.GetLicense().ConfigureAwait(false);
            var requiredPermissions =
                IntunePermissionFactory.GetRequiredPermissions(currentLicense.SubscriptionLevel);

            try
            {
                var result = await ConnectAndGetRoles(tenantAuthSettings)
                    .ConfigureAwait(false);

                CurrentRoles = result;
                return result;
            }
            catch (Microsoft.Identity.Client.MsalServiceException e)
            {
                _intuneRepositoryLogger.LogException(
                    "while connecting to Intune with your Azure App Resigration: ", e,
                    "https://docs.example/ui-doc-azure-app-registration-win32");
                throw;
            }
        }
        
        /// <summary>
        /// Public entry point that works on _intuneProxy, so a connect call must have created it
        /// first.
        /// </summary>
        public Task<IEnumerable<string>> ConnectAndGetRoles(TenantAuth tenantAuthSettings)
        {
            // When true, the certificate is loaded by thumbprint from the named store; otherwise
            // the application secret is used.
            if (tenantAuthSettings.UseCertificateAuth)
                return ConnectAndGetRolesAsync(tenantAuthSettings.ApplicationId,
                    tenantAuthSettings.ApplicationCertificateThumbprint, tenantAuthSettings.ApplicationCertificateStoreName);
            else
                return ConnectAndGetRoles(tenantAuthSettings.ApplicationId, tenantAuthSettings.ApplicationSecret);
        }


        /// <summary>
        /// Gets the granted roles for the specified Azure application.
        /// </summary>
        /// <param name="tenantAuth"></param>
        /// <returns></returns>
        public async Task<IEnumerable<string>> GetRolesAsync(TenantAuth tenantAuth)
        {
            // Checked first, because the proxy constructor and every branch below read from
            // tenantAuth.
            if (tenantAuth is null)
                throw new ArgumentNullException(nameof(tenantAuth));

            // A local proxy, so _intuneProxy, _currentTenantId and CurrentRoles stay as they were.
            var proxy = new IntuneProxy(tenantAuth, _proxyFactory.CreateInstance(), _loggerFactory);

            try
            {
                if (tenantAuth.UseCertificateAuth)
                {
                    var cert = CertManager.GetCertificate(tenantAuth.ApplicationCertificateThumbprint, tenantAuth.ApplicationCertificateStoreName);
                    proxy.ApplicationId = tenantAuth.ApplicationId;
                    proxy.ApplicationCertificate = cert;
                }
                else
                {
                    proxy.ApplicationId = tenantAuth.ApplicationId;
                    proxy.ApplicationSecret = tenantAuth.ApplicationSecret;
                }

                // Roles are returned to the caller but not stored in CurrentRoles.
                var roles = await proxy.GetGrantedPermissionsAsync().ConfigureAwait(false);
                // Logging cannot fail this method, because LogRoleValidationResultAsync catches
                // its own exceptions.
                await LogRoleValidationResultAsync(roles).ConfigureAwait(false);

                return roles;
            }
            catch (Microsoft.Identity.Client.MsalServiceException e)
            {
                _intuneRepositoryLogger.LogException(
                    "while getting roles for the specified TenantAuth: ", e,
                    "https://docs.example/ui-doc-azure-app-registration-win32");
                throw;
            }
        }

        /// <summary>
        /// Best effort: any exception from the license lookup or the validation is caught and
        /// written at debug level, so the caller still gets its roles.
        /// </summary>
        private async Task LogRoleValidationResultAsync(IEnumerable<string> roles)
        {
            try
            {
                License currentLicense = await _licenseService.GetLicense().ConfigureAwait(false);
                _intuneRepositoryLogger.LogInformation(
                    "Result of testing for Intune access: Connection succeeded.");
                IntuneRoleValidator.Validate(roles, currentLicense.SubscriptionLevel, true,
                    _intuneRepositoryLogger);
            }
            catch (Exception e)
            {
                _intuneRepositoryLogger.LogDebug(
                    "Unable to log the result of testing for Intune access: " + e.Message);
            }
        }

        #region Copied code from the existing App Manager connect method
        /// <summary>
        /// Configures the Intune Server Proxy with the provided Azure App id and app secret.
        /// </summary>
        private void Configure(string appId, string appSecret)
        {
            // Only the application ID is logged; the secret is passed to the proxy and not written
            // to the log.
            _intuneRepositoryLogger.LogInformation("Connecting to Intune server with AppId: " + appId);
            _intuneRepositoryLogger.LogInformation("Authenticating with client secret");

            _intuneProxy.ApplicationId = appId;
            _intuneProxy.ApplicationSecret = appSecret;
        }

        /// <summary>
        /// Configures the Intune Server Proxy with the provided Azure App id and app certificate.
        /// </summary>
        private void Configure(string appId, System.Security.Cryptography.X509Certificates.X509Certificate2 appCertificate)
        {
            _intuneRepositoryLogger.LogInformation("Connecting to Intune server with AppId: " + appId);
            _intuneRepositoryLogger.LogInformation("Authenticating with certificate");

            _intuneProxy.ApplicationId = appId;
            _intuneProxy.ApplicationCertificate = appCertificate;
        }

        /// <summary>
        /// Sets credentials on _intuneProxy before the query, so the query runs with this app ID
        /// and secret.
        /// </summary>
        private async Task<IEnumerable<string>> ConnectAndGetRoles(string appId, string appSecret)
        {
            Configure(appId, appSecret);
            return await _intuneProxy.GetGrantedPermissionsAsync().ConfigureAwait(false);
        }

        /// <summary>
        /// CertManager resolves the certificate from the thumbprint and store name before the proxy
        /// is configured; a lookup failure happens before any request is made.
        /// </summary>
        private async Task<IEnumerable<string>> ConnectAndGetRolesAsync(string appId, string appCertificateThumbprint, string appCertificateStoreName)
        {
            var appCertificate = CertManager.GetCertificate(appCertificateThumbprint, appCertificateStoreName);
            Configure(appId, appCertificate);
            return await _intuneProxy.GetGrantedPermissionsAsync().ConfigureAwait(false);
        }
        
        #endregion
        
        /// <summary>
        /// The uploader gets its own UrlFactory built from the same base URL as _urlFactory, plus
        /// the thread count and chunk size read at this moment; the default chunk size 12582912 is
        /// 12 × 1024 × 1024 bytes.
        /// </summary>
        private AzureStorageUploader CreateAzureUploader(TenantAuth tenantAuthSettings)
        {
            return new AzureStorageUploader(
                new UrlFactory(tenantAuthSettings.GraphBaseUrl),
                _intuneProxy,
                _proxyFactory.CreateInstance(),
                _intuneRepositoryLogger)
            {
                AzureUploaderMaxThreadCount = this.AzureUploaderMaxThreadCount,
                ChunkSize = this.ChunkSize,
            };
        }
        
        private void InitializeIntuneProxy(TenantAuth tenantAuthSettings)
        {
            // Each call discards the previous proxy and its credentials; credentials are set later
            // by Configure.
            _intuneProxy = new IntuneProxy(tenantAuthSettings, _proxyFactory.CreateInstance(), _loggerFactory);
        }
    }
}
