/*
 * Wraps Intune and Microsoft Graph calls behind IIntuneProxy. Each call builds a URL with
 * UrlFactory, sends a serialized or hand-built JSON body through the proxy and reads the reply
 * with the shared _jsonSettings. Most public methods renew the proxy's authorization header first,
 * so a Connect overload must have run before them. A Win32 app upload runs as a fixed chain:
 * create app, content version, content file, wait for a storage URI, upload, commit the file,
 * wait, then commit the app. Category and ESP lists are cached in fields and reloaded after
 * changes, while paged reads follow NextLink and bulk work goes out as parallel Graph batches.
 */
using System;
using System.Collections.Generic;
using System.Collections.ObjectModel;
using System.Diagnostics;
using System.IO;
using System.Linq;
using System.Net.Http;
using System.Reflection;
using System.Security.Claims;
using System.Text;
using System.Threading;
using System.Threading.Tasks;
using Newtonsoft.Json;
using Newtonsoft.Json.Serialization;
using QualaRex;
using TorriLor;
using CyraTia.Properties;
using VellaRix;
using TordeNia.Intune;

namespace CyraTia
{
    /// <summary>
    /// Manages connectivity to Intune
    /// </summary>
    public class IntuneServer : IIntuneServer
    {
        /// <summary>
        /// Tenant-wide category cache. It stays null until the AppCategories getter first loads it,
        /// and RefreshAppCategories or RefreshAppCategoriesAsync replace it after a category is
        /// created or deleted.
        /// </summary>
        private MobileAppCategoryCollection _appCategories;

        /// <summary>
        /// Shared by every serialize and deserialize call in this class. Ignoring nulls and default
        /// values keeps POST and PATCH bodies to the members that were actually set, so an unset
        /// reference, a false bool or a zero number is left out of the JSON.
        /// CreateDependencyPostBody is the only code here that sets its ContractResolver, and it
        /// sets it back to null right after use.
        /// </summary>
        private readonly JsonSerializerSettings _jsonSettings = new JsonSerializerSettings
        {
            DefaultValueHandling = DefaultValueHandling.Ignore,
            NullValueHandling = NullValueHandling.Ignore,
            Formatting = Formatting.Indented,
            DateFormatHandling = DateFormatHandling.IsoDateFormat
        };

        /// <summary>
        /// Newtonsoft contract resolver that keeps the normal property mapping but stops
        /// serialization of any property whose resolved JSON name is in its set.
        /// CreateDependencyPostBody uses it to strip read-only dependency fields from the request
        /// body.
        /// </summary>
        internal class IgnorePropertiesResolver : DefaultContractResolver
        {
            /// <summary>
            /// Entries are matched against the resolved JSON property name, and the default HashSet
            /// comparer makes that match case-sensitive.
            /// </summary>
            private readonly HashSet<string> _ignoreProps;

            public IgnorePropertiesResolver()
            {
                _ignoreProps = new HashSet<string>();
            }

            public IgnorePropertiesResolver(IEnumerable<string> propNamesToIgnore)
            {
                _ignoreProps = new HashSet<string>(propNamesToIgnore);
            }

            /// <summary>
            /// Clears the set and refills it rather than adding to it. A resolver instance caches
            /// the contracts it has already built, so types resolved before this call keep their
            /// earlier ShouldSerialize choice.
            /// </summary>
            public void UpdateIgnoredProperties(IEnumerable<string> propNamesToIgnore)
            {
                _ignoreProps.Clear();

                foreach (var prop in propNamesToIgnore)
                {
                    _ignoreProps.Add(prop);
                }
            }

            /// <summary>
            /// Runs while a contract is being built. A listed property stays in the contract, so it
            /// can still be deserialized, but its ShouldSerialize always returns false, so it never
            /// appears in output.
            /// </summary>
            protected override JsonProperty CreateProperty(MemberInfo member, MemberSerialization memberSerialization)
            {
                var property = base.CreateProperty(member, memberSerialization);

                if (_ignoreProps.Contains(property.PropertyName))
                    property.ShouldSerialize = _ => false;

                return property;
            }
        }

        /// <summary>
        ///     Create a server to work with the specified tenant.
        /// </summary>
        /// <param name="proxy"></param>
        /// <param name="baseUrl">For example: https://manage.microsoft.com/DeviceManagement</param>
        /// <param name="azureUploader"></param>
        internal IntuneServer(
            IIntuneProxy proxy,
            string baseUrl,
            AzureStorageUploader azureUploader)
        {
            // The constructor sets only these three members. BaseUrl is left unassigned, and every
            // request URL comes from UrlFact built from baseUrl.
            IntuneProxy = proxy;
            UrlFact = new UrlFactory(baseUrl);
            // Null when the two-argument constructor is used. UploadFileToAzure calls the uploader
            // directly, so SetApplicationContent needs an instance created with a non-null
            // uploader.
            AzureUploader = azureUploader;
        }

        /// <summary>
        ///     Create a server to work with the specified tenant and use the
        ///     default content upload process.
        /// </summary>
        /// <param name="proxy"></param>
        /// <param name="baseUrl"></param>
        internal IntuneServer(
            IIntuneProxy proxy,
            string baseUrl)
            : this(proxy, baseUrl, null)
        {
        }

        /// <summary>
        /// Loads the tenant's categories on first read with a synchronous request. Later reads
        /// return the cached collection until a refresh or a category create or delete replaces it.
        /// </summary>
        public MobileAppCategoryCollection AppCategories
        {
            get
            {
                if (_appCategories == null)
                {
                    _appCategories = GetAppCategories();
                }
                return _appCategories;
            }
        }

        private AzureStorageUploader AzureUploader { get; }

        /// <summary>
        /// Starts as an empty list and is filled only by RefreshRoleScopeTagsAsync, so readers see
        /// no tags until that call has been awaited.
        /// </summary>
        public List<RoleScopeTag> RoleScopeTags => _roleScopeTags;

        public async Task RefreshRoleScopeTagsAsync()
        {
            _roleScopeTags = await GetRoleScopeTagsAsync().ConfigureAwait(false);
        }

        /// <summary>
        /// Posts the serialized tag and checks the status code itself. A non-success reply throws
        /// InvalidOperationException with the response body in the message; otherwise the body is
        /// read back as the created tag, including the id the service assigned. The cached
        /// RoleScopeTags list is not reloaded here.
        /// </summary>
        public async Task<RoleScopeTag> CreateRoleScopeTagAsync(RoleScopeTag roleScopeTag)
        {
            await IntuneProxy.RenewAuthorizationHeaderAsync().ConfigureAwait(false);
            var json = JsonConvert.SerializeObject(roleScopeTag, _jsonSettings);
            var httpResponseMessage =
                await IntuneProxy.PostToIntuneAsync(
                        UrlFact.GetUrl(UrlFactory.Perimeter.RoleScopeTag, string.Empty), json)
                    .ConfigureAwait(false);
            var content = await httpResponseMessage.Content.ReadAsStringAsync().ConfigureAwait(false);
            if (httpResponseMessage.IsSuccessStatusCode == false)
            {
                throw new InvalidOperationException($"An error occurred while creating a role scope tag: {content}");
            }
            return JsonConvert.DeserializeObject<RoleScopeTag>(content, _jsonSettings);
        }

        /// <summary>
        /// Cache of enrollment status pages that show installation progress. It is empty until
        /// RefreshEspProfilesAsync runs, and the ESP add, remove and lookup methods read from it.
        /// </summary>
        public List<DeviceEnrollmentConfiguration> EspProfiles => _espProfiles;

        /// <summary>
        /// Replaces the cache with the result of GetEnrollmentStatusPageConfigurationsAsync, which
        /// pages through every enrollment configuration and keeps only the matching ESP entries.
        /// </summary>
        public async Task RefreshEspProfilesAsync() => _espProfiles =
            await GetEnrollmentStatusPageConfigurationsAsync().ConfigureAwait(false);

        /// <summary>
        ///     Target URL for the API. Example: "https://manage.microsoft.com/DeviceManagement";
        /// </summary>
        public string BaseUrl { get; set; }

        public IIntuneProxy IntuneProxy { get; }
        /// <summary>
        /// Backing field for RoleScopeTags. A refresh replaces the whole list rather than changing
        /// it in place.
        /// </summary>
        private List<RoleScopeTag> _roleScopeTags = new List<RoleScopeTag>();
        private List<DeviceEnrollmentConfiguration> _espProfiles = new List<DeviceEnrollmentConfiguration>();
        private UrlFactory UrlFact { get; }

        /// <summary>
        ///     Establish an interactive session with Intune tenant.
        /// </summary>
        /// <param name="appId"></param>
        /// <param name="appSecret">Must not be "public"; or null for none.</param>
        /// <exception cref="ArgumentNullException"></exception>
        /// <exception cref="ArgumentException"></exception>
        public void Connect(
            string appId,
            string appSecret)
        {
            // Stores the id and secret on the proxy, then asks it for an authorization header, so
            // a bad credential fails here rather than on the first data call. Only the id is
            // written to the normal log; the second log line writes a fixed resource text at Debug
            // level and never includes the secret value.
            Logger.Write($"{Resources.Info_ConnectingToIntuneServer} {appId}");
            Logger.Write($"{Resources.Info_ConnectingToIntuneWithSecret}", Logger.Severity.Debug);
            IntuneProxy.ApplicationId = appId;
            IntuneProxy.ApplicationSecret = appSecret;
            IntuneProxy.GetAuthorizationHeader();
        }

        /// <summary>
        /// Same order as the secret overload, but it stores a certificate instead.
        /// ApplicationSecret is not touched, so it keeps any value set by an earlier call.
        /// </summary>
        public void Connect(string appId, System.Security.Cryptography.X509Certificates.X509Certificate2 appCertificate)
        {
            Logger.Write($"{Resources.Info_ConnectingToIntuneServer} {appId}");
            Logger.Write($"{Resources.Info_ConnectingTolIntuneWithCertificate}", Logger.Severity.Debug);
            IntuneProxy.ApplicationId = appId;
            IntuneProxy.ApplicationCertificate = appCertificate;
            IntuneProxy.GetAuthorizationHeader();
        }

        /// <summary>
        /// Chooses the credential from UseCertificateAuth. For certificate auth, CertManager looks
        /// up the certificate by thumbprint in the named store; otherwise the stored secret is
        /// passed on.
        /// </summary>
        public void Connect(TenantAuth tenantAuthSettings)
        {
            if (tenantAuthSettings.UseCertificateAuth)
            {
                Connect(tenantAuthSettings.ApplicationId,
                    CertManager.GetCertificate(
                        tenantAuthSettings.ApplicationCertificateThumbprint,
                        tenantAuthSettings.ApplicationCertificateStoreName));
            }
            else
            {
                Connect(tenantAuthSettings.ApplicationId, tenantAuthSettings.ApplicationSecret);
            }
        }

        /// <summary>
        /// Runs the same dispatch as Connect(TenantAuth) on a thread-pool thread through Task.Run,
        /// because the Connect overloads it calls are synchronous and would otherwise block the
        /// awaiting caller.
        /// </summary>
        public async Task ConnectAsync(TenantAuth tenantAuthSettings)
        {
            await Task.Run(() =>
            {
                if (tenantAuthSettings.UseCertificateAuth)
                {
                    Connect(tenantAuthSettings.ApplicationId,
                        CertManager.GetCertificate(
                            tenantAuthSettings.ApplicationCertificateThumbprint,
                            tenantAuthSettings.ApplicationCertificateStoreName));
                }
                else
                {
                    Connect(tenantAuthSettings.ApplicationId, tenantAuthSettings.ApplicationSecret);
                }
            }).ConfigureAwait(false);
        }

        /// <summary>
        /// Connects with a certificate loaded from the store, then reads the permission claims from
        /// the proxy's JsonWebToken. The token is read after Connect has asked for a header, so the
        /// order of these two calls matters.
        /// </summary>
        public IEnumerable<Claim> ConnectAndGetRoles(string appId, string appCertificateThumbprint, string appCertificateStoreName)
        {
            var appCertificate = CertManager.GetCertificate(
                                appCertificateThumbprint,
                                appCertificateStoreName);
            Connect(appId, appCertificate);

            var roleList = IntuneProxy.GetGrantedPermissions(IntuneProxy.JsonWebToken);

            return roleList;
        }

        /// <summary>
        /// Secret-based counterpart: the claims come from the token obtained by the Connect call
        /// just before.
        /// </summary>
        public IEnumerable<Claim> ConnectAndGetRoles(string appId, string appSecret)
        {
            Connect(appId, appSecret);

            var roleList = IntuneProxy.GetGrantedPermissions(IntuneProxy.JsonWebToken);

            return roleList;
        }

        /// <summary>
        /// The secret path is checked first and returns early; otherwise the thumbprint and store
        /// name are passed on, and the certificate is loaded inside the called overload.
        /// </summary>
        public IEnumerable<Claim> ConnectAndGetRoles(TenantAuth tenantAuthSettings)
        {
            if (!tenantAuthSettings.UseCertificateAuth)
            {
                return ConnectAndGetRoles(tenantAuthSettings.ApplicationId, tenantAuthSettings.ApplicationSecret);
            }

            return ConnectAndGetRoles(
                tenantAuthSettings.ApplicationId,
                tenantAuthSettings.ApplicationCertificateThumbprint,
                tenantAuthSettings.ApplicationCertificateStoreName
            );
        }


        /// <summary>
        /// Polls a content file until Intune reports successState. Each pass fetches the file,
        /// lowers the retry budget, breaks on success and throws AzureException on any state other
        /// than pendingState. With 600 passes 10 000 ms apart plus the first 1 000 ms pause, the
        /// wait lasts at most about 6 001 seconds, roughly 100 minutes. When the budget runs out,
        /// the last fetched object is returned as it stands.
        /// </summary>
        private MobileAppContentFile WaitAzureProcess(string url,
            MobileAppContentFile.mobileAppContentFileUploadState successState,
            MobileAppContentFile.mobileAppContentFileUploadState pendingState)
        {
            //Wait for Azure to process the file
            var azureMaxRetries = 600;
            var azureSleepDurationMs = 10000;
            MobileAppContentFile values = null;
            // A one-second pause comes before the first poll, which directly follows the POST that
            // started the operation.
            Thread.Sleep(1000);
            while (azureMaxRetries > 0)
            {
                values = JsonConvert.DeserializeObject<MobileAppContentFile>(
                    IntuneProxy.GetFromIntune(UrlFact.GetUrl(UrlFactory.Perimeter.AppManagement, url),
                        CyraTia.IntuneProxy.ConsistencyLevel.Default)
                    , _jsonSettings);
                azureMaxRetries--;
                // Success is tested before the pending check, so a finished file leaves the loop
                // at once. Any third state ends the wait with an exception that names that state.
                if (values.uploadState == successState) break;
                if (values.uploadState != pendingState)
                    throw new AzureException($@"Azure operation failed: {values.uploadState}");
                Thread.Sleep(azureSleepDurationMs);
            }

            return values;
        }

        /// <summary>
        ///     Get registered application information
        /// </summary>
        /// <remarks>
        ///     See https://developer.microsoft.com/en-us/graph/docs/api-reference/v1.0/api/registeredapplication_get
        /// </remarks>
        /// <returns>RegisteredApplication object for the application that is currently in use.</returns>
        public async Task<RegisteredApplication> GetRegisteredApplicationAsync()
        {
            // Looks up the registration of the application id the proxy was connected with. If
            // UrlFactory returns null, the empty string is sent instead.
            await IntuneProxy.RenewAuthorizationHeaderAsync().ConfigureAwait(false);
            return JsonConvert.DeserializeObject<RegisteredApplication>(
                await IntuneProxy.GetFromIntuneAsync(
                                     UrlFact.GetUrl(
                                         UrlFactory.Perimeter.RegisteredApplications,
                                         IntuneProxy.ApplicationId) ??
                                 "")
                    .ConfigureAwait(false), _jsonSettings);
        }
        /// <summary>
        /// Hands the work to a new IntuneReportProvider that shares this proxy and URL factory.
        /// useCache is passed through unchanged, so any caching happens inside that provider.
        /// </summary>
        public async Task<IEnumerable<AppInventoryRowDataItem>> GetDevicesByAppInventory(bool useCache)

        {
            await IntuneProxy.RenewAuthorizationHeaderAsync().ConfigureAwait(false);

            var pr = new IntuneReportProvider(IntuneProxy, UrlFact);

            var rows = await pr.GetAppInventoryRowData(useCache);
            return rows;
        }

        /// <summary>
        /// Collects the managed devices on which the detected app with this id was found, keeping
        /// only devices whose IsManagedWindowsDevice is true. It follows NextLink until it is
        /// blank, with a 200 ms delay before each later page; when the first page has no NextLink,
        /// only that page is read.
        /// </summary>
        public async Task<List<ManagedDevice>> GetDetectedAppManagedDevicesAsync(string id)
        {
            await IntuneProxy.RenewAuthorizationHeaderAsync().ConfigureAwait(false);
            var devices = new List<ManagedDevice>();

            var page = await GetManagedDeviceCollectionAsync(
                    UrlFact.GetUrl(UrlFactory.Perimeter.DetectedAppManagedDevices, id) ?? "").ConfigureAwait(false);
            var nextLink = page.NextLink;

            foreach (var device in page.Items)
            {
                if (device.IsManagedWindowsDevice)
                {
                    devices.Add(device);
                }
            }

            while (!string.IsNullOrWhiteSpace(nextLink))
            {
                await Task.Delay(TimeSpan.FromMilliseconds(200));
                page = await GetManagedDeviceCollectionAsync(page.NextLink).ConfigureAwait(false);
                nextLink = page.NextLink;
                foreach (var device in page.Items)
                {
                    if (device.IsManagedWindowsDevice)
                    {
                        devices.Add(device);
                    }
                }
            }

            return devices;
        }

        /// <summary>
        /// Reads and deserializes a single device page. The callers' loops are driven by the
        /// NextLink of the returned page.
        /// </summary>
        private async Task<ManagedDeviceCollection> GetManagedDeviceCollectionAsync(string url)
            => JsonConvert.DeserializeObject<ManagedDeviceCollection>(
                await IntuneProxy.GetFromIntuneAsync(url).ConfigureAwait(false), _jsonSettings);

        /// <summary>
        /// Fetches one page of detected apps with up to four attempts. Any exception lowers the
        /// counter and blocks the thread for two seconds before the next try. Worked count: four
        /// failures take the counter 4→3→2→1→0, and the loop stops at 0. After that, a warning is
        /// logged and a newly constructed DetectedAppCollection is returned instead of an
        /// exception.
        /// </summary>
        private async Task<DetectedAppCollection> GetDetectedAppCollectionAsync(string url)
        {

            var availableRetryCount = 4;
            var timeToWait = TimeSpan.FromSeconds(2);


            DetectedAppCollection result;
            do
            {
                try
                {
                    result = JsonConvert.DeserializeObject<DetectedAppCollection>(
                        await IntuneProxy.GetFromIntuneAsync(url).ConfigureAwait(false), _jsonSettings);
                    return result;
                }
                catch (Exception)
                {
                    availableRetryCount--;
                    Thread.Sleep(timeToWait);
                }

            } while (availableRetryCount > 0);
            
            // Reached only after the fourth failed attempt; a successful attempt returns from
            // inside the loop.
            Logger.Write("The Intune platform has generated too many errors. Giving up and falling back to returning an empty collection.", Logger.Severity.Warning);
            result = new DetectedAppCollection();
           
            
            return result;
        }

        /// <summary>
        /// Collects managed device ids using a projection of id and deviceName. The first request
        /// asks for min(maxReturned, 999) items. Paging stops when NextLink is blank or at least
        /// maxReturned ids are held. The count is checked once per page, so the result can go
        /// beyond maxReturned: with maxReturned 1500, a first page of 999 ids keeps the loop going,
        /// and the second page can take the total past 1500.
        /// </summary>
        public async Task<List<string>> GetManagedDeviceIdsAsync(int maxReturned)
        {
            await IntuneProxy.RenewAuthorizationHeaderAsync().ConfigureAwait(false);
            var deviceIds = new List<string>();

            var selectProperties = new List<string>
            {
                "id",
                "deviceName",
            };
            var nextLink = string.Empty;

            var page = await GetManagedDeviceCollectionAsync(
                $"{UrlFact.GetUrl(UrlFactory.Perimeter.ManagedDevices, selectProperties)}&{new RequestFilter.Top(Math.Min(maxReturned, 999))}").ConfigureAwait(false);
            nextLink = page.NextLink;

            foreach (var device in page.Items)
            {
                if (string.IsNullOrWhiteSpace(device.deviceName) == false)
                {
                    deviceIds.Add(device.id);
                }
            }

            while (!string.IsNullOrWhiteSpace(nextLink) && deviceIds.Count < maxReturned)
            {
                page = await GetManagedDeviceCollectionAsync(page.NextLink).ConfigureAwait(false);
                nextLink = page.NextLink;
                foreach (var device in page.Items)
                {
                    if (string.IsNullOrWhiteSpace(device.id) == false)
                    {
                        deviceIds.Add(device.id);
                    }
                }
            }

            return deviceIds;
        }

        /// <summary>
        /// Same id collection as the limited overload but without the count check, so it reads
        /// every page the service links to.
        /// </summary>
        public async Task<List<string>> GetManagedDeviceIdsAsync()
        {
            await IntuneProxy.RenewAuthorizationHeaderAsync().ConfigureAwait(false);
            var deviceIds = new List<string>();

            var selectProperties = new List<string>
            {
                "id",
                "deviceName",
            };
            var nextLink = string.Empty;

            var page = await GetManagedDeviceCollectionAsync(
                $"{UrlFact.GetUrl(UrlFactory.Perimeter.ManagedDevices, selectProperties)}&{new RequestFilter.Top(999)}").ConfigureAwait(false);
            nextLink = page.NextLink;

            foreach (var device in page.Items)
            {
                if (string.IsNullOrWhiteSpace(device.deviceName) == false)
                {
                    deviceIds.Add(device.id);
                }
            }

            while (!string.IsNullOrWhiteSpace(nextLink))
            {
                page = await GetManagedDeviceCollectionAsync(page.NextLink).ConfigureAwait(false);
                nextLink = page.NextLink;
                foreach (var device in page.Items)
                {
                    if (string.IsNullOrWhiteSpace(device.id) == false)
                    {
                        deviceIds.Add(device.id);
                    }
                }
            }

            return deviceIds;
        }
        /// <summary>
        /// Lists all detected apps in the tenant with five selected properties, asking for 999 per
        /// request and skipping entries whose displayName is blank. Each page goes through the
        /// retrying GetDetectedAppCollectionAsync. A page that fails four times is therefore
        /// replaced by that helper's fallback collection rather than throwing here.
        /// </summary>
        public async Task<List<DetectedApp>> GetDetectedAppsAsync()
        {
            var detectedApps = new List<DetectedApp>();
            var propertiesToLoad = new List<string> { "id", "displayName", "version", "deviceCount", "platform" };
            var nextLink = string.Empty;
            // The header is renewed once before the first request, and every later page request
            // runs under it.
            await IntuneProxy.RenewAuthorizationHeaderAsync().ConfigureAwait(false);

            var page = await GetDetectedAppCollectionAsync(
                $"{UrlFact.GetUrl(UrlFactory.Perimeter.DetectedApps, propertiesToLoad)}&{new RequestFilter.Top(999)}").ConfigureAwait(false);
            nextLink = page.NextLink;

            foreach (var app in page.Items)
            {
                if (string.IsNullOrWhiteSpace(app.displayName) == false)
                {
                    detectedApps.Add(app);
                }
            }

            while (!string.IsNullOrWhiteSpace(nextLink))
            {
                page = await GetDetectedAppCollectionAsync(page.NextLink).ConfigureAwait(false);
                nextLink = page.NextLink;
                foreach (var app in page.Items)
                {
                    if (string.IsNullOrWhiteSpace(app.displayName) == false)
                    {
                        detectedApps.Add(app);
                    }
                }
            }

            return detectedApps;
        }

        /// <summary>
        /// Posts a new enrollment configuration. Any non-success status throws
        /// InvalidOperationException with the service's response body in the message; on success
        /// the created object is returned as the service sent it back. EspProfiles is not reloaded,
        /// so callers that depend on the cache need RefreshEspProfilesAsync afterwards.
        /// </summary>
        public async Task<DeviceEnrollmentConfiguration> CreateEnrollmentStatusPageConfiguration(
            DeviceEnrollmentConfiguration enrollmentStatusPage)
        {
            await IntuneProxy.RenewAuthorizationHeaderAsync().ConfigureAwait(false);
            var json = JsonConvert.SerializeObject(enrollmentStatusPage, _jsonSettings);
            var httpResponseMessage =
                await IntuneProxy
                    .PostToIntuneAsync(
                        UrlFact.GetUrl(UrlFactory.Perimeter.DeviceEnrollmentConfigurations, string.Empty), json)
                    .ConfigureAwait(false);
            var content = await httpResponseMessage.Content.ReadAsStringAsync().ConfigureAwait(false);
            if (httpResponseMessage.IsSuccessStatusCode == false)
            {
                throw new InvalidOperationException(
                    $"An error occurred while creating an enrollment status page: {content}");
            }

            return JsonConvert.DeserializeObject<DeviceEnrollmentConfiguration>(content, _jsonSettings);
        }

        /// <summary>
        /// Narrows all enrollment configurations to Windows 10 enrollment-completion-page entries
        /// that also have showInstallationProgress set. Both conditions must hold, so a completion
        /// page that hides progress is dropped.
        /// </summary>
        public async Task<List<DeviceEnrollmentConfiguration>> GetEnrollmentStatusPageConfigurationsAsync()
        {
            return (await GetDeviceEnrollmentConfigurationsAsync().ConfigureAwait(false))
                .Where(a => a.odatatype == "#microsoft.graph.windows10EnrollmentCompletionPageConfiguration" &&
                            a.showInstallationProgress).ToList();
        }

        /// <summary>
        /// Pages through every device enrollment configuration and keeps only entries with a
        /// non-blank id. A loading message is logged before the first request.
        /// </summary>
        public async Task<List<DeviceEnrollmentConfiguration>> GetDeviceEnrollmentConfigurationsAsync()
        {
            var nextLink = string.Empty;
            await IntuneProxy.RenewAuthorizationHeaderAsync().ConfigureAwait(false);
            Logger.Write(Resources.Info_LoadingEnrollmentStatusPages);

            var esps = new List<DeviceEnrollmentConfiguration>();

            var page = await GetDeviceEnrollmentConfigurationsCollectionAsync(
                    UrlFact.GetUrl(UrlFactory.Perimeter.DeviceEnrollmentConfigurations, string.Empty) ?? "")
                .ConfigureAwait(false);
            foreach (var esp in page.Items)
            {
                if (string.IsNullOrWhiteSpace(esp.id) == false)
                {
                    esps.Add(esp);
                }
            }

            nextLink = page.NextLink;
            while (!string.IsNullOrWhiteSpace(nextLink))
            {
                page = await GetDeviceEnrollmentConfigurationsCollectionAsync(page.NextLink).ConfigureAwait(false);
                nextLink = page.NextLink;
                foreach (var app in page.Items)
                {
                    if (string.IsNullOrWhiteSpace(app.id) == false)
                    {
                        esps.Add(app);
                    }
                }
            }

            return esps;
        }

        /// <summary>
        /// Single-page read used by the enrollment configuration paging loop.
        /// </summary>
        private async Task<DeviceEnrollmentConfigurationCollection> GetDeviceEnrollmentConfigurationsCollectionAsync(
            string url) => JsonConvert.DeserializeObject<DeviceEnrollmentConfigurationCollection>(
            await IntuneProxy.GetFromIntuneAsync(url).ConfigureAwait(false), _jsonSettings);

        /// <summary>
        /// Builds one relative GET per device id that expands detectedApps and selects only
        /// deviceName and detectedApps, then groups the requests into Graph batches. The batches
        /// are processed through ParallelForEachAsync with Environment.ProcessorCount as the
        /// parallelism argument. Each batch is serialized, posted to the batch endpoint, and its
        /// responses are flattened with GetSummary and appended to one list of detected apps.
        /// </summary>
        public async Task<List<DetectedApp>> GetManagedDeviceDetectedAppsAsync(
            List<string> deviceIDCollection)
        {
            await IntuneProxy.RenewAuthorizationHeaderAsync().ConfigureAwait(false);
            var requests = new List<Tuple<string, string>>();

            foreach (var id in deviceIDCollection)
            {
                // The paths are relative to the Graph version root, which is the form used inside
                // a Graph batch payload, so they carry no host or version.
                requests.Add(new Tuple<string, string>(
                    "GET",
                    $"/deviceManagement/managedDevices/{id}?$expand=detectedApps&$select=deviceName,detectedApps"));
            }


            var batchCollection = GraphBatchCollection.Create(requests);
            Logger.Write($"Total batches to process: {batchCollection.Count}", Logger.Severity.Debug);


            var detectedApps = new List<DetectedApp>();
            await batchCollection.ParallelForEachAsync(async (batch) =>
            {
                // Task.Run puts the serialization, the post and the deserialization of each batch
                // on the thread pool.
                await Task.Run(async () =>
                {
                    var sw = Stopwatch.StartNew();
                    var content = new StringContent(JsonConvert.SerializeObject(batch, _jsonSettings), Encoding.UTF8,
                        "application/json");

                    //Json Output with results. 
                    var response = JsonConvert
                        .DeserializeObject<GraphBatchResponseCollection<DetectedAppsResponse, DetectedApp>>(
                            await IntuneProxy.PostBatchToAzureAsync(content).ConfigureAwait(false), _jsonSettings);

                    detectedApps.AddRange(response.GetSummary());

                    sw.Stop();
                    Logger.Write($"Batch runtime: {sw.Elapsed}", Logger.Severity.Debug);
                }).ConfigureAwait(false);
            }, Environment.ProcessorCount).ConfigureAwait(false);
            return detectedApps;
        }

        /// <summary>
        /// Counts Win32 LOB apps by appending a $count segment and a URL-encoded isOf filter to the
        /// mobile apps URL, then parsing the plain-text number in the reply. Int32.Parse throws if
        /// the reply is anything other than a bare integer.
        /// </summary>
        public async Task<int> GetAppCount()
        {
            IntuneProxy.RenewAuthorizationHeader();
            return Int32.Parse(await IntuneProxy.GetFromIntuneAsync(UrlFact.GetUrl(UrlFactory.Perimeter.AppManagement,
                                    string.Empty) +
                                "/$count?%24filter=isOf%28%27microsoft.graph.win32LobApp%27%29"));
        }

        /// <summary>
        ///     Create an application in a tenant.
        /// </summary>
        /// <returns>The application id.</returns>
        public Win32LoBApp CreateApplication(string intuneWinFilePath, IntuneWinInfo intuneWinInfo,
            Win32LoBApp win32LoBApp)
        {
            // Creates the app record, waits two seconds, then runs the content upload chain. If
            // anything fails after the record exists, the staged app is deleted and
            // ApplicationCreationFailedException wraps the first error. If the create call itself
            // failed, values is still null, so only a warning is logged. If the delete throws,
            // DeleteApplicationFailedException is raised in place of the creation error, with the
            // delete exception as its inner cause.
            IntuneProxy.RenewAuthorizationHeader();
            Win32LoBApp values = null;
            try
            {
                // The returned object, not the input, carries the id the service assigned, and
                // every later content call needs that id.
                values = CreateWin32LobApp(win32LoBApp);
                Logger.Write("Win32LobApp created: id=" + values.id);
                // Fixed two-second pauses separate the service calls here and throughout
                // SetApplicationContent.
                Thread.Sleep(2000);
                SetApplicationContent(intuneWinFilePath, intuneWinInfo, values);
            }
            catch (Exception e)
            {
                try
                {
                    if (values != null)
                    {
                        Thread.Sleep(2000);
                        Logger.Write($"Deleting staged application: {values.displayName} [{values.id}]", Logger.Severity.Warning);
                        DeleteApplication(values.id);
                    }
                    else
                    {
                        Logger.Write($"An error occurred while trying to create {win32LoBApp.displayName}. " +
                                     $"{e.Message}. A staged application may have been created, but Intune didn\'t send the app id " +
                                     $"so we were unable to delete this staged app.", Logger.Severity.Warning);
                    }
                }
                catch (Exception deleteEx)
                {
                    throw new DeleteApplicationFailedException(values?.id, deleteEx);
                }

                throw new ApplicationCreationFailedException(values?.id, e);
            }

            return values;
        }

        /// <summary>
        /// Uploads a packaged .intunewin file into an existing Win32 app, in this order: new
        /// content version, content-file record, upload to the returned Azure storage URI, commit
        /// with the encryption info, then setting the app's committedContentVersion. Each step
        /// needs the ids returned by the one before it, so the order cannot change. Any exception
        /// is logged and rethrown as ApplicationCreationFailedException carrying the app id.
        /// </summary>
        public void SetApplicationContent(string intuneWinFilePath, IntuneWinInfo intuneWinInfo,
            Win32LoBApp win32LoBApp)
        {
            IntuneProxy.RenewAuthorizationHeader();
            try
            {
                var contentVersion = CreateContentVersion(win32LoBApp.id);
                Logger.Write("ContentVersion created: id=" + contentVersion.id);
                Thread.Sleep(2000);
                // The on-disk length of the package becomes sizeEncrypted; the unencrypted size
                // comes from intuneWinInfo instead.
                var fileInfo = new FileInfo(intuneWinFilePath);
                var contentFile = CreateContentFile(win32LoBApp.id, contentVersion.id, intuneWinInfo,
                    fileInfo.Length);
                Logger.Write("ContentFile created: id=" + contentFile.id);
                Thread.Sleep(2000);
                // A single retry covers HttpRequestException only, and it reuses the same storage
                // URI and expiry time from the content file. Any other exception type, or a
                // failure of the retry, goes to the outer catch.
                try
                {
                    UploadFileToAzure(contentFile.azureStorageUri, contentFile.azureStorageUriExpirationDateTime,
                        intuneWinFilePath, win32LoBApp.id, contentVersion.id, contentFile.id);
                    Logger.Write("Upload done");
                }
                catch (HttpRequestException e)
                {
                    Thread.Sleep(2000);
                    Logger.Write($"Failed to upload content file: {e.Message}. Retrying…", Logger.Severity.Warning);
                    UploadFileToAzure(contentFile.azureStorageUri, contentFile.azureStorageUriExpirationDateTime,
                        intuneWinFilePath, win32LoBApp.id, contentVersion.id, contentFile.id);
                    Logger.Write("Upload done");
                }

                Thread.Sleep(2000);
                // CommitFile returns only after WaitAzureProcess has seen CommitFileSuccess, so
                // the app commit that follows refers to a file the service has finished
                // processing.
                CommitFile(win32LoBApp.id, contentVersion.id, contentFile.id, intuneWinInfo);
                Logger.Write("File committed");
                Thread.Sleep(2000);
                // This PATCH is the last step. Until it runs, the app's committedContentVersion
                // still holds whatever value it had before this upload.
                CommitApp(win32LoBApp, contentVersion.id);
                Logger.Write("App committed");
            }
            catch (Exception e)
            {
                Logger.WriteException("while trying to set content: " + win32LoBApp.displayName, e);
                throw new ApplicationCreationFailedException(win32LoBApp.id, e);
            }
        }

        /// <summary>
        /// PATCHes the app with a hand-built body: the win32LobApp odata type, the serialized
        /// largeIcon, and the app's current allowAvailableUninstall as a JSON boolean. The
        /// properties, detection, requirement and return-code updates send allowAvailableUninstall
        /// in the same way. Any exception is logged and the method returns normally.
        /// </summary>
        public void UpdateApplicationIcon(Win32LoBApp app, MimeContent iconBytes)
        {
            try
            {
                var appId = app.id;
                Logger.Write($"Updating Intune application icon. App Id:{appId}");
                IntuneProxy.RenewAuthorizationHeader();
                var json = "{\r\n"
                           + " \"@odata.type\": \"#microsoft.graph.win32LobApp\"";
                var serializedIcon = JsonConvert.SerializeObject(iconBytes, _jsonSettings);
                json += ",\r\n \"largeIcon\": " + serializedIcon + "\r\n";
                // bool.ToString gives "True" or "False", and ToLower turns that into the JSON
                // literals true and false.
                json += ",\r\n \"allowAvailableUninstall\": " + app.allowAvailableUninstall.ToString().ToLower() + "\r\n";
                json += "}";
                IntuneProxy.PatchToIntune(UrlFact.GetUrl(UrlFactory.Perimeter.AppManagement, appId), json);
            }
            catch (Exception e)
            {
                Logger.WriteException("while attempting to set the icon on an already existing Intune application",
                    e);
            }
        }

        /// <summary>
        ///     Update an the metadata or an already imported application.
        /// </summary>
        public void UpdateApplicationProperties(Win32LoBApp app, Dictionary<string, string> propertyNameAndValues)
        {
            // Builds a PATCH body in which every value is written as a quoted JSON string, with
            // keys and values inserted as given, so this overload fits string-typed properties.
            // The app's allowAvailableUninstall is added unless the dictionary already names it.
            // Example: a single entry notes=x with the app's flag false gives the odata type,
            // "notes": "x" and "allowAvailableUninstall": false. Failures are logged, not thrown.
            try
            {
                var appId = app.id;
                Logger.Write($"Updating Intune application metadata. App Id:{appId}");
                IntuneProxy.RenewAuthorizationHeader();
                var json = "{\r\n"
                           + " \"@odata.type\": \"#microsoft.graph.win32LobApp\"";
                foreach (var kv in propertyNameAndValues)
                {
                    json += ",\r\n \"" + kv.Key + "\": \"" + kv.Value + "\"";
                    Logger.Write($"{kv.Key}={kv.Value}");
                }

                // When the caller supplies allowAvailableUninstall, the entry the loop above wrote
                // is the only one sent.
                if (!propertyNameAndValues.ContainsKey("allowAvailableUninstall"))
                {
                    json += ",\r\n \"allowAvailableUninstall\": " + app.allowAvailableUninstall.ToString().ToLower();
                    Logger.Write("allowAvailableUninstall=" + app.allowAvailableUninstall.ToString().ToLower());
                }

                json += "}";
                IntuneProxy.PatchToIntune(UrlFact.GetUrl(UrlFactory.Perimeter.AppManagement, appId), json);
            }
            catch (Exception e)
            {
                Logger.WriteException("while updating an already existing Intune application", e);
            }
        }

        /// <summary>
        /// Same as the string overload, except each value becomes a JSON array of quoted strings.
        /// Example: roleScopeTagIds with values a and b is written as "roleScopeTagIds": [
        /// "a","b"]. An empty collection produces an empty array.
        /// </summary>
        public void UpdateApplicationProperties(Win32LoBApp app, Dictionary<string, ICollection<string>> propertyNameAndValues)
        {
            try
            {
                var appId = app.id;
                Logger.Write($"Updating Intune application metadata. App Id:{appId}");
                IntuneProxy.RenewAuthorizationHeader();
                var json = "{\r\n"
                           + " \"@odata.type\": \"#microsoft.graph.win32LobApp\"";
                foreach (var kv in propertyNameAndValues)
                {
                    json += ",\r\n \"" + kv.Key + "\": [\r\n";
                    foreach(var value in kv.Value)
                    {
                        json += "\""+value+"\",";
                    }
                    // Removes the comma left after the last element. For an empty collection the
                    // text ends with the newline after the opening bracket, so nothing is trimmed
                    // and the result is [ followed by ].
                    json = json.TrimEnd(',', ' ');
                    json += "]";
                    Logger.Write($"{kv.Key}={string.Join(",", kv.Value)}");
                }

                if (!propertyNameAndValues.ContainsKey("allowAvailableUninstall"))
                {
                    json += ",\r\n \"allowAvailableUninstall\": " + app.allowAvailableUninstall.ToString().ToLower();
                    Logger.Write("allowAvailableUninstall=" + app.allowAvailableUninstall.ToString().ToLower());
                }

                json += "}";
                IntuneProxy.PatchToIntune(UrlFact.GetUrl(UrlFactory.Perimeter.AppManagement, appId), json);
            }
            catch (Exception e)
            {
                Logger.WriteException("while updating an already existing Intune application", e);
            }
        }
        /// <summary>
        /// Replaces the ESP's selectedMobileAppIds with exactly the given list through a PATCH
        /// typed as windows10EnrollmentCompletionPageConfiguration. The ids are joined with a
        /// quote, comma, newline and quote between them, so a and b become "a",\r\n"b" inside the
        /// brackets. The EspProfiles cache is not reloaded here.
        /// </summary>
        public void UpdateEspSelectedMobileAppIds(string deviceEnrollmentConfigurationsId,
            List<string> selectedMobileAppIds)
        {
            Logger.Write(
                $"Updating DeviceEnrollmentConfiguration [EspId: {deviceEnrollmentConfigurationsId}] [selectedMobileAppIds: {string.Join(", ", selectedMobileAppIds)}]");
            IntuneProxy.RenewAuthorizationHeader();
            var json = "{\r\n"
                       + " \"@odata.type\": \"#microsoft.graph.windows10EnrollmentCompletionPageConfiguration\"\r\n,";
            var selectedMobileAppIdsString =
                $"\"selectedMobileAppIds\": [\r\n\"{string.Join("\",\r\n\"", selectedMobileAppIds)}\"\r\n]";
            json += selectedMobileAppIdsString;
            json += "\r\n}";
            IntuneProxy.PatchToIntune(
                UrlFact.GetUrl(UrlFactory.Perimeter.DeviceEnrollmentConfigurations, deviceEnrollmentConfigurationsId),
                json);
        }

        /// <summary>
        /// Sets the app's roleScopeTagIds through the array overload of
        /// UpdateApplicationProperties. That overload renews the header again, also sends
        /// allowAvailableUninstall, and logs errors without throwing them.
        /// </summary>
        public void UpdateAppRoleScopeTagIds(Win32LoBApp app, ICollection<string> selectedRoleScopeTagIds)
        {
            var appId = app.id;
            Logger.Write(
                $"Updating Application role scope tags [AppId: {appId}] [selectedRoleScopeTagIds: {string.Join(", ", selectedRoleScopeTagIds)}]");
            IntuneProxy.RenewAuthorizationHeader();
            
            UpdateApplicationProperties(app, new Dictionary<string, ICollection<string>> {{"roleScopeTagIds", selectedRoleScopeTagIds}});
        }

        /// <summary>
        ///     Gets a list of apps in your inventory.
        /// </summary>
        /// <returns></returns>
        public async Task<List<Win32LoBApp>> GetApplicationListAsync(IRequestFilter requestFilter, int maxItems = 20)
        {
            // Builds the first URL with $top set to maxItems, followed by the caller's filter.
            // maxItems is therefore a page size, not a total, because the private overload keeps
            // following NextLink until none is returned.
            return await GetApplicationListAsync(
                    $"{UrlFact.GetUrl(UrlFactory.Perimeter.AppManagement, string.Empty)}?{new RequestFilter.Top(maxItems)}&{requestFilter}")
                .ConfigureAwait(false);
        }

        /// <summary>
        /// Follows NextLink from page to page, adding every item without filtering and blocking for
        /// 20 ms after each page. An empty or whitespace starting url returns an empty list without
        /// sending any request.
        /// </summary>
        private async Task<List<Win32LoBApp>> GetApplicationListAsync(string url)
        {
            await IntuneProxy.RenewAuthorizationHeaderAsync().ConfigureAwait(false);
            var allApplications = new List<Win32LoBApp>();
            while (!string.IsNullOrWhiteSpace(url)) {
                MobileAppCollection page =
                    await GetApplicationCollectionAsync(url)
                        .ConfigureAwait(false);
                allApplications.AddRange(page.Items);
                url = page.NextLink;
                Thread.Sleep(20);
            }

            return allApplications;
        }

        /// <summary>
        /// Reads and deserializes a single mobile app page.
        /// </summary>
        private async Task<MobileAppCollection> GetApplicationCollectionAsync(string url) =>
            JsonConvert.DeserializeObject<MobileAppCollection>(
                await IntuneProxy.GetFromIntuneAsync(url).ConfigureAwait(false), _jsonSettings);

        /// <summary>
        ///     Gets an application object in your inventory.
        /// </summary>
        /// <returns></returns>
        public Win32LoBApp GetApplicationById(string appId)
        {
            // Blocks the calling thread on GetApplicationByIdAsync; the awaits inside that method
            // use ConfigureAwait(false).
            return GetApplicationByIdAsync(appId).GetAwaiter().GetResult();
        }

        /// <summary>
        ///     Gets an application object in your inventory.
        /// </summary>
        /// <returns></returns>
        public async Task<Win32LoBApp> GetApplicationByIdAsync(string appId)
        {
            await IntuneProxy.RenewAuthorizationHeaderAsync().ConfigureAwait(false);
            return JsonConvert.DeserializeObject<Win32LoBApp>(
                await IntuneProxy.GetFromIntuneAsync(UrlFact.GetUrl(UrlFactory.Perimeter.AppManagement, appId))
                    .ConfigureAwait(false), _jsonSettings);
        }

        /// <summary>
        /// Takes the tenant segment from the proxy's Authority by removing either of two sign-in
        /// host prefixes, then puts it and the app id into a portal deep link. An Authority with
        /// any other prefix is left whole and ends up inside the link.
        /// </summary>
        public string GetApplicationURLById(string appId)
        {
            var tenantId = IntuneProxy.Authority;
            tenantId = tenantId.Replace("https://login.windows.net/", "");
            tenantId = tenantId.Replace("https://login.microsoftonline.com/", "");
            return $"https://endpoint.microsoft.com/{tenantId}/#blade/Microsoft_Intune_Apps/SettingsMenu/0/appId/{appId}";
        }


        /// <summary>
        ///     Deletes an Win32 app uploaded to Intune
        /// </summary>
        public void DeleteApplication(string appId)
        {
            // Synchronous delete by id. CreateApplication also uses it to remove a staged app
            // after a failed upload.
            IntuneProxy.RenewAuthorizationHeader();
            IntuneProxy.DeleteFromIntune(UrlFact.GetUrl(UrlFactory.Perimeter.AppManagement, appId));
        }

        /// <summary>
        ///     Deletes an Win32 app uploaded to Intune
        /// </summary>
        public async Task<BatchResultCollection> DeleteApplicationAsBatchAsync(
            List<string> appIDCollection)
        {
            // Sends one DELETE per app id through Graph batch requests that run in parallel, as in
            // the other batch methods. The per-request outcomes from every batch are gathered into
            // the returned collection, so callers find individual failures there.
            await IntuneProxy.RenewAuthorizationHeaderAsync().ConfigureAwait(false);
            var requests = new List<Tuple<string, string>>();

            foreach (var id in appIDCollection)
            {
                requests.Add(new Tuple<string, string>(
                    "DELETE",
                    $"/deviceAppManagement/mobileApps/{id}"));
            }


            var batchCollection = GraphBatchCollection.Create(requests);
            Logger.Write($"Total batches to process: {batchCollection.Count}", Logger.Severity.Debug);
            var responses = new BatchResultCollection();

            await batchCollection.ParallelForEachAsync(async (batch) =>
            {
                await Task.Run(async () =>
                {
                    var sw = Stopwatch.StartNew();
                    var content = new StringContent(JsonConvert.SerializeObject(batch, _jsonSettings), Encoding.UTF8,
                        "application/json");

                    //Json Output with results. 
                    var response = JsonConvert.DeserializeObject<BatchResultCollection>(
                        await IntuneProxy.PostBatchToAzureAsync(content).ConfigureAwait(false),
                        _jsonSettings);

                    responses.AddRange(response.Responses);

                    sw.Stop();
                    Logger.Write($"Batch runtime: {sw.Elapsed}", Logger.Severity.Debug);
                }).ConfigureAwait(false);
            }, Environment.ProcessorCount).ConfigureAwait(false);
            return responses;
        }

        /// <summary>
        /// Makes contentVersionId the app's committed content with a minimal PATCH holding only the
        /// odata type and committedContentVersion.
        /// </summary>
        private void CommitApp(Win32LoBApp app, string contentVersionId)
        {
            var relativeUrl = UrlFact.GetUrl(UrlFactory.Perimeter.AppManagement, app.id);
            var json =
                "{\"@odata.type\": \"#microsoft.graph.win32LobApp\",\"committedContentVersion\": \"" +
                contentVersionId +
                "\"}";
            IntuneProxy.PatchToIntune(relativeUrl, json);
        }

        /// <summary>
        /// POSTs the serialized app to the mobile apps collection. Null and default members are
        /// left out by _jsonSettings, and the reply is the service's copy of the app with its new
        /// id.
        /// </summary>
        private Win32LoBApp CreateWin32LobApp(Win32LoBApp win32LoBApp)
        {
            var json = JsonConvert.SerializeObject(win32LoBApp, _jsonSettings);
            var relativeUrl = UrlFact.GetUrl(UrlFactory.Perimeter.AppManagement, "");

            return JsonConvert.DeserializeObject<Win32LoBApp>(
                IntuneProxy.Post(relativeUrl, json), _jsonSettings);
        }
        /// <summary>
        /// An empty JSON object is enough to create a new content version, and the reply holds its
        /// id.
        /// </summary>
        private MobileAppContent CreateContentVersion(string appId)
        {
            var relativeUrl = UrlFact.GetUrl(UrlFactory.Perimeter.AppManagement,
                $@"{appId}/microsoft.graph.win32LobApp/contentVersions");
            return JsonConvert.DeserializeObject<MobileAppContent>(IntuneProxy.Post(relativeUrl, "{ }"),
                _jsonSettings);
        }

        /// <summary>
        /// Reads the app's content version list and returns the id of each entry.
        /// </summary>
        private ICollection<int> GetContentVersions(string appId)
        {
            return JsonConvert.DeserializeObject<ContentVersions>(
                    IntuneProxy.GetFromIntune(
                        UrlFact.GetUrl(UrlFactory.Perimeter.AppManagement,
                            $@"{appId}/microsoft.graph.win32LobApp/contentVersions"),
                        CyraTia.IntuneProxy.ConsistencyLevel.Default), _jsonSettings)
                .ContentIds.Select(id => id.id).ToList();
        }

        /// <summary>
        /// The highest version id wins. Enumerable.Max throws InvalidOperationException on an empty
        /// sequence, so an app with no content versions fails here.
        /// </summary>
        public int GetLatestContentVersion(string appId)
        {
            var l = GetContentVersions(appId);

            return l.Max();
        }

        /// <summary>
        /// Registers the package file on the content version with its name, unencrypted size and
        /// encrypted size. isDependency false and manifest null are both left out of the body by
        /// the ignore settings. It then polls until Intune has produced an Azure storage URI, and
        /// returns the polled object, so its azureStorageUri and expiry are the values the upload
        /// uses.
        /// </summary>
        private MobileAppContentFile CreateContentFile(string appId, string contentVersionId,
            IntuneWinInfo intuneWinInfo, long intuneFileSize)
        {
            var json = JsonConvert.SerializeObject(new MobileAppContentFile
            {
                isDependency = false,
                manifest = null,
                name = intuneWinInfo.FileName,
                size = intuneWinInfo.UnencryptedContentSize,
                sizeEncrypted = intuneFileSize
            }, _jsonSettings);
            var relativeUrl = UrlFact.GetUrl(UrlFactory.Perimeter.AppManagement,
                $@"{appId}/microsoft.graph.win32LobApp/contentVersions/{contentVersionId}/Files");
            var values = JsonConvert.DeserializeObject<MobileAppContentFile>(IntuneProxy.Post(relativeUrl, json),
                _jsonSettings);
            values = WaitAzureProcess(
                $@"{appId}/microsoft.graph.win32LobApp/contentVersions/{contentVersionId}/Files/{values.id}",
                MobileAppContentFile.mobileAppContentFileUploadState.AzureStorageUriRequestSuccess,
                MobileAppContentFile.mobileAppContentFileUploadState.AzureStorageUriRequestPending
            );
            return values;
        }

        /// <summary>
        /// Returns the manifest of the app's latest content file as text: the base64 value from the
        /// service is decoded and read as ASCII. Convert.FromBase64String throws if manifest is
        /// null or not valid base64.
        /// </summary>
        public string GetFileManifest(string appId)
        {
            IntuneProxy.RenewAuthorizationHeader();

            var values = GetMobileAppContentFile(appId);

            return Encoding.ASCII.GetString(Convert.FromBase64String(values.manifest));
        }

        /// <summary>
        /// Combines GetLatestContentVersion with the file search below, so it always looks at the
        /// highest-numbered content version.
        /// </summary>
        public MobileAppContentFile GetMobileAppContentFile(string appId)
        {
            IntuneProxy.RenewAuthorizationHeader();

            return GetMobileAppContentFile(appId, GetLatestContentVersion(appId));
        }

        /// <summary>
        /// Tries each file id listed for the app against the given content version and returns the
        /// first fetch that completes without an exception. An error for one file is swallowed and
        /// the next id is tried. ArgumentException is thrown only when no attempt succeeds, which
        /// includes an empty file list.
        /// </summary>
        private MobileAppContentFile GetMobileAppContentFile(string appId, int contentId)
        {
            var files = GetMobileAppContentFiles(appId);
            foreach (var item in files.items)
            {
                try
                {
                    return GetMobileAppContentFile(appId, contentId, item.id);

                }
                catch (Exception)
                {
                }
            }
            throw new ArgumentException($"Cannot find the MobileAppContentFile associated with AppId: {appId} and ContentVersion: {contentId}.");
        }

        /// <summary>
        /// Uses the FileManagement URL form with only the app id, separate from the AppManagement
        /// paths used during upload.
        /// </summary>
        private MobileAppContentFileCollection GetMobileAppContentFiles(string appId)
        {
            var relativeUrl = UrlFact.GetUrl(UrlFactory.Perimeter.FileManagement,
                $@"{appId}");
            return JsonConvert.DeserializeObject<MobileAppContentFileCollection>(
                IntuneProxy.GetFromIntune(relativeUrl, CyraTia.IntuneProxy.ConsistencyLevel.Default), _jsonSettings);
        }

        /// <summary>
        /// UrlFact receives the app id, content version and file id as three separate segments.
        /// </summary>
        private MobileAppContentFile GetMobileAppContentFile(string appId, int contentId, string contentFileId)
        {
            var relativeUrl = UrlFact.GetUrl(UrlFactory.Perimeter.FileManagement,
                appId, contentId.ToString(), contentFileId);
            return JsonConvert.DeserializeObject<MobileAppContentFile>(
                IntuneProxy.GetFromIntune(relativeUrl, CyraTia.IntuneProxy.ConsistencyLevel.Default), _jsonSettings);
        }

        /// <summary>
        /// Downloads the app's latest content file, decrypts it with the given key and IV, and
        /// unzips it into outputFolder. The folder is created if it is missing, otherwise emptied
        /// first; a file or subfolder that cannot be deleted is logged and left in place. The
        /// encrypted and decrypted intermediate files live in outputFolder and are removed in
        /// finally, whether or not extraction succeeded.
        /// </summary>
        public void ExtractAppContent(string appId, string encryptionKey, string initializationVector,
            string outputFolder)
        {
            if (!Directory.Exists(outputFolder))
            {
                Directory.CreateDirectory(outputFolder);
            }
            else
            {
                foreach (var f in Directory.GetFiles(outputFolder))
                {
                    try
                    {
                        File.Delete(f);
                    }
                    catch (Exception e)
                    {
                        Logger.Write($"Unable to delete pre-existing file: {e.Message}", Logger.Severity.Warning);
                    }
                }

                foreach (var f in Directory.GetDirectories(outputFolder).Select(f => new DirectoryInfo(f)))
                {
                    try
                    {
                        f.Delete(true);
                    }
                    catch (Exception e)
                    {
                        Logger.Write($"Unable to delete pre-existing folder: {e.Message}", Logger.Severity.Warning);
                    }
                }
            }

            // Both intermediate files sit in the output folder next to the unzipped content, and
            // the finally block removes them afterwards.
            var encryptedFilePath = Path.Combine(outputFolder, "encryptedFile.bin");
            var decryptedFilePath = Path.Combine(outputFolder, "decryptedFile.bin");
            try
            {
                var mobileAppContentFile = GetMobileAppContentFile(appId);

                IntuneProxy.DownloadFromAzure(mobileAppContentFile.azureStorageUri, encryptedFilePath);
                // Blocking with GetAwaiter().GetResult() makes decryption finish before unzip
                // starts, and exceptions come out unwrapped rather than as AggregateException.
                IntuneWinBuilder.Decrypt(encryptedFilePath, encryptionKey, initializationVector,
                    decryptedFilePath).GetAwaiter().GetResult();
                IntuneWinBuilder.Unzip(decryptedFilePath, outputFolder).GetAwaiter().GetResult();
            }
            finally
            {
                // File.Delete does not throw for a missing file, so this cleanup also runs when
                // the download failed before either file was written.
                try
                {
                    File.Delete(encryptedFilePath);
                    File.Delete(decryptedFilePath);
                }
                catch (Exception e)
                {
                    Logger.WriteException("while deleting temporary files during Intune Win32 app content extraction",
                        e);
                }
            }
        }

        /// <summary>
        /// Packs the storage URI, its expiry and the three ids into an AzureStorageFile and hands
        /// it to the injected uploader, which decides how the data is sent.
        /// </summary>
        private void UploadFileToAzure(string azureStorageUri, DateTime urlExpirationDateTime, string filePath, string appId, string contentVersionId, string fileId)
        {
            AzureUploader.UploadFile(new AzureStorageFile(azureStorageUri, urlExpirationDateTime, filePath, appId,
                contentVersionId, fileId));
        }
        /// <summary>
        /// Sends the package's encryption metadata (key, IV, digest and its algorithm, HMAC and its
        /// key, profile identifier) as fileEncryptionInfo to the file's commit action. It then
        /// polls until the file reaches CommitFileSuccess and returns the polled object.
        /// </summary>
        private MobileAppContentFile CommitFile(string appId, string contentVersionId, string contentFileId,
            IntuneWinInfo intuneWinInfo)
        {
            var fileEncryptionInfo = JsonConvert.SerializeObject(new FileEncryptionInfo
            {
                encryptionKey = intuneWinInfo.EncryptionKey,
                initializationVector = intuneWinInfo.InitializationVector,
                fileDigest = intuneWinInfo.FileDigest,
                fileDigestAlgorithm = intuneWinInfo.FileDigestAlgorithm,
                mac = intuneWinInfo.Hmac,
                macKey = intuneWinInfo.HmacKey,
                profileIdentifier = intuneWinInfo.ProfileIdentifier
            }, _jsonSettings);
            // The wrapper is concatenated by hand around the inner object, which has already been
            // serialized with _jsonSettings, so null or default members of FileEncryptionInfo are
            // left out.
            var json = "{\"fileEncryptionInfo\":" + fileEncryptionInfo + "}";

            IntuneProxy.Post(
                UrlFact.GetUrl(UrlFactory.Perimeter.AppManagement,
                    $@"{appId}/microsoft.graph.win32LobApp/contentVersions/{contentVersionId}/Files/{contentFileId}/commit"),
                json);
            return WaitAzureProcess(
                $@"{appId}/microsoft.graph.win32LobApp/contentVersions/{contentVersionId}/Files/{contentFileId}",
                MobileAppContentFile.mobileAppContentFileUploadState.CommitFileSuccess,
                MobileAppContentFile.mobileAppContentFileUploadState.CommitFilePending
            );
        }

        /// <summary>
        /// Reads the app's assignments in one request; no NextLink is followed.
        /// </summary>
        public MobileAppAssignmentCollection GetAssignmentCollection(string appId)
        {
            Logger.Write($"Getting assignments for AppId: {appId}");
            IntuneProxy.RenewAuthorizationHeader();
            return JsonConvert.DeserializeObject<MobileAppAssignmentCollection>(
                IntuneProxy.GetFromIntune(UrlFact.GetUrl(UrlFactory.Perimeter.AppManagement, $"{appId}/assignments"),
                    CyraTia.IntuneProxy.ConsistencyLevel.Default), _jsonSettings);
        }

        /// <summary>
        /// Async form of the single assignment read, with the same URL and no paging.
        /// </summary>
        public async Task<MobileAppAssignmentCollection> GetAssignmentCollectionAsync(string appId)
        {
            Logger.Write($"Getting assignments for AppId: {appId}");
            await IntuneProxy.RenewAuthorizationHeaderAsync().ConfigureAwait(false);
            return JsonConvert.DeserializeObject<MobileAppAssignmentCollection>(
                await IntuneProxy
                    .GetFromIntuneAsync(
                        UrlFact.GetUrl(UrlFactory.Perimeter.AppManagement, $"{appId}/assignments"))
                    .ConfigureAwait(false), _jsonSettings);
        }

        /// <summary>
        /// Runs the assignment's Clean method before serializing, then POSTs it to the app's
        /// assignments. It returns the service's reply, which carries the new assignment id. No
        /// header renewal happens here, so it depends on an earlier renewal by the caller.
        /// </summary>
        public MobileAppAssignment AddAssignment(string appId, MobileAppAssignment assignment)
        {
            assignment.Clean();
            var json = JsonConvert.SerializeObject(assignment, _jsonSettings);
            var url = UrlFact.GetUrl(UrlFactory.Perimeter.AppManagement, $"{appId}/assignments");

            return JsonConvert.DeserializeObject<MobileAppAssignment>(IntuneProxy.Post(url, json), _jsonSettings);
        }

        /// <summary>
        /// Adds assignments one at a time, pausing two seconds before each. A failure on one is
        /// logged at error level and the rest continue. The returned list holds the input
        /// assignment objects with groupName filled in, not the service's replies.
        /// </summary>
        public List<MobileAppAssignment> AddAssignment(string appId, MobileAppAssignmentCollection assignments)
        {
            Logger.Write($"{assignments.Items.Count} assignments to add…");
            var results = new List<MobileAppAssignment>();

            foreach (var assignment in assignments.Items)
            {
                Thread.Sleep(2000);
                try
                {
                    var value = AddAssignment(appId, assignment);
                    // The group name is looked up only after the POST succeeded. For targets
                    // without a group id, the target's odata type is passed as the fallback name.
                    var groupName = GetGroupName(assignment.target.groupId, assignment.target.odataType);
                    assignment.target.groupName = groupName;
                    results.Add(assignment);
                    Logger.Write($"Assignment {value.id} created with intent: {value.intent} for group: {groupName}");
                }
                catch (Exception e)
                {
                    Logger.Write($"An error occurred while adding an assignment: {e.Message}", Logger.Severity.Errors);
                }
            }

            return results;
        }

        /// <summary>
        /// Reads the source app's assignments and POSTs each one, serialized as it was read, to the
        /// target app, pausing two seconds after each success. Failed copies are logged and
        /// skipped. The returned list holds the successfully posted source objects with groupName
        /// set.
        /// </summary>
        public List<MobileAppAssignment> CopyAssignments(string sourceAppId, string targetAppId)
        {
            var sourceAssignments = GetAssignmentCollection(sourceAppId).Items;

            var newAssignmentList = new List<MobileAppAssignment>();
            // The plural is used only for counts above one, so zero and one both read "group.".
            Logger.Write(
                $"The previous release of the app is assigned to {sourceAssignments.Count} group{(sourceAssignments.Count > 1 ? "s." : ".")}");

            foreach (var assignment in sourceAssignments)
            {
                var json = JsonConvert.SerializeObject(assignment, _jsonSettings);

                try
                {
                    var groupName = GetGroupName(assignment.target.groupId, assignment.target.odataType);
                    Logger.Write($"Assigning new application to group: '{groupName}' with intent: {assignment.intent}.");
                    IntuneProxy.Post(
                        UrlFact.GetUrl(UrlFactory.Perimeter.AppManagement, $"{targetAppId}/assignments"), json);
                    assignment.target.groupName = groupName;
                    newAssignmentList.Add(assignment);
                    Thread.Sleep(2000);
                }
                catch (Exception e)
                {
                    Logger.Write($"An error occurred while assigning the new application to a group: {e.Message}", Logger.Severity.Errors);
                }
            }
            return newAssignmentList;
        }


        /// <summary>
        ///     Removes the current assigments and recreates the target assignment configuration.
        /// </summary>
        /// <remarks>
        ///     Please note that App Protection Policy and Configuration Policy must be removed from the old version and added
        ///     manually to the new version.
        ///     Please note that there is a possible timing issue between deleting and creating policy assignment that can create
        ///     null reference exceptions or other similar errors in Intune.
        ///     We have jsut noticed this while running a full auto-update on too many apps in too short time span.
        /// </remarks>
        /// <param name="appId"></param>
        /// <param name="currentAssignments"></param>
        /// <param name="desiredAssignments"></param>
        public void UpdateAssignments(string appId, List<MobileAppAssignment> currentAssignments,
            List<MobileAppAssignment> desiredAssignments)
        {
            // Deletes every current assignment by id, waits five seconds, then adds each desired
            // one. An exception from either loop reaches the caller, and the deletes or adds
            // already done stay in place.
            foreach (var assignment in currentAssignments)
            {
                DeleteAssignment(appId, assignment.id);
            }

            Thread.Sleep(5000);

            foreach (var targetAssignment in desiredAssignments)
            {
                AddAssignment(appId, targetAssignment);
            }
        }

        /// <summary>
        /// Changes one assignment's settings without deleting it, and only when current and desired
        /// target the same group. It reloads all of the app's assignments, edits the matching entry
        /// in that fresh list, and posts the whole list to the app's assign action, so the other
        /// assignments are sent again unchanged. Null desired settings clear the settings;
        /// otherwise notifications, restart settings and delivery priority are copied. Errors are
        /// logged, not thrown.
        /// </summary>
        public void UpdateAssignmentInPlace(string appId, MobileAppAssignment currentAssignment,
            MobileAppAssignment desiredAssignmentSettings)
        {
            if(currentAssignment.target.groupId == desiredAssignmentSettings.target.groupId)
            {
                Logger.Write($"Updating assignment settings [AppId: {appId}] [AssignmentId: {currentAssignment.id}]");
                try
                {
                    var assignmentCollection = GetAssignmentCollection(appId);
                    var targetAssignment =
                        assignmentCollection.Items.FirstOrDefault(a => a.id == currentAssignment.id);

                    // An assignment id that is no longer on the app ends the method after an error
                    // log, before any request that changes data.
                    if(targetAssignment == null)
                    {
                        Logger.Write(
                            $"Unable to identify an existing assignment to update with assignmentId {currentAssignment.id} - no changes will be made",
                            Logger.Severity.Errors);
                        return;
                    }

                    if(desiredAssignmentSettings.settings == null)
                    {
                        targetAssignment.settings = null;
                    }
                    else
                    {
                        // Install-time settings are copied only when the existing assignment has
                        // none; existing install-time settings are kept as they are.
                        if (targetAssignment.settings.installTimeSettings == null
                            && desiredAssignmentSettings.settings.installTimeSettings != null)
                        {
                            desiredAssignmentSettings.settings.installTimeSettings.SetToFixeDate();
                            // The desired installTimeSettings instance itself is assigned, so
                            // afterwards the target and the caller's object share it.
                            targetAssignment.settings.installTimeSettings =
                                desiredAssignmentSettings.settings.installTimeSettings;
                        }

                        targetAssignment.settings.notifications = desiredAssignmentSettings.settings.notifications;
                        targetAssignment.settings.restartSettings = desiredAssignmentSettings.settings.restartSettings;
                        targetAssignment.settings.deliveryOptimizationPriority = desiredAssignmentSettings.settings.deliveryOptimizationPriority;
                    }

                    // The anonymous object produces a body of the form {"mobileAppAssignments":
                    // [...]} with the edited entry among the unchanged ones.
                    var jsonPayLoad = new { mobileAppAssignments = assignmentCollection.Items };
                    var serializedPayload =
                        JsonConvert.SerializeObject(jsonPayLoad, _jsonSettings);

                    Logger.Write(serializedPayload.ToString(), Logger.Severity.Debug);

                    IntuneProxy.PostToIntuneAsync(
                        UrlFact.GetUrl(UrlFactory.Perimeter.AppManagement, $"{appId}/assign"), serializedPayload);

                }
                catch (Exception e)
                {
                    Logger.Write($"An error occurred while updating the assignment settings: {e.Message}", Logger.Severity.Errors);

                }
            }
            else
            {
                Logger.Write("It is not possible to update an assignment in place for mismatched groupId", Logger.Severity.Warning);
            }
        }

        /// <summary>
        /// Removes every assignment of the app one at a time, logging the group name and intent
        /// first and pausing two seconds after each delete. A failure on one assignment is logged
        /// and the loop moves on; a failure to read the list is logged and nothing is deleted.
        /// </summary>
        public void DeleteAssignment(string appId)
        {
            try
            {
                var assignments = GetAssignmentCollection(appId).Items;
                Logger.Write($"{assignments.Count} assignments to delete.");
                foreach (var assignment in assignments)
                {
                    try
                    {
                        var groupName = GetGroupName(assignment.target.groupId, assignment.target.odataType);
                        Logger.Write($"Deleting assignment for: '{groupName}' with intent: {assignment.intent}.");

                        DeleteAssignment(appId, assignment.id);

                    Thread.Sleep(2000);
                }
                    catch (Exception e)
                {
                        Logger.Write($"An error occurred while deleting an assignment: {e.Message}", Logger.Severity.Errors);
                    }
                }
            }
            catch (Exception e)
            {
                Logger.Write($"An error occurred while deleting the assignments: {e.Message}", Logger.Severity.Errors);
            }
        }

        /// <summary>
        /// Single DELETE by assignment id, with no renewal, logging or error handling, so
        /// exceptions reach the caller.
        /// </summary>
        public void DeleteAssignment(string appId, string assignmentId)
        {
            IntuneProxy.DeleteFromIntune(UrlFact.GetUrl(UrlFactory.Perimeter.AppManagement,
                $"{appId}/assignments/{assignmentId}"));
        }

        /// <summary>
        /// Replaces one assignment by deleting it and adding the desired one, only when both target
        /// the same group id; a mismatch is logged at error level and nothing changes. Exceptions
        /// are logged, so if the add fails after the delete succeeded, the app is left without that
        /// assignment.
        /// </summary>
        public void RecreateAssignment(string applicationId, MobileAppAssignment currentAssignment,
            MobileAppAssignment desiredAssignmentSettings)
        {
            try
            {
                if (currentAssignment.target.groupId == desiredAssignmentSettings.target.groupId)
                {
                    Logger.Write(
                        $"Removing existing assignment [AssignmentId: {currentAssignment.id}]");
                    DeleteAssignment(applicationId, currentAssignment.id);

                    // The group name is looked up before the add and is used only in the log line.
                    var groupName = GetGroupName(desiredAssignmentSettings.target.groupId,
                        desiredAssignmentSettings.target.odataType);
                    var value = AddAssignment(applicationId, desiredAssignmentSettings);
                    Logger.Write($"Assignment {value.id} created with intent: {value.intent} for group: {groupName}");
                }
                else
                {
                    Logger.Write(
                        $"The group id provided for assignment recreation do not match: [CurrentAssignmentGroupId: {currentAssignment.target.groupId}] [DesiredAssignmentGroupId: {desiredAssignmentSettings.target.groupId}]",
                        Logger.Severity.Errors);
                }
            }
            catch (Exception e)
            {
                Logger.WriteException("while recreating an assignment", e);
            }
        }

        public string GetGroupName(string groupId) => GetGroupName(groupId, string.Empty);

        /// <summary>
        /// Resolves a display name for an assignment target. With no groupId and a non-empty
        /// defaultName, defaultName is treated as the target's odata type: the all-devices and
        /// all-licensed-users targets map to readable labels, and any other value is returned
        /// unchanged. Otherwise the group is fetched by id, and if that throws, the error is logged
        /// and the fallback below is returned. A null groupId with an empty defaultName skips the
        /// switch and still goes to the lookup.
        /// </summary>
        public string GetGroupName(string groupId, string defaultName)
        {
            if (string.IsNullOrEmpty(groupId))
            {
                if (!string.IsNullOrEmpty(defaultName))
                    switch (defaultName)
                    {
                        case "#microsoft.graph.allDevicesAssignmentTarget":
                            return "All\u202FDevices";
                        case "#microsoft.graph.allLicensedUsersAssignmentTarget":
                            return "All\u202FLicensed\u202FUsers";
                        default:
                            return defaultName;
                    }
            }

            try
            {
                return JsonConvert.DeserializeObject<AzureGroup>(
                    IntuneProxy.GetFromIntune(UrlFact.GetUrl(UrlFactory.Perimeter.Groups, groupId),
                        CyraTia.IntuneProxy.ConsistencyLevel.Default), _jsonSettings).displayName;
            }
            catch (Exception e)
            {
                Logger.WriteException("while getting the entra group based on the groupId of " + groupId, e);
            }

            // defaultName takes precedence over groupId. The one-argument overload passes
            // string.Empty, so its fallback is always the empty string, never the id.
            return defaultName ?? groupId ?? string.Empty;
        }

        public async Task<string> GetGroupNameAsync(string groupId) => await GetGroupNameAsync(groupId, string.Empty).ConfigureAwait(false);

        /// <summary>
        /// Async counterpart with the same flow. The all-licensed-users label differs from the
        /// synchronous one, and a lookup error logs only its message at error level.
        /// </summary>
        public async Task<string> GetGroupNameAsync(string groupId, string defaultName)
        {
            if(string.IsNullOrEmpty(groupId))
            {
                if(!string.IsNullOrEmpty(defaultName))
                    switch(defaultName)
                    {
                        case "#microsoft.graph.allDevicesAssignmentTarget":
                            return @"All Devices";
                        case "#microsoft.graph.allLicensedUsersAssignmentTarget":
                            return @"All Users";
                        default:
                            return defaultName;
                    }
            }

            try
            {
                return JsonConvert.DeserializeObject<AzureGroup>(
                    await IntuneProxy.GetFromIntuneAsync(UrlFact.GetUrl(UrlFactory.Perimeter.Groups, groupId))
                        .ConfigureAwait(false), _jsonSettings).displayName;
            }
            catch(Exception e)
            {
                Logger.Write(e.Message, Logger.Severity.Errors);
            }

            return defaultName ?? groupId ?? string.Empty;
        }

        /// <summary>
        /// Searches groups by display name with up to 999 results in a single page. A Contains
        /// search is sent with Eventual consistency; every other operator keeps Default.
        /// </summary>
        public AzureGroupCollection SearchSecurityGroup(string partOfTheName,
            RequestFilter.FilterDisplayName.Operator stringOperator)
        {
            var level = CyraTia.IntuneProxy.ConsistencyLevel.Default;

            if (stringOperator == RequestFilter.FilterDisplayName.Operator.Contains)
            {
                level = CyraTia.IntuneProxy.ConsistencyLevel.Eventual;
            }

            return GetAzureSecurityGroupCollection(
                $"{UrlFact.GetUrl(UrlFactory.Perimeter.Groups, string.Empty)}?{new RequestFilter.FilterDisplayName(partOfTheName, stringOperator)}&{new RequestFilter.Top(999)}",
                level);
        }

        public AzureGroupCollection GetSecurityGroupCollection()
        {
            return GetAzureSecurityGroupCollection(
                $"{UrlFact.GetUrl(UrlFactory.Perimeter.Groups, string.Empty)}?{new RequestFilter.Top(999)}");
        }

        /// <summary>
        /// Takes the NextLink of an earlier page, so callers page through groups themselves.
        /// </summary>
        public AzureGroupCollection GetSecurityGroupCollection(string nextLink)
        {
            return GetAzureSecurityGroupCollection(nextLink);
        }

        private AzureGroupCollection GetAzureSecurityGroupCollection(string url,
            IntuneProxy.ConsistencyLevel level = CyraTia.IntuneProxy.ConsistencyLevel.Default)
        {
            return JsonConvert.DeserializeObject<AzureGroupCollection>(IntuneProxy.GetFromIntune(url, level),
                _jsonSettings);
        }

        /// <summary>
        /// POSTs the serialized group and returns the service's reply, which includes the new
        /// group's id.
        /// </summary>
        public AzureGroup CreateSecurityGroup(AzureGroup group)
        {
            var json = JsonConvert.SerializeObject(group, _jsonSettings);
            return JsonConvert.DeserializeObject<AzureGroup>(
                IntuneProxy.Post(UrlFact.GetUrl(UrlFactory.Perimeter.Groups, string.Empty), json), _jsonSettings);
        }

        /// <summary>
        /// Reads up to 999 members in one request and deserializes them with
        /// AzureDirectoryObjectDeserializer instead of _jsonSettings, so the shared null and
        /// default handling does not apply. The $top query is part of the segment passed to
        /// UrlFact.
        /// </summary>
        public List<AzureDirectoryObject> GetGroupMembers(string groupId)
        {
            return JsonConvert.DeserializeObject<List<AzureDirectoryObject>>(
                IntuneProxy.GetFromIntune(
                    UrlFact.GetUrl(UrlFactory.Perimeter.Groups,
                        $"{groupId}/members?{new RequestFilter.Top(999)}"),
                    CyraTia.IntuneProxy.ConsistencyLevel.Default),
                new AzureDirectoryObjectDeserializer());
        }

        /// <summary>
        ///     Retrieves a list of filters by displayName.
        /// </summary>
        /// <param name="partOfTheName"></param>
        /// <param name="stringOperator"></param>
        /// <returns></returns>
        public AzureFilterObjectCollection SearchFilterGroup(string partOfTheName,
            RequestFilter.FilterDisplayName.Operator stringOperator)
        {
            // Same shape as SearchSecurityGroup, against the filters URL: a Contains search
            // switches to Eventual consistency, and results are capped at 999 in one page.
            var level = CyraTia.IntuneProxy.ConsistencyLevel.Default;

            if (stringOperator == RequestFilter.FilterDisplayName.Operator.Contains)
            {
                level = CyraTia.IntuneProxy.ConsistencyLevel.Eventual;
            }

            return GetAzureFilterCollection(
                $"{UrlFact.GetUrl(UrlFactory.Perimeter.Filters, string.Empty)}?{new RequestFilter.FilterDisplayName(partOfTheName, stringOperator)}&{new RequestFilter.Top(999)}",
                level);
        }

        /// <summary>
        ///     Retrieves a list of filters that target Windows Devices Only.
        /// </summary>
        /// <returns></returns>
        public AzureFilterObjectCollection GetFilterCollection()
        {
            // RequestFilterBuilder combines a 999 page size with a platform filter limited to
            // windows10AndLater, and Build turns both into the query string.
            var filter = new RequestFilterBuilder().AddFilter(new RequestFilter.Top(999))
                .AddFilter(
                    new RequestFilter.FilterPlatform(
                        new List<AzureFilterObject.DevicePlatformType>
                        {
                            AzureFilterObject.DevicePlatformType.windows10AndLater
                        }));
            return GetAzureFilterCollection(
                $"{UrlFact.GetUrl(UrlFactory.Perimeter.Filters, string.Empty)}?{filter.Build()}");
        }

        /// <summary>
        /// Takes the NextLink of an earlier page, so callers page through filters themselves.
        /// </summary>
        public AzureFilterObjectCollection GetFilterCollection(string nextLink)
        {
            return GetAzureFilterCollection(nextLink);
        }

        public AzureFilterObject GetFilterById(string filterId)
        {
            // A null URL from UrlFactory becomes an empty string and is passed to the proxy as it
            // is.
            return GetAzureFilterById(UrlFact.GetUrl(UrlFactory.Perimeter.Filters, filterId) ?? "");
        }

        private AzureFilterObjectCollection GetAzureFilterCollection(string url,
            IntuneProxy.ConsistencyLevel level = CyraTia.IntuneProxy.ConsistencyLevel.Default)
        {
            Logger.Write($"Getting Azure filter collection from: {url}", Logger.Severity.Debug);
            return JsonConvert.DeserializeObject<AzureFilterObjectCollection>(
                IntuneProxy.GetFromIntune(url, level),
                _jsonSettings);
        }

        private AzureFilterObject GetAzureFilterById(string url,
            IntuneProxy.ConsistencyLevel level = CyraTia.IntuneProxy.ConsistencyLevel.Default)
        {
            return JsonConvert.DeserializeObject<AzureFilterObject>(
                IntuneProxy.GetFromIntune(url, level),
                _jsonSettings);
        }

        /// <summary>
        /// Synchronous read through GetApplicationById, which blocks on the async fetch.
        /// </summary>
        public string GetNotes(string appId)
        {
            return GetApplicationById(appId).notes;
        }

        /// <summary>
        ///     Assign an application to a category.
        /// </summary>
        /// <param name="appId"></param>
        /// <param name="categoryId"></param>
        public void AssignAppCategory(string appId, string categoryId)
        {
            // Links the app to a category by id. Both ids must be non-null; an existing link is
            // found by reading the app's categories and is then skipped. A new link is made by
            // POSTing an @odata.id reference to the category onto the app's categories $ref
            // endpoint. The reference always uses the beta Graph path, whatever base UrlFactory
            // uses.
            if (appId == null)
            {
                throw new ArgumentNullException(nameof(appId));
            }

            if (categoryId == null)
            {
                throw new ArgumentNullException(nameof(categoryId));
            }

            // This check costs one extra request on every call; the overload that takes a
            // MobileAppCategory can skip it.
            if (IsAppCategoryAssigned(categoryId, appId))
            {
                Logger.Write("[" + categoryId + "] " + Resources.Debug_CategoryAlreadyAssigned + " [" + appId + "]", Logger.Severity.Debug);
                return;
            }

            Logger.Write(Resources.Info_AssigningCategory + " [" + categoryId + "] to [" + appId + "]");
            var json = "{\"@odata.id\":\"https://graph.microsoft.com/beta/deviceAppManagement/mobileAppCategories/" + categoryId + "\"}";
            IntuneProxy.RenewAuthorizationHeader();

            var url = UrlFact.GetUrl(UrlFactory.Perimeter.Categories, appId) + "/$ref";

            IntuneProxy.Post(url, json);
        }

        /// <summary>
        ///     Assign an application to a category.
        /// </summary>
        /// <param name="appId"></param>
        /// <param name="category"></param>
        /// <param name="checkIfAlreadyAssigned"></param>
        public void AssignAppCategory(string appId, MobileAppCategory category, bool checkIfAlreadyAssigned)
        {
            // Same reference POST, using category.id. The already-assigned check runs only when
            // checkIfAlreadyAssigned is true, so with false the POST is sent even for a category
            // that is already linked.
            if (appId == null)
            {
                throw new ArgumentNullException(nameof(appId));
            }

            if (category == null)
            {
                throw new ArgumentNullException(nameof(category));
            }

            if (checkIfAlreadyAssigned && IsAppCategoryAssigned(category, appId))
            {
                Logger.Write("[" + category.displayName + "] " + Resources.Debug_CategoryAlreadyAssigned + " " + appId, Logger.Severity.Debug);
                return;
            }

            Logger.Write(Resources.Info_AssigningCategory + " [" + category.displayName + "] to [" + appId + "]");
            var json = "{\"@odata.id\":\"https://graph.microsoft.com/beta/deviceAppManagement/mobileAppCategories/" + category.id + "\"}";
            IntuneProxy.RenewAuthorizationHeader();

            var url = UrlFact.GetUrl(UrlFactory.Perimeter.Categories, appId) + "/$ref";

            IntuneProxy.Post(url, json);
        }

        /// <summary>
        /// Assigns each source category to the destination app and collects every category whose
        /// assignment did not throw, including those skipped as already assigned. The outer catch
        /// covers a failure while reading sourceCategories.Items itself.
        /// </summary>
        public List<MobileAppCategory> CopyAppCategories(MobileAppCategoryCollection sourceCategories,
            string destinationAppId, bool checkIfAlreadyAssigned)
        {
            var list = new List<MobileAppCategory>();
            Logger.Write("Copying Categories to [" + destinationAppId + "]");
            try
            {
                foreach (var mobileAppCategory in sourceCategories.Items)
                {
                    try
                    {
                        AssignAppCategory(destinationAppId, mobileAppCategory, checkIfAlreadyAssigned);
                        list.Add(mobileAppCategory);
                    }
                    catch (Exception e)
                    {
                        Logger.WriteException("while copying a category from one App to another", e);
                    }
                }
            }
            catch (Exception e)
            {
                Logger.WriteException("while copying Intune categories from one App to another", e);
            }

            return list;
        }

        /// <summary>
        ///     Create a category.
        /// </summary>
        /// <param name="categoryName"></param>
        /// <returns></returns>
        public MobileAppCategory CreateAppCategory(string categoryName)
        {
            // Rejects null or empty names but lets whitespace-only names through, while the async
            // overload rejects whitespace as well.
            if (string.IsNullOrEmpty(categoryName))
            {
                throw new ArgumentException();
            }

            return CreateAppCategory(new MobileAppCategory { displayName = categoryName });
        }

        /// <summary>
        ///     Create a category.
        /// </summary>
        /// <param name="categoryName"></param>
        /// <returns></returns>
        public async Task<MobileAppCategory> CreateAppCategoryAsync(string categoryName)
        {
            if (string.IsNullOrWhiteSpace(categoryName))
            {
                throw new ArgumentException("The parameter cannot be null, empty or whitespace.", nameof(categoryName));
            }

            return await CreateAppCategoryAsync(new MobileAppCategory { displayName = categoryName }).ConfigureAwait(false);
        }

        /// <summary>
        ///     Create a category.
        /// </summary>
        /// <param name="category"></param>
        /// <returns></returns>
        public MobileAppCategory CreateAppCategory(MobileAppCategory category)
        {
            // POSTs the category, waits two seconds, then reloads the cached tenant category list
            // so AppCategories includes the new entry. The returned value is the service's reply
            // with its id.
            if (category == null)
            {
                throw new ArgumentNullException(nameof(category));
            }

            Logger.Write(Resources.Info_CreatingNewAppCategory + " [" + category.displayName + "]");
            var json = JsonConvert.SerializeObject(category, _jsonSettings);
            IntuneProxy.RenewAuthorizationHeader();
            var result = JsonConvert.DeserializeObject<MobileAppCategory>(
                IntuneProxy.Post(UrlFact.GetUrl(UrlFactory.Perimeter.Categories, string.Empty), json),
                _jsonSettings);
            Thread.Sleep(2000);
            RefreshAppCategories();
            return result;
        }

        /// <summary>
        ///     Create a category.
        /// </summary>
        /// <param name="category"></param>
        /// <returns></returns>
        public async Task<MobileAppCategory> CreateAppCategoryAsync(MobileAppCategory category)
        {
            // Async path: POSTs through PostToIntuneAsync, reads the reply body as the new
            // category, waits two seconds without blocking a thread, then reloads the category
            // cache.
            if (category == null)
            {
                throw new ArgumentNullException(nameof(category));
            }

            Logger.Write(Resources.Info_CreatingNewAppCategory + " [" + category.displayName + "]");
            var jsonContent = JsonConvert.SerializeObject(category, _jsonSettings);

            await IntuneProxy.RenewAuthorizationHeaderAsync().ConfigureAwait(false);

            var httpResponseMessage = await IntuneProxy.PostToIntuneAsync(
                                                  UrlFact.GetUrl(UrlFactory.Perimeter.Categories, string.Empty),
                                                  jsonContent)
                .ConfigureAwait(false);

            var newCategory = JsonConvert.DeserializeObject<MobileAppCategory>(
                await httpResponseMessage.Content.ReadAsStringAsync().ConfigureAwait(false), _jsonSettings);

            await Task.Delay(2000);
            await RefreshAppCategoriesAsync().ConfigureAwait(false);
            return newCategory;
        }

        /// <summary>
        ///     Delete a category.
        /// </summary>
        /// <param name="categoryId"></param>
        public void DeleteAppCategory(string categoryId)
        {
            // Deletes by id appended to the categories URL, waits two seconds, then reloads the
            // cache so later name lookups no longer find the deleted entry.
            if (categoryId == null)
            {
                throw new ArgumentNullException(nameof(categoryId));
            }

            Logger.Write(Resources.Info_DeletingAppCategory + " " + categoryId);
            IntuneProxy.RenewAuthorizationHeader();

            IntuneProxy.DeleteFromIntune(UrlFact.GetUrl(UrlFactory.Perimeter.Categories, string.Empty) + "/" +
                                         categoryId);
            Thread.Sleep(2000);
            RefreshAppCategories();
        }

        /// <summary>
        ///     Get a category by its name.
        /// </summary>
        /// <param name="categoryName"></param>
        /// <param name="createIfMissing"></param>
        /// <returns></returns>
        private MobileAppCategory GetAppCategoryByName(string categoryName, bool createIfMissing)
        {
            // Searches the cached tenant categories by display name, ignoring case under the
            // current culture as string.Compare with ignoreCase does, and returns the first match.
            // On a miss it creates the category when createIfMissing is set, which also reloads
            // the cache; otherwise it throws ArgumentOutOfRangeException naming the category.
            if (categoryName == null)
            {
                throw new ArgumentNullException(nameof(categoryName));
            }

            foreach (var appCategory in AppCategories.Items)
            {
                if (string.Compare(appCategory.displayName, categoryName, true) == 0)
                {
                    return appCategory;
                }
            }

            if (createIfMissing)
            {
                return CreateAppCategory(new MobileAppCategory { displayName = categoryName });
            }

            throw new ArgumentOutOfRangeException(nameof(categoryName), Resources.Err_CannotFindCategoryByName + " " + categoryName);
        }

        /// <summary>
        ///     Get the collection of device categories.
        /// </summary>
        /// <returns></returns>
        private MobileAppCategoryCollection GetAppCategories()
        {
            // Reads all tenant categories in a single request; this is what fills the
            // AppCategories cache.
            IntuneProxy.RenewAuthorizationHeader();
            return JsonConvert.DeserializeObject<MobileAppCategoryCollection>(
                IntuneProxy.GetFromIntune(UrlFact.GetUrl(UrlFactory.Perimeter.Categories, string.Empty),
                    CyraTia.IntuneProxy.ConsistencyLevel.Default), _jsonSettings);
        }

        /// <summary>
        ///     Get the collection of device categories assigned to the application.
        /// </summary>
        /// <param name="appId"></param>
        /// <returns></returns>
        public MobileAppCategoryCollection GetAppCategories(string appId)
        {
            // Returns the categories linked to one app, using the Categories URL with the app id
            // as its parameter.
            if (appId == null)
            {
                throw new ArgumentNullException(nameof(appId));
            }

            IntuneProxy.RenewAuthorizationHeader();
            return JsonConvert.DeserializeObject<MobileAppCategoryCollection>(
                IntuneProxy.GetFromIntune(UrlFact.GetUrl(UrlFactory.Perimeter.Categories, appId),
                    CyraTia.IntuneProxy.ConsistencyLevel.Default), _jsonSettings);
        }

        /// <summary>
        ///     Tests if the application is the specified category.
        /// </summary>
        /// <param name="category"></param>
        /// <param name="appId"></param>
        /// <returns></returns>
        public bool IsAppCategoryAssigned(MobileAppCategory category, string appId)
        {
            Logger.Write(Resources.Debug_CheckingIsCategoryIsAssigned + " [" + category.displayName + "] [" + appId + "]", Logger.Severity.Debug);
            return IsAppCategoryAssigned(category.id, appId);
        }

        /// <summary>
        ///     Tests if the application is the specified category.
        /// </summary>
        /// <param name="categoryId"></param>
        /// <param name="appId"></param>
        /// <returns></returns>
        public bool IsAppCategoryAssigned(string categoryId, string appId)
        {
            // Fetches the app's categories on every call and compares ids ignoring case. An app
            // with no categories gives false.
            foreach (var appCategory in GetAppCategories(appId).Items)
            {
                if (string.Compare(appCategory.id, categoryId, true) == 0)
                {
                    return true;
                }
            }

            return false;
        }

        public void RefreshAppCategories()
        {
            // Replaces the cache object rather than updating it, so a collection taken from
            // AppCategories earlier keeps the old entries.
            _appCategories = GetAppCategories();
        }

        public async Task RefreshAppCategoriesAsync()
        {
            _appCategories = await GetAppCategoriesAsync().ConfigureAwait(false);
        }

        /// <summary>
        ///     Get the collection of device categories.
        /// </summary>
        /// <returns></returns>
        private async Task<MobileAppCategoryCollection> GetAppCategoriesAsync()
        {
            await IntuneProxy.RenewAuthorizationHeaderAsync().ConfigureAwait(false);
            return JsonConvert.DeserializeObject<MobileAppCategoryCollection>(
                await IntuneProxy.GetFromIntuneAsync(UrlFact.GetUrl(UrlFactory.Perimeter.Categories, string.Empty))
                    .ConfigureAwait(false), _jsonSettings);
        }

        /// <summary>
        ///     Remove the application from the specified category.
        /// </summary>
        /// <param name="appId"></param>
        /// <param name="category"></param>
        public void UnassignAppCategory(string appId, MobileAppCategory category)
        {
            // Acts only when the category is currently linked. The DELETE goes to the $ref of that
            // category under the app's categories.
            if (appId == null)
            {
                throw new ArgumentNullException(nameof(appId));
            }

            if (category == null)
            {
                throw new ArgumentNullException(nameof(category));
            }

            if (!IsAppCategoryAssigned(category, appId))
            {
                Logger.Write("[" + category.displayName + "] " + Resources.Debug_CategoryNotAssigned + " " + appId, Logger.Severity.Debug);
                return;
            }

            Logger.Write("[" + category.displayName + "] " + Resources.Info_UnassigningCategory + " " + appId);
            IntuneProxy.RenewAuthorizationHeader();
            var url = UrlFact.GetUrl(UrlFactory.Perimeter.Categories, appId) + "/" + category.id + "/$ref";
            IntuneProxy.DeleteFromIntune(url);
        }

        /// <summary>
        /// Batch read of each app's id and expanded categories, one GET per app, run in parallel
        /// like the other batch readers. GetSummary turns each batch's responses into
        /// MobileAppCategoryCollection entries that are added to one list.
        /// </summary>
        public async Task<List<MobileAppCategoryCollection>> GetAppCategoriesAsync(
            List<Win32LoBApp> applicationList)
        {
            Logger.Write($"Retrieving App categories for {applicationList.Count} applications.", Logger.Severity.Debug);
            await IntuneProxy.RenewAuthorizationHeaderAsync().ConfigureAwait(false);
            var requests = new List<Tuple<string, string>>();

            foreach (var app in applicationList)
            {
                requests.Add(new Tuple<string, string>("GET",
                    $"/deviceAppManagement/mobileApps/{app.id}?$expand=categories&$select=id,categories"));
            }


            var batchCollection = GraphBatchCollection.Create(requests);

            var result = new List<MobileAppCategoryCollection>();

            await batchCollection.ParallelForEachAsync(async (batch) =>
            {
                await Task.Run(async () =>
                {
                    var content = new StringContent(JsonConvert.SerializeObject(batch, _jsonSettings), Encoding.UTF8,
                        "application/json");

                    //Json Output with results. 
                    var response = JsonConvert
                        .DeserializeObject<GraphBatchResponseCollection<AppCategoriesResponse, MobileAppCategoryCollection
                        >>(await IntuneProxy.PostBatchToAzureAsync(content).ConfigureAwait(false), _jsonSettings);

                    result.AddRange(response.GetSummary());
                }).ConfigureAwait(false);
            }, Environment.ProcessorCount).ConfigureAwait(false);

            Logger.Write($"{result.Count} App category collections retrieved.", Logger.Severity.Debug);

            return result;
        }

        /// <summary>
        /// Pages through all role scope tags and keeps those with a non-blank id.
        /// RefreshRoleScopeTagsAsync stores this result in the cache.
        /// </summary>
        public async Task<List<RoleScopeTag>> GetRoleScopeTagsAsync()
        {
            var nextLink = string.Empty;
            await IntuneProxy.RenewAuthorizationHeaderAsync().ConfigureAwait(false);
            Logger.Write(Resources.Info_LoadingRoleScopeTags);

            List<RoleScopeTag> roleScopeTags = new List<RoleScopeTag>();
            
            RoleScopeTagCollection page =
                await GetRoleScopeTagCollectionAsync(
                    UrlFact.GetUrl(UrlFactory.Perimeter.RoleScopeTag, string.Empty) ?? "")
                    .ConfigureAwait(false);
            foreach (var roleScopeTag in page.Items)
            {
                if (string.IsNullOrWhiteSpace(roleScopeTag.id) == false)
                {
                    roleScopeTags.Add(roleScopeTag);
                }
            }

            nextLink = page.NextLink;
            while (!string.IsNullOrWhiteSpace(nextLink))
            {
                page = await GetRoleScopeTagCollectionAsync(page.NextLink).ConfigureAwait(false);
                nextLink = page.NextLink;
                foreach (var app in page.Items)
                {
                    if (string.IsNullOrWhiteSpace(app.id) == false)
                    {
                        roleScopeTags.Add(app);
                    }
                }
            }

            return roleScopeTags;
        }

        private async Task<RoleScopeTagCollection>
            GetRoleScopeTagCollectionAsync(string url) =>
            JsonConvert.DeserializeObject<RoleScopeTagCollection>(
                await IntuneProxy.GetFromIntuneAsync(url).ConfigureAwait(false), _jsonSettings);

        /// <summary>
        /// Renews the header, optionally reloads the tenant tag cache, fetches the app, then
        /// returns the collection read from the RoleScopeTag URL built with the app id.
        /// </summary>
        public async Task<RoleScopeTagCollection> GetRoleScopeTagsAsync(string appId,
            bool refreshRoleScopeTags = false)
        {
            if (appId == null)
            {
                throw new ArgumentNullException(nameof(appId));
            }

            await IntuneProxy.RenewAuthorizationHeaderAsync().ConfigureAwait(false);
            if (refreshRoleScopeTags)
            {
                await RefreshRoleScopeTagsAsync().ConfigureAwait(false);
            }

            // The fetch starts here and is awaited only after the tag id list is built, so the
            // request runs while that list is made.
            var getTargetAppTask = GetApplicationByIdAsync(appId).ConfigureAwait(false);

            var orderedRoleScopeTagIds = RoleScopeTags.Select(scope => scope.id).ToList();
            var targetApp = await getTargetAppTask;
            orderedRoleScopeTagIds.Intersect(targetApp.roleScopeTagIds).ToList();

            return JsonConvert.DeserializeObject<RoleScopeTagCollection>(
                await IntuneProxy.GetFromIntuneAsync(UrlFact.GetUrl(UrlFactory.Perimeter.RoleScopeTag, appId))
                    .ConfigureAwait(false), _jsonSettings);
        }

        /// <summary>
        /// Builds one GET per app that expands categories, installSummary and assignments, then
        /// merges the batch summaries into one list in the same parallel pattern as the other batch
        /// readers.
        /// </summary>
        [Obsolete("This endpoint does not provide installSummary anymore.")]
        public async Task<List<MobileAppExtendedInfo>> GetAppExtendedInfoAsync(
            List<Win32LoBApp> applicationList)
        {
            Logger.Write($"Retrieving App Extended info for {applicationList.Count} applications.",
                Logger.Severity.Debug);

            await IntuneProxy.RenewAuthorizationHeaderAsync().ConfigureAwait(false);
            var requests = new List<Tuple<string, string>>();

            foreach (var app in applicationList)
            {
                requests.Add(new Tuple<string, string>("GET",
                    $"/deviceAppManagement/mobileApps/{app.id}?$expand=categories,installSummary,assignments&$select=id,categories,installSummary,assignments"));
            }

            var batchCollection = GraphBatchCollection.Create(requests);

            var appExtendedInfoList = new List<MobileAppExtendedInfo>();

            await batchCollection.ParallelForEachAsync(async (batch) =>
            {
                await Task.Run(async () =>
                {
                    var content = new StringContent(JsonConvert.SerializeObject(batch, _jsonSettings), Encoding.UTF8,
                        "application/json");

                    //Json Output with results. 
                    var response = JsonConvert
                        .DeserializeObject<GraphBatchResponseCollection<AppExtendedInfoResponse,
                            MobileAppExtendedInfo>>(await IntuneProxy.PostBatchToAzureAsync(content).ConfigureAwait(false), _jsonSettings);

                    appExtendedInfoList.AddRange(response.GetSummary());
                }).ConfigureAwait(false);
            }, Environment.ProcessorCount).ConfigureAwait(false);

            Logger.Write($"{appExtendedInfoList.Count} AppExtendedInfo retrieved.", Logger.Severity.Debug);

            return appExtendedInfoList;
        }

        /// <summary>
        ///     Get the collection of detection states for the device or devices associated with the application.
        /// </summary>
        /// <param name="appId"></param>
        /// <returns></returns>
        public MobileAppInstallSummary GetInstallSummary(string appId)
        {
            // Single synchronous read of one app's installSummary; no header renewal happens here.
            if (appId == null)
            {
                throw new ArgumentNullException(nameof(appId));
            }

            return JsonConvert.DeserializeObject<MobileAppInstallSummary>(
                IntuneProxy.GetFromIntune(
                    UrlFact.GetUrl(UrlFactory.Perimeter.AppManagement, $"{appId}/installSummary"),
                    CyraTia.IntuneProxy.ConsistencyLevel.Default), _jsonSettings);
        }

        /// <summary>
        /// Batch counterpart: one installSummary GET per app, sent in parallel batches and
        /// flattened into one list.
        /// </summary>
        public async Task<List<MobileAppInstallSummary>> GetInstallSummariesAsync(
            List<Win32LoBApp> applicationList)
        {
            Logger.Write($"Retrieving install summaries for {applicationList.Count} applications.", Logger.Severity.Debug);
            await IntuneProxy.RenewAuthorizationHeaderAsync().ConfigureAwait(false);
            var requests = new List<Tuple<string, string>>();

            foreach (var app in applicationList)
            {
                requests.Add(new Tuple<string, string>("GET",
                    $"/deviceAppManagement/mobileApps/{app.id}/installSummary"));
            }


            var batchCollection = GraphBatchCollection.Create(requests);

            var installSummaries = new List<MobileAppInstallSummary>();

            await batchCollection.ParallelForEachAsync(async (batch) =>
            {
                await Task.Run(async () =>
                {
                    var content = new StringContent(JsonConvert.SerializeObject(batch, _jsonSettings), Encoding.UTF8,
                        "application/json");

                    //Json Output with results. 
                    var response = JsonConvert
                        .DeserializeObject<GraphBatchResponseCollection<InstallSummaryResponse, MobileAppInstallSummary
                        >>(await IntuneProxy.PostBatchToAzureAsync(content).ConfigureAwait(false), _jsonSettings);

                    installSummaries.AddRange(response.GetSummary());
                }).ConfigureAwait(false);
            }, Environment.ProcessorCount).ConfigureAwait(false);

            Logger.Write($"{installSummaries.Count} install summaries retrieved.", Logger.Severity.Debug);

            return installSummaries;
        }

        public void AddAppToEsp(string appId, string espId)
        {
            // Blocks the calling thread until the async add and the cache reload have finished.
            AddAppToEspAsync(appId, espId).GetAwaiter().GetResult();
        }

        /// <summary>
        /// Looks the ESP up in the cached EspProfiles, so that cache must already be loaded; an
        /// unknown espId changes nothing. When the app id is not yet selected, it is appended, the
        /// cached profile is updated and the full list is PATCHed. The cache is reloaded at the end
        /// in every case, including when nothing changed.
        /// </summary>
        public async Task AddAppToEspAsync(string appId, string espId)
        {
            var espProfile = EspProfiles.FirstOrDefault(esp => esp.id == espId);
            if (espProfile != null)
            {
                // ToList copies the ids into a new list, which then replaces the profile's
                // property.
                var selectedMobileApps = espProfile.selectedMobileAppIds.ToList();
                if (!selectedMobileApps.Contains(appId))
                {
                    selectedMobileApps.Add(appId);
                    espProfile.selectedMobileAppIds = selectedMobileApps;
                    await UpdateEspSelectedMobileAppIdsAsync(espId, selectedMobileApps).ConfigureAwait(false);
                }
                
            }

            await RefreshEspProfilesAsync().ConfigureAwait(false);
        }

        /// <summary>
        /// Async form of UpdateEspSelectedMobileAppIds that builds the same body; the add and
        /// remove paths use it.
        /// </summary>
        private async Task UpdateEspSelectedMobileAppIdsAsync(string deviceEnrollmentConfigurationsId,
            List<string> selectedMobileAppIds)
        {
            Logger.Write(
                $"Updating DeviceEnrollmentConfiguration [EspId: {deviceEnrollmentConfigurationsId}] [selectedMobileAppIds: {string.Join(", ", selectedMobileAppIds)}]");
            await IntuneProxy.RenewAuthorizationHeaderAsync().ConfigureAwait(false);
            var json = "{\r\n"
                       + " \"@odata.type\": \"#microsoft.graph.windows10EnrollmentCompletionPageConfiguration\"\r\n,";
            var selectedMobileAppIdsString =
                $"\"selectedMobileAppIds\": [\r\n\"{string.Join("\",\r\n\"", selectedMobileAppIds)}\"\r\n]";
            json += selectedMobileAppIdsString;
            json += "\r\n}";
            await IntuneProxy.PatchToIntuneAsync(
                UrlFact.GetUrl(UrlFactory.Perimeter.DeviceEnrollmentConfigurations, deviceEnrollmentConfigurationsId),
                json).ConfigureAwait(false);
        }

        /// <summary>
        /// Mirror of AddAppToEspAsync: it removes the id only if present, PATCHes the shorter list
        /// and always reloads the cache afterwards.
        /// </summary>
        public async Task RemoveAppFromEsp(string appId, string espId)
        {
            var espProfile = EspProfiles.FirstOrDefault(esp => esp.id == espId);
            if (espProfile != null)
            {
                var selectedMobileApps = espProfile.selectedMobileAppIds.ToList();
                if(selectedMobileApps.Contains(appId))
                {
                    // List.Remove drops only the first occurrence of the id.
                    selectedMobileApps.Remove(appId);
                    espProfile.selectedMobileAppIds = selectedMobileApps;
                    await UpdateEspSelectedMobileAppIdsAsync(espId, selectedMobileApps).ConfigureAwait(false);
                }

            }

            await RefreshEspProfilesAsync().ConfigureAwait(false);
        }

        /// <summary>
        /// Answers from the cached EspProfiles alone, without a request, so the result reflects the
        /// last refresh.
        /// </summary>
        public List<string> GetCurrentAppEsp(string id)
        {
            return EspProfiles?.Where(esp => esp.selectedMobileAppIds.Contains(id))?.Select(esp => esp.id).ToList();
        }

        /// <summary>
        /// Moves dependency relationships from oldAppId to newAppId. Relationships are split by
        /// target type: each parent-type entry is rewritten inside the app it targets, and
        /// child-type entries are merged into the new app and then cleared from the old one.
        /// Nothing happens when the old app has no relationships.
        /// </summary>
        public void UpdateDependencies(string oldAppId, string newAppId)
        {
            var dependancies = GetAppDependencies(oldAppId);
            if (!dependancies.Items.Any())
            {
                return;
            }

            Logger.Write($"Found {dependancies.Items.Count} dependencies attached to {oldAppId}");

            var parentRelationships =
                dependancies.ListByTargetType(MobileAppDependency.targetTypeEnum.parent);
            var childRelationships =
                dependancies.ListByTargetType(MobileAppDependency.targetTypeEnum.child);

            if (parentRelationships.Any())
            {
                UpdateParentDependencies(oldAppId, newAppId, parentRelationships);
            }

            if (childRelationships.Any())
            {
                UpdateChildDependencies(oldAppId, newAppId, childRelationships);
            }
        }

        /// <summary>
        /// Reads all relationships of an app in one request, of both target types.
        /// </summary>
        public MobileAppDependencyCollection GetAppDependencies(string targetAppId)
        {
            return JsonConvert.DeserializeObject<MobileAppDependencyCollection>(
                IntuneProxy.GetFromIntune(
                    UrlFact.GetUrl(UrlFactory.Perimeter.AppManagement, $"{targetAppId}/relationships"),
                    CyraTia.IntuneProxy.ConsistencyLevel.Default), _jsonSettings);
        }

        public void UpdateParentDependencies(string oldAppId, string newAppId,
            List<MobileAppDependency> parentRelationships)
        {
            if (!parentRelationships.Any()) return;

            Logger.Write(
                $"Found {parentRelationships.Count} parent dependency relationships attached to {oldAppId}");
            // For each parent relationship, it loads the child-type relationships of the app that
            // relationship targets. It points the entry whose id matches this relationship at
            // newAppId, then posts that app's full child list back.
            foreach (var pItem in parentRelationships)
            {
                var parentRelationshipsList = GetAppDependencies(pItem.targetId).ListByTargetType(MobileAppDependency
                    .targetTypeEnum.child);
                
                //update the existing dependencies
                foreach(var item in parentRelationshipsList.Where(x => x.id == pItem.id))
                {
                    //here we need to update the child dependency id to the newAppId value
                    item.targetId = newAppId;
                }

                //create a new dependency under the parent app
                PostDependencyRelationship(pItem.targetId, parentRelationshipsList);
            }
        }

        public void UpdateChildDependencies(string oldAppId, string newAppId,
            List<MobileAppDependency> childRelationships)
        {
            // The new app receives the relationships first. The old app's list is emptied only
            // after that POST returns, so a failure before then leaves the old app unchanged.
            if (!childRelationships.Any()) return;
            Logger.Write(
                $"Found {childRelationships.Count} child dependency relationships attached to {oldAppId}");
            PatchDependencyRelationship(newAppId, childRelationships);
            DeleteDependencyRelationship(oldAppId);
        }

        /// <summary>
        /// Merges the supplied relationships into the target app's existing child relationships,
        /// adding only those whose targetId is not already present, and posts the merged list to
        /// updateRelationships. When the app has none, the supplied list is posted as it is.
        /// Example: existing targets A and B with supplied B and C gives A, B, C.
        /// </summary>
        public void PatchDependencyRelationship(string targetAppId, List<MobileAppDependency> relationships)
        {
            var json = string.Empty;

            var existingRelationships = GetAppDependencies(targetAppId).ListByTargetType(MobileAppDependency
                .targetTypeEnum.child);
            if (existingRelationships.Any())
            {
                Logger.Write($"Found {existingRelationships.Count} existing dependency relationships from {targetAppId}");

                var uniqueRelationships = relationships.Where(newRels =>
                    !existingRelationships.Any(existingRels => existingRels.targetId == newRels.targetId));
                if (uniqueRelationships.Any())
                {
                    Logger.Write($"Adding new dependency relationships to {targetAppId}");
                    existingRelationships.AddRange(uniqueRelationships);

                    Logger.Write($"Total dependencies after merge: {relationships.Count}", Logger.Severity.Debug);
                }
                else
                {
                    Logger.Write($"No new unique dependencies on {targetAppId}", Logger.Severity.Debug);
                }

                json = CreateDependencyPostBody(existingRelationships);
            }
            else
            {
                Logger.Write($"No dependencies on {targetAppId}", Logger.Severity.Debug);
                json = CreateDependencyPostBody(relationships);
            }

            IntuneProxy.Post(
                UrlFact.GetUrl(UrlFactory.Perimeter.AppManagement, $"{targetAppId}/updateRelationships"),
                json);
        }

        /// <summary>
        /// Posts the given list to updateRelationships as it is, without merging it with what the
        /// app already has.
        /// </summary>
        public void PostDependencyRelationship(string targetAppId, List<MobileAppDependency> relationships)
        {
            Logger.Write($"Updating parent dependencies for {targetAppId}");
            var json = CreateDependencyPostBody(relationships);
            IntuneProxy.Post(
                UrlFact.GetUrl(UrlFactory.Perimeter.AppManagement, $"{targetAppId}/updateRelationships"),
                json);
        }

        /// <summary>
        /// Sending an empty value array to updateRelationships is how this class clears an app's
        /// relationships. Plain JsonConvert defaults are used here, since there is nothing to leave
        /// out.
        /// </summary>
        public void DeleteDependencyRelationship(string targetAppId)
        {
            Logger.Write($"Removing all dependencies from {targetAppId}");
            var json =
                JsonConvert.SerializeObject(
                    new { value = new List<MobileAppDependency>() });
            IntuneProxy.Post(
                UrlFact.GetUrl(UrlFactory.Perimeter.AppManagement, $"{targetAppId}/updateRelationships"),
                json);
        }

        /// <summary>
        /// Installs an IgnorePropertiesResolver on the shared settings for one serialization. The
        /// body has the form {"value": [...]}, with each relationship minus the listed fields.
        /// </summary>
        public string CreateDependencyPostBody(List<MobileAppDependency> relationships)
        {
            // We need to make sure to remove the properties below for the JSON to be valid
            // otherwise we'll get "Deserializing the object of type ‘#Collection(microsoft.management.graph.api.mobileAppDependency)’ for property ‘value’ failed." errors
            _jsonSettings.ContractResolver = new IntuneServer.IgnorePropertiesResolver(new[]
            {
                "dependentAppCount",
                "dependsOnAppCount",
                "id",
                "targetDisplayName",
                "targetDisplayVersion",
                "targetPublisher",
                "targetType"
            });


            var json = JsonConvert.SerializeObject(new { value = relationships }, _jsonSettings);
            // Set back to null rather than to a saved value; this method is the only place here
            // that sets a resolver, so null is what the settings held before.
            _jsonSettings.ContractResolver = null;
            return json;
        }

        /// <summary>
        /// Replaces the app's detection rules with a hand-built PATCH holding the odata type, the
        /// serialized rule array and allowAvailableUninstall. The log line adds the plural unless
        /// exactly one rule is sent, so zero reads "rules".
        /// </summary>
        public void UpdateDetection(Win32LoBApp targetApp, DetectionRule[] detectionRules)
        {
            IntuneProxy.RenewAuthorizationHeader();
            var appId = targetApp.id;
            Logger.Write(
                $"Updating detectionRules for application {appId} with {detectionRules.Length} rule" +
                $"{(detectionRules.Length == 1 ? string.Empty : "s")} total.",
                Logger.Severity.Debug);

            var json = "{\r\n" + " \"@odata.type\": \"#microsoft.graph.win32LobApp\"";
            var detections = JsonConvert.SerializeObject(detectionRules, _jsonSettings);
            json += ",\r\n \"detectionRules\": " + detections + "\r\n";
            json += ",\r\n \"allowAvailableUninstall\": " + targetApp.allowAvailableUninstall.ToString().ToLower() + "\r\n";
            json += "}";
            IntuneProxy.PatchToIntune(
                UrlFact.GetUrl(UrlFactory.Perimeter.AppManagement, appId),
                json);
        }

        /// <summary>
        /// Same PATCH form as UpdateDetection, carrying requirementRules instead.
        /// </summary>
        public void UpdateRequirements(Win32LoBApp targetApp, RequirementRule[] requirementRules)
        {
            IntuneProxy.RenewAuthorizationHeader();
            var appId = targetApp.id;
            Logger.Write(
                $"Updating requirementRules for application {appId} with {requirementRules.Length} rule" +
                $"{(requirementRules.Length == 1 ? string.Empty : "s")} total.",
                Logger.Severity.Debug);

            var json = "{\r\n" + " \"@odata.type\": \"#microsoft.graph.win32LobApp\"";
            var requirements = JsonConvert.SerializeObject(requirementRules, _jsonSettings);
            json += ",\r\n \"requirementRules\": " + requirements + "\r\n";
            json += ",\r\n \"allowAvailableUninstall\": " + targetApp.allowAvailableUninstall.ToString().ToLower() + "\r\n";
            json += "}";
            IntuneProxy.PatchToIntune(
                UrlFact.GetUrl(UrlFactory.Perimeter.AppManagement, appId),
                json);
        }

        /// <summary>
        /// Same PATCH form again, carrying the returnCodes array; the log uses the plural for any
        /// count other than one.
        /// </summary>
        public void PatchReturnCodes(Win32LoBApp targetApp, Win32LobAppReturnCode[] returnCodes)
        {
            IntuneProxy.RenewAuthorizationHeader();
            var appId = targetApp.id;
            Logger.Write(
                $"Updating returnCodes for application {appId} with {returnCodes.Length} returnCode" +
                $"{(returnCodes.Length == 1 ? string.Empty : "s")} total.",
                Logger.Severity.Debug);

            var json = "{\r\n" + " \"@odata.type\": \"#microsoft.graph.win32LobApp\"";
            var codes = JsonConvert.SerializeObject(returnCodes, _jsonSettings);
            json += ",\r\n \"returnCodes\": " + codes + "\r\n";
            json += ",\r\n \"allowAvailableUninstall\": " + targetApp.allowAvailableUninstall.ToString().ToLower() + "\r\n";
            json += "}";
            IntuneProxy.PatchToIntune(
                UrlFact.GetUrl(UrlFactory.Perimeter.AppManagement, appId),
                json);
        }
    }
}
