/*
 * Wraps Microsoft Graph's Intune and directory endpoints behind one server object. Each call
 * builds a URL with UrlFact, sends it through the injected IIntuneProxy, and turns the JSON reply
 * into model objects using the shared _jsonSettings. ConnectAndGetRoles has to run first, because
 * it is the only member that puts app credentials on the proxy that every later request uses.
 * Win32 app creation runs as a fixed chain: create the app, create a content version and file,
 * wait for a storage URI, upload through AzureUploader, commit the file, then commit the app, with
 * polling and retries on Intune's upload states. Other members page through lists, send bulk reads
 * and deletes as Graph batches, and patch assignments, categories, ESP profiles, dependencies and
 * rules, with categories, role scope tags and ESP profiles cached in fields that refresh methods
 * replace.
 */
using Newtonsoft.Json;
using Newtonsoft.Json.Serialization;
using AlroRex.Certificate;
using CyraTia;
using AlroRex.Exceptions;
using AlroRex.Intune.Interfaces;
using TorriLor;
using VellaRix;
using TordeNia.Intune;
using System;
using System.Collections.Generic;
using System.Diagnostics;
using System.IO;
using System.Linq;
using System.Net.Http;
using System.Net.Http.Headers;
using System.Reflection;
using System.Security.Claims;
using System.Security.Cryptography.X509Certificates;
using System.Text;
using System.Threading;
using System.Threading.Tasks;

namespace AlroRex.Intune
{
    /// <summary>
    /// Keeps no connection state of its own beyond the proxy, URL factory and uploader given to the
    /// constructor, plus three caches. Synchronous members block on the proxy's async calls with
    /// GetAwaiter().GetResult() and use Thread.Sleep for pauses, so they hold the calling thread
    /// for every request and wait in the chain. Async members await, but several still call
    /// blocking helpers, such as GetDetectedAppCollectionAsync's retry sleep.
    /// </summary>
    public class IntuneServer : IIntuneServer
    {
        /// <summary>
        /// Category cache, filled lazily on the first read of AppCategories. RefreshAppCategories
        /// and RefreshAppCategoriesAsync replace the whole collection, and CreateAppCategory and
        /// DeleteAppCategory call a refresh after their 2-second pause. Null means the cache has
        /// never been loaded.
        /// </summary>
        MobileAppCategoryCollection _appCategories;

        /// <summary>
        /// Used for most requests and replies in the class. DefaultValueHandling.Ignore drops
        /// members that hold their type's default, so false, 0 and null never reach Graph. For
        /// example, CreateContentFile sets isDependency = false and manifest = null, and neither
        /// appears in the posted JSON. CreateDependencyPostBody swaps ContractResolver on this same
        /// instance for one call, so these settings are not fixed for the object's life.
        /// </summary>
        readonly JsonSerializerSettings _jsonSettings = new JsonSerializerSettings()
        {
            DefaultValueHandling = DefaultValueHandling.Ignore,
            NullValueHandling = NullValueHandling.Ignore,
            Formatting = Formatting.Indented,
            DateFormatHandling = DateFormatHandling.IsoDateFormat
        };

        /// <summary>
        /// A custom <see cref="DefaultContractResolver"/> to support ignoring specific
        /// JSON properties during serialization. This is used when constructing Intune
        /// payloads where certain properties must not be included in the output.
        /// </summary>
        internal class IgnorePropertiesResolver : DefaultContractResolver
        {
            /// <summary>
            /// Names compared against each JsonProperty.PropertyName, which is the JSON name after
            /// any attribute renaming. HashSet's default comparer makes the match case-sensitive,
            /// so "Id" does not hide a property serialized as "id".
            /// </summary>
            private readonly HashSet<string> _ignoreProps;

            /// <summary>
            /// Initializes a new instance of the <see cref="IgnorePropertiesResolver"/> class
            /// without any ignored properties.
            /// </summary>
            public IgnorePropertiesResolver()
            {
                _ignoreProps = new HashSet<string>();
            }

            /// <summary>
            /// Initializes a new instance of the <see cref="IgnorePropertiesResolver"/> class
            /// with the specified property names to ignore during JSON serialization.
            /// </summary>
            /// <param name="propNamesToIgnore">A collection of property names that should be excluded
            /// from serialization.</param>
            public IgnorePropertiesResolver(IEnumerable<string> propNamesToIgnore)
            {
                // Duplicate names in the input collapse into one set entry. A null collection
                // throws from the HashSet constructor, not later during serialization.
                _ignoreProps = new HashSet<string>(propNamesToIgnore);
            }

            /// <summary>
            /// Updates the set of properties that should be ignored by clearing the current set
            /// and adding the given new properties to ignore.
            /// </summary>
            /// <param name="propNamesToIgnore"></param>
            public void UpdateIgnoredProperties(IEnumerable<string> propNamesToIgnore)
            {
                // Clearing first means the new list replaces the old set rather than extending it.
                _ignoreProps.Clear();
                foreach (string ignoreProp in propNamesToIgnore)
                {
                    _ignoreProps.Add(ignoreProp);
                }
            }

            protected override JsonProperty CreateProperty(MemberInfo member, MemberSerialization memberSerialization)
            {
                // The base class builds the property with its usual naming and attribute handling.
                // This override only adds a ShouldSerialize predicate when the resulting JSON name
                // is in the ignore set.
                JsonProperty property = base.CreateProperty(member, memberSerialization);

                if (_ignoreProps.Contains(property.PropertyName))
                {
                    // A predicate that returns false for every instance drops the property from
                    // serialized output only. Deserialization is unaffected, so a reply that
                    // carries the same field still fills the model.
                    property.ShouldSerialize = _ => false;
                }

                return property;
            }
        }

        /// <summary>
        /// Empty until RefreshRoleScopeTagsAsync runs. GetRoleScopeTagsAsync(appId) matches app tag
        /// ids against this list, so while it is still empty, every app resolves to no tags.
        /// </summary>
        private List<RoleScopeTag> _roleScopeTags = new List<RoleScopeTag>();
        /// <summary>
        /// Holds only ESP-type enrollment configurations (see
        /// GetEnrollmentStatusPageConfigurationsAsync). AddAppToEspAsync, RemoveAppFromEsp and
        /// GetCurrentAppEsp look profiles up here, so it has to be refreshed before they can find
        /// any profile.
        /// </summary>
        private List<DeviceEnrollmentConfiguration> _espProfiles = new List<DeviceEnrollmentConfiguration>();

        /// <summary>
        /// The base URL goes only into the UrlFactory that builds every endpoint below. The
        /// uploader is used solely by the content upload step of SetApplicationContent.
        /// </summary>
        internal IntuneServer(IIntuneProxy proxy, string baseUrl, AzureStorageUploader azureUploader)
        {
            IntuneProxy = proxy;
            UrlFact = new UrlFactory(baseUrl);
            AzureUploader = azureUploader;
        }

        /// <summary>
        /// Leaves AzureUploader null. An instance built this way fits callers that never upload app
        /// content, because UploadFileToAzure dereferences AzureUploader.
        /// </summary>
        internal IntuneServer(IIntuneProxy proxy, string baseUrl) : this(proxy, baseUrl, null) { }

        /// <summary>
        /// The first read triggers a blocking GET of every category. Later reads return the cached
        /// collection until a refresh method replaces it.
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
        /// Returns the cached list itself, not a copy. Changes a caller makes to it affect what
        /// GetRoleScopeTagsAsync(appId) matches against, until the next refresh swaps in a new
        /// list.
        /// </summary>
        public List<RoleScopeTag> RoleScopeTags => _roleScopeTags;

        /// <summary>
        /// Replaces the list reference rather than editing it in place. A caller still holding the
        /// previous RoleScopeTags list keeps the older data.
        /// </summary>
        public async Task RefreshRoleScopeTagsAsync()
        {
            _roleScopeTags = await GetRoleScopeTagsAsync().ConfigureAwait(false);
        }

        /// <summary>
        /// Reads the body before checking the status so that the exception message can carry
        /// Graph's reply. On success the created tag is parsed from that same body. The
        /// RoleScopeTags cache is not updated here; call RefreshRoleScopeTagsAsync to include the
        /// new tag.
        /// </summary>
        public async Task<RoleScopeTag> CreateRoleScopeTagAsync(RoleScopeTag roleScopeTag)
        {
            string json = JsonConvert.SerializeObject(roleScopeTag, _jsonSettings);
            var httpResponse = await IntuneProxy.PostToIntuneAsync(this.UrlFact.GetUrl(UrlFactory.Perimeter.RoleScopeTag, string.Empty), json).ConfigureAwait(false);

            var responseBody = await httpResponse.Content.ReadAsStringAsync().ConfigureAwait(false);

            if (!httpResponse.IsSuccessStatusCode)
            {
                throw new InvalidOperationException($"An error occurred while creating a role scope tag: {responseBody}");
            }

            return JsonConvert.DeserializeObject<RoleScopeTag>(responseBody, _jsonSettings);
        }

        /// <summary>
        /// Same live-list exposure as RoleScopeTags. AddAppToEspAsync and RemoveAppFromEsp also
        /// edit objects inside it before their own refresh.
        /// </summary>
        public List<DeviceEnrollmentConfiguration> EspProfiles => _espProfiles;

        /// <summary>
        /// Pulls every enrollment configuration across all pages, keeps only the ESP ones, and
        /// swaps the result into the cache.
        /// </summary>
        public async Task RefreshEspProfilesAsync()
        {
            _espProfiles = await GetEnrollmentStatusPageConfigurationsAsync().ConfigureAwait(false);
        }

        public string BaseUrl { get; set; }
        /// <summary>
        /// Set only by the constructor. Every request in the class goes through this proxy, and
        /// Configure writes the app id and the secret or certificate onto it.
        /// </summary>
        public IIntuneProxy IntuneProxy { get; private set; }
        private UrlFactory UrlFact { get; set; }


        #region Connection to Azure

        /// <summary>
        /// Only stores credentials on the shared proxy, and makes no network call. Only the app id
        /// is logged, not the secret.
        /// </summary>
        private void Configure(string appId, string appSecret)
        {
            Logger.Write($"Connecting to Intune server with AppId: {appId}", Logger.Severity.Information);
            Logger.Write("Authenticating with client secret", Logger.Severity.Debug);
            IntuneProxy.ApplicationId = appId;
            IntuneProxy.ApplicationSecret = appSecret;
        }

        /// <summary>
        /// Certificate counterpart of the secret overload. It sets ApplicationCertificate instead
        /// of ApplicationSecret on the same proxy.
        /// </summary>
        private void Configure(string appId, X509Certificate2 appCertificate)
        {
            Logger.Write($"Connecting to Intune server with AppId: {appId}", Logger.Severity.Information);
            Logger.Write("Authenticating with certificate", Logger.Severity.Debug);
            IntuneProxy.ApplicationId = appId;
            IntuneProxy.ApplicationCertificate = appCertificate;
        }

        /// <summary>
        /// Looks the certificate up by thumbprint in the named store, stores it on the proxy, then
        /// follows the same request-and-read-roles steps as the secret overload.
        /// </summary>
        private IEnumerable<Claim> ConnectAndGetRoles(string appId, string appCertificateThumbprint, string appCertificateStoreName)
        {
            X509Certificate2 appCertificate = CertManager.GetCertificate(appCertificateThumbprint, appCertificateStoreName);
            Configure(appId, appCertificate);
            // Blocks on the proxy's permission request and discards its result. The returned roles
            // come from the token the proxy holds once this request has finished.
            IntuneProxy.GetGrantedPermissionsAsync().GetAwaiter().GetResult();
            return AlroRex.Net.JwtTokenHelper.GetRolesFromToken(IntuneProxy.JsonWebToken);
        }

        private IEnumerable<Claim> ConnectAndGetRoles(string appId, string appSecret)
        {
            Configure(appId, appSecret);
            IntuneProxy.GetGrantedPermissionsAsync().GetAwaiter().GetResult();
            return AlroRex.Net.JwtTokenHelper.GetRolesFromToken(IntuneProxy.JsonWebToken);
        }

        /// <summary>
        /// Chooses the secret path or the certificate path from UseCertificateAuth; the settings
        /// for the other path are ignored. This is the only member in the class that sets
        /// credentials on the proxy, so other calls depend on it having run.
        /// </summary>
        public IEnumerable<Claim> ConnectAndGetRoles(TenantAuth tenantAuthSettings)
        {
            if (!tenantAuthSettings.UseCertificateAuth)
            {
                return ConnectAndGetRoles(tenantAuthSettings.ApplicationId, tenantAuthSettings.ApplicationSecret);
            }
            else
            {
                return ConnectAndGetRoles(tenantAuthSettings.ApplicationId, tenantAuthSettings.ApplicationCertificateThumbprint, tenantAuthSettings.ApplicationCertificateStoreName);
            }

        }

        #endregion

        #region Task Waiters

        /// <summary>
        /// Runs action and retries it when it throws an AzureUploadException whose state is
        /// transientError or listed in retryStates. States that GetWaitingDelay maps to zero are
        /// rethrown at once, so a retry state outside its three cases never retries. There are four
        /// attempts in all: after four failures retryCount reaches 4, having slept 5 seconds after
        /// each failure including the last, and 'Max retry attempts exceeded' is thrown. Any other
        /// exception passes straight through untouched.
        /// </summary>
        private T RetryAzureUploadProcess<T>(Func<T> action, MobileAppContentFile.mobileAppContentFileUploadState[] retryStates) where T : MobileAppContentFile
        {
            int retryCount = 0;

            do
            {
                try
                {
                    return action.Invoke();
                }
                catch (AzureUploadException ex) when (ex.AppContentFileUploadState == MobileAppContentFile.mobileAppContentFileUploadState.transientError ||
                                                      retryStates.Contains(ex.AppContentFileUploadState))
                {

                    TimeSpan retryWaitDuration = GetWaitingDelay(ex);

                    if (retryWaitDuration == TimeSpan.Zero)
                    {
                        throw;
                    }

                    Logger.WriteException("while performing an HTTP request", ex);
                    Logger.Write($"Will retry in {retryWaitDuration:d'd 'h'h 'm'm 's's'}…", Logger.Severity.Warning);
                    Thread.Sleep(retryWaitDuration);
                    retryCount++;
                }
            } while (retryCount < 4);

            throw new AzureUploadException("Max retry attempts exceeded.");
        }

        /// <summary>
        /// Maps a failure state to a pause. The three retryable states get 5 seconds; every other
        /// state gets zero, which RetryAzureUploadProcess reads as "rethrow now".
        /// </summary>
        private TimeSpan GetWaitingDelay(AzureUploadException ex)
        {
            switch (ex.AppContentFileUploadState)
            {
                case MobileAppContentFile.mobileAppContentFileUploadState.transientError:
                case MobileAppContentFile.mobileAppContentFileUploadState.azureStorageUriRequestFailed:
                case MobileAppContentFile.mobileAppContentFileUploadState.commitFileFailed:
                    return TimeSpan.FromSeconds(5);

                default:
                    return TimeSpan.Zero;
            }
        }


        /// <summary>
        /// Waits for an Azure content file upload process to finish
        /// </summary>
        /// <param name="url">url of the MobileAppContentFile to wait for</param>
        /// <param name="successState">state to wait for</param>
        /// <param name="pendingState">state that is expected while waiting</param>
        /// <returns>a copy of the content file when the process to reach that state is finished</returns>
        private MobileAppContentFile WaitAzureUploadProcess(string url, MobileAppContentFile.mobileAppContentFileUploadState successState, MobileAppContentFile.mobileAppContentFileUploadState pendingState)
        {
            // 600 polls spaced 10 seconds apart cap the wait at about 100 minutes after the
            // initial 1-second pause.
            int numberOfAttempts = 10 * 60;
            int delay = 10 * 1000;                          // 10 seconds polling delay
            MobileAppContentFile contentFile = null;

            Thread.Sleep(1000);                             // give some time to the platform

            while (numberOfAttempts > 0)
            {
                // Each poll re-reads the content file in full. The url argument is relative to the
                // app-management perimeter, for example
                // '{appId}/microsoft.graph.win32LobApp/contentVersions/{versionId}/Files/{fileId}'.
                contentFile = JsonConvert.DeserializeObject<MobileAppContentFile>(IntuneProxy.GetFromIntuneAsync(this.UrlFact.GetUrl(UrlFactory.Perimeter.AppManagement, url), AlroRex.Intune.IntuneProxy.ConsistencyLevel.Default).GetAwaiter().GetResult(), this._jsonSettings);
                numberOfAttempts--;

                // Three outcomes per poll: the success state ends polling, the pending state
                // sleeps and polls again, and any other state throws AzureUploadException carrying
                // that state. RetryAzureUploadProcess then uses the state to decide whether to run
                // the step again.
                if (contentFile.uploadState == successState)
                {
                    break;
                }

                if (contentFile.uploadState != pendingState)
                {
                    throw new AzureUploadException("Azure operation failed: " + contentFile.uploadState.ToString(), contentFile.uploadState);
                }

                Thread.Sleep(delay);
            }

            // If all 600 polls see only the pending state, the loop ends without throwing and
            // returns the last polled file, which is still in that pending state.
            return contentFile;
        }

        #endregion Task Waiters

        #region Application discovery and retrieval

        #region RegisterdApplications
        public async Task<RegisteredApplication> GetRegisteredApplicationAsync()
        {
            // The lookup key is IntuneProxy.ApplicationId, so this targets the intended
            // registration only after ConnectAndGetRoles has set it. The '?? string.Empty' turns a
            // null URL into an empty one before it reaches the proxy.
            return JsonConvert.DeserializeObject<RegisteredApplication>(await IntuneProxy.GetFromIntuneAsync(this.UrlFact.GetUrl(UrlFactory.Perimeter.RegisteredApplications, IntuneProxy.ApplicationId) ?? string.Empty).ConfigureAwait(false), this._jsonSettings);
        }

        #endregion RegisterdApplications

        #region AppInventoryReport
        /// <summary>
        /// Gets application inventory row data from an async export.
        /// Requests Device Name and Application Name columns.
        /// This can take considerable time.
        /// In cases where there is a large number of devices and apps, can take minutes.
        /// </summary>
        /// <param name="useCache">Indicates whether the internal cache may or may not be used in case a report is still valid by the platform caching policy.</param>
        /// <returns></returns>
        public async Task<IEnumerable<AppInventoryRowDataItem>> GetDevicesByAppInventory(bool useCache)
        {
            // A new provider is built on every call around the same proxy and URL factory. This
            // class keeps no report cache, and useCache is passed through unchanged.
            IntuneReportProvider provider = new IntuneReportProvider(IntuneProxy, UrlFact);
            return await provider.GetAppInventoryRowData(useCache);
        }

        #endregion

        #region ManagedDevices

        /// <summary>
        /// Collects the managed devices on which the detected app with this id was found, keeping
        /// only those flagged IsManagedWindowsDevice. The first page comes from the built URL and
        /// each later page from the previous page's NextLink, with a non-blocking 200 ms pause
        /// between pages. Paging stops at a null or blank NextLink.
        /// </summary>
        public async Task<List<ManagedDevice>> GetDetectedAppManagedDevicesAsync(string id)
        {
            List<ManagedDevice> devices = new List<ManagedDevice>();

            var managedDeviceCollection = await GetManagedDeviceCollectionAsync(this.UrlFact.GetUrl(UrlFactory.Perimeter.DetectedAppManagedDevices, id) ?? string.Empty).ConfigureAwait(false);
            string nextRequestUrl = managedDeviceCollection.NextLink;
            foreach (var item in managedDeviceCollection.Items)
            {
                if (item.IsManagedWindowsDevice)
                {
                    devices.Add(item);
                }
            }

            while (!string.IsNullOrWhiteSpace(nextRequestUrl))
            {
                await Task.Delay(TimeSpan.FromMilliseconds(200));
                managedDeviceCollection = await GetManagedDeviceCollectionAsync(managedDeviceCollection.NextLink).ConfigureAwait(false);
                nextRequestUrl = managedDeviceCollection.NextLink;
                foreach (var item in managedDeviceCollection.Items)
                {
                    if (item.IsManagedWindowsDevice)
                    {
                        devices.Add(item);
                    }
                }
            }
            return devices;
        }

        /// <summary>
        /// Shared page fetcher for the device listings. It takes either a freshly built URL or a
        /// NextLink, used exactly as given.
        /// </summary>
        private async Task<ManagedDeviceCollection> GetManagedDeviceCollectionAsync(string url)
        {
            return JsonConvert.DeserializeObject<ManagedDeviceCollection>(await IntuneProxy.GetFromIntuneAsync(url).ConfigureAwait(false),
                this._jsonSettings);
        }

        #endregion ManagedDevices

        #region DetectedApps
        /// <summary>
        /// Swallows any failure, including JSON parse errors, and retries. availableRetryCount runs
        /// 4→3→2→1→0 with a 2-second blocking sleep after each failure, giving four attempts and 8
        /// seconds of waiting. It then returns a new, empty DetectedAppCollection instead of
        /// throwing, so callers get fewer apps rather than an error.
        /// </summary>
        private async Task<DetectedAppCollection> GetDetectedAppCollectionAsync(string url)
        {
            var availableRetryCount = 4;
            TimeSpan timeToWait = TimeSpan.FromSeconds(2);
            do
            {
                try
                {
                    return JsonConvert.DeserializeObject<DetectedAppCollection>
                             (await IntuneProxy.GetFromIntuneAsync(url).ConfigureAwait(false), this._jsonSettings);
                }
                catch (Exception)
                {
                    availableRetryCount--;
                    Thread.Sleep(timeToWait);
                }
            }
            while (availableRetryCount > 0);
            Logger.Write("The Intune platform has generated too many errors. Giving up and falling back to returning an empty collection.", Logger.Severity.Warning);
            return new DetectedAppCollection();
        }


        /// <summary>
        /// Returns managed device ids, selecting only the id and deviceName fields. The page size
        /// is min(maxReturned, 999), and later pages are fetched while a NextLink exists and fewer
        /// than maxReturned ids are held. Whole pages are added, so the result can exceed the cap:
        /// with maxReturned = 1500, the first page gives 999 ids, 999 &lt; 1500 so a second page of
        /// up to 999 is read, giving as many as 1998.
        /// </summary>
        public async Task<List<string>> GetManagedDeviceIdsAsync(int maxReturned)
        {
            // Get the list of DeviceIds needing Device mapping to do app matching
            List<string> deviceIds = [];

            List<string> deviceSelectProperties = ["id", "deviceName"];

            var nextRequestUrl = string.Empty;
            var managedDeviceCollection =
                await GetManagedDeviceCollectionAsync(
                    $"{this.UrlFact.GetUrl(UrlFactory.Perimeter.ManagedDevices, deviceSelectProperties)}&{new RequestFilter.Top(Math.Min(maxReturned, 999))}").ConfigureAwait(false);
            nextRequestUrl = managedDeviceCollection.NextLink;
            foreach (var item in managedDeviceCollection.Items)
            {
                if (!string.IsNullOrWhiteSpace(item.deviceName))
                    deviceIds.Add(item.id);
            }

            while (!string.IsNullOrWhiteSpace(nextRequestUrl) && deviceIds.Count < maxReturned)
            {
                managedDeviceCollection = await GetManagedDeviceCollectionAsync(managedDeviceCollection.NextLink).ConfigureAwait(false);
                nextRequestUrl = managedDeviceCollection.NextLink;
                foreach (var item in managedDeviceCollection.Items)
                {
                    if (!string.IsNullOrWhiteSpace(item.id))
                        deviceIds.Add(item.id);
                }
            }

            return deviceIds;
        }

        /// <summary>
        /// Same paging as the capped overload, but with a fixed page size of 999 and no cap, so it
        /// walks every page the service returns.
        /// </summary>
        public async Task<List<string>> GetManagedDeviceIdsAsync()
        {
            // Get the list of DeviceIds needing Device mapping to do app matching
            List<string> deviceIds = [];

            List<string> deviceSelectProperties = ["id", "deviceName"];

            var nextRequestUrl = string.Empty;
            var managedDeviceCollection =
                await GetManagedDeviceCollectionAsync(
                    $"{this.UrlFact.GetUrl(UrlFactory.Perimeter.ManagedDevices, deviceSelectProperties)}&{new RequestFilter.Top(999)}").ConfigureAwait(false);
            nextRequestUrl = managedDeviceCollection.NextLink;
            foreach (var item in managedDeviceCollection.Items)
            {
                if (!string.IsNullOrWhiteSpace(item.deviceName))
                    deviceIds.Add(item.id);
            }

            while (!string.IsNullOrWhiteSpace(nextRequestUrl))
            {
                managedDeviceCollection = await GetManagedDeviceCollectionAsync(managedDeviceCollection.NextLink).ConfigureAwait(false);
                nextRequestUrl = managedDeviceCollection.NextLink;
                foreach (var item in managedDeviceCollection.Items)
                {
                    if (!string.IsNullOrWhiteSpace(item.id))
                        deviceIds.Add(item.id);
                }
            }

            return deviceIds;
        }

        /// <summary>
        /// Loads every detected app across all pages, 999 per request. It selects only id, name,
        /// version, device count and platform, and drops entries with a blank displayName. Pages
        /// come through GetDetectedAppCollectionAsync, so a page that keeps failing ends up as an
        /// empty collection after its four attempts.
        /// </summary>
        public async Task<List<DetectedApp>> GetDetectedAppsAsync()
        {
            // Get full list of discovered Detected Apps into memory to determine what diff apps are installed on each device
            List<DetectedApp> detectedApps = [];

            List<string> detectedAppSelectProperties = ["id", "displayName", "version", "deviceCount", "platform"];

            var nextRequestUrl = string.Empty;
            var detctedAppCollection =
                await GetDetectedAppCollectionAsync(
                    $"{this.UrlFact.GetUrl(UrlFactory.Perimeter.DetectedApps, detectedAppSelectProperties)}&{new RequestFilter.Top(999)}").ConfigureAwait(false);
            nextRequestUrl = detctedAppCollection.NextLink;
            foreach (var item in detctedAppCollection.Items)
            {
                if (!string.IsNullOrWhiteSpace(item.displayName))
                    detectedApps.Add(item);
            }

            while (!string.IsNullOrWhiteSpace(nextRequestUrl))
            {
                detctedAppCollection = await GetDetectedAppCollectionAsync(detctedAppCollection.NextLink).ConfigureAwait(false);
                nextRequestUrl = detctedAppCollection.NextLink;
                foreach (var item in detctedAppCollection.Items)
                {
                    if (!string.IsNullOrWhiteSpace(item.displayName))
                        detectedApps.Add(item);
                }
            }

            return detectedApps;
        }
        #endregion DetectedApps

        #region DeviceEnrollmentConfigurations

        /// <summary>
        /// Creates an Enrollment Status Page Configuration.
        /// </summary>
        /// <param name="enrollmentStatusPage"></param>
        /// <returns></returns>
        public async Task<DeviceEnrollmentConfiguration> CreateEnrollmentStatusPageConfiguration(DeviceEnrollmentConfiguration enrollmentStatusPage)
        {
            // Same post-then-check pattern as CreateRoleScopeTagAsync. The new profile is not
            // added to EspProfiles, which changes only when RefreshEspProfilesAsync runs.
            string json = JsonConvert.SerializeObject(enrollmentStatusPage, _jsonSettings);

            var httpResponse = await IntuneProxy.PostToIntuneAsync(this.UrlFact.GetUrl(UrlFactory.Perimeter.DeviceEnrollmentConfigurations, string.Empty), json).ConfigureAwait(false);

            var responseBody = await httpResponse.Content.ReadAsStringAsync().ConfigureAwait(false);

            if (!httpResponse.IsSuccessStatusCode)
            {
                throw new InvalidOperationException($"An error occurred while creating an enrollment status page: {responseBody}");
            }

            return JsonConvert.DeserializeObject<DeviceEnrollmentConfiguration>(responseBody, _jsonSettings);
        }

        public async Task<List<DeviceEnrollmentConfiguration>> GetEnrollmentStatusPageConfigurationsAsync()
        {
            // Keeps configurations whose OData type is the Windows 10 enrollment completion page
            // and whose showInstallationProgress is true. A completion page with progress display
            // turned off is therefore not treated as an ESP profile by the rest of the class.
            return (await GetDeviceEnrollmentConfigurationsAsync().ConfigureAwait(false))
                .Where(a => (a.odatatype == "#microsoft.graph.windows10EnrollmentCompletionPageConfiguration") && a.showInstallationProgress)
                .ToList();
        }

        /// <summary>
        /// Returns all enrollment profiles.
        /// </summary>
        /// <returns></returns>
        public async Task<List<DeviceEnrollmentConfiguration>> GetDeviceEnrollmentConfigurationsAsync()
        {
            // Reads every enrollment configuration across pages and drops items with a blank id.
            // No type filter is applied here; GetEnrollmentStatusPageConfigurationsAsync applies
            // it afterwards.
            Logger.Write("Querying Microsoft Graph for Enrollment Status Page profiles", Logger.Severity.Information);
            List<DeviceEnrollmentConfiguration> esps = new List<DeviceEnrollmentConfiguration>();

            var deviceEnrollmentCollection = await GetDeviceEnrollmentConfigurationsCollectionAsync(this.UrlFact.GetUrl(UrlFactory.Perimeter.DeviceEnrollmentConfigurations, string.Empty) ?? string.Empty).ConfigureAwait(false);
            foreach (var item in deviceEnrollmentCollection.Items)
            {
                if (!string.IsNullOrWhiteSpace(item.id))
                {
                    esps.Add(item);
                }
            }
            string nextRequestUrl = deviceEnrollmentCollection.NextLink;
            while (!string.IsNullOrWhiteSpace(nextRequestUrl))
            {
                deviceEnrollmentCollection = await GetDeviceEnrollmentConfigurationsCollectionAsync(deviceEnrollmentCollection.NextLink).ConfigureAwait(false);
                nextRequestUrl = deviceEnrollmentCollection.NextLink;

                // add the parsed device enrollment configuration to the list if the id is not empty
                foreach (var item in deviceEnrollmentCollection.Items)
                {
                    if (!string.IsNullOrWhiteSpace(item.id))
                    {
                        esps.Add(item);
                    }
                }
            }
            return esps;
        }

        private async Task<DeviceEnrollmentConfigurationCollection> GetDeviceEnrollmentConfigurationsCollectionAsync(string url)
        {
            return JsonConvert.DeserializeObject<DeviceEnrollmentConfigurationCollection>
                (await IntuneProxy.GetFromIntuneAsync(url).ConfigureAwait(false), this._jsonSettings);
        }

        /// <summary>
        /// Builds one GET per device id that expands detectedApps and selects only deviceName and
        /// detectedApps. GraphBatchCollection.Create groups the requests into batches, which are
        /// posted concurrently through ParallelForEachAsync with Environment.ProcessorCount as its
        /// second argument. GetSummary reduces each batch reply to DetectedApp items. They are
        /// appended under a lock because several batch lambdas write to the same list, so result
        /// order follows batch completion, not device order.
        /// </summary>
        public async Task<List<DetectedApp>> GetManagedDeviceDetectedAppsAsync(List<string> deviceIDCollection)
        {
            List<Tuple<string, string>> requests = [];
            foreach (string deviceId in deviceIDCollection)
            {
                requests.Add(new Tuple<string, string>("GET", "/deviceManagement/managedDevices/" + deviceId + "?$expand=detectedApps&$select=deviceName,detectedApps"));
            }

            List<GraphBatch> batches = GraphBatchCollection.Create(requests);
            Logger.Write($"Total batches to process: {batches.Count}", Logger.Severity.Debug);

            List<DetectedApp> detectedApps = new List<DetectedApp>();

            await batches.ParallelForEachAsync(async batch =>
            {
                // Task.Run moves each batch's serialization, HTTP post and parsing onto the thread
                // pool inside its parallel iteration.
                await Task.Run(async () =>
                {
                    Stopwatch sw = Stopwatch.StartNew();

                    StringContent httpContent = new StringContent(JsonConvert.SerializeObject(batch, _jsonSettings), Encoding.UTF8, "application/json");

                    GraphBatchResponseCollection<DetectedAppsResponse, DetectedApp> responses = JsonConvert.DeserializeObject<GraphBatchResponseCollection<DetectedAppsResponse, DetectedApp>>(await IntuneProxy.PostBatchToAzureAsync(httpContent).ConfigureAwait(false), _jsonSettings);
                    lock (detectedApps) detectedApps.AddRange(responses.GetSummary());

                    sw.Stop();
                    Logger.Write($"Batch runtime: {sw.Elapsed}", Logger.Severity.Debug);
                }).ConfigureAwait(false);
            }, Environment.ProcessorCount).ConfigureAwait(false);

            return detectedApps;
        }
        #endregion DeviceEnrollmentConfigurations

        public async Task<int> GetAppCount()
        {
            // Counts win32LobApp objects through the $count segment with a percent-encoded isOf
            // filter. The reply body is parsed with int.Parse, so any non-numeric body throws
            // FormatException.
            return int.Parse(await IntuneProxy.GetFromIntuneAsync(this.UrlFact.GetUrl(UrlFactory.Perimeter.AppManagement, string.Empty) + "/$count?%24filter=isOf%28%27microsoft.graph.win32LobApp%27%29"));
        }

        #endregion Application discovery

        #region Application creation
        /// <summary>
        /// Creates the app record, then uploads and commits its content. If a later step fails
        /// after the record exists, the staged app is deleted before the error is rethrown. On
        /// success the returned app is the one Intune sent back, not the input object. Failures
        /// surface as ApplicationCreationFailedException wrapping the cause, or as
        /// DeleteApplicationFailedException when the cleanup delete itself throws.
        /// </summary>
        public Win32LoBApp CreateApplication(string intuneWinFilePath, IntuneWinInfo intuneWinInfo, Win32LoBApp win32LoBApp)
        {
            Win32LoBApp win32app = null;
            try
            {
                win32app = CreateWin32LobApp(win32LoBApp);
                Logger.Write("Win32LobApp created: id=" + win32app.id);

                // Pauses 2 seconds before the content steps that address the new app by its id.
                Thread.Sleep(2000);
                SetApplicationContent(intuneWinFilePath, intuneWinInfo, win32app);
            }
            catch (Exception ex)
            {
                try
                {
                    if (win32app != null)
                    {
                        Thread.Sleep(2000);
                        Logger.Write($"Deleting staged application: {win32app.displayName} [{win32app.id}]", Logger.Severity.Warning);
                        DeleteApplication(win32app.id);
                    }
                    else
                    {
                        // Reached while win32app is still null, meaning the failure happened
                        // before an app object was assigned, so there is no id to delete.
                        Logger.Write($"An error occurred while trying to create {win32LoBApp.displayName}. {ex.Message}. A staged application may have been created, but Intune didn't send the app id so we were unable to delete this staged app.", Logger.Severity.Warning);
                    }
                }
                catch (Exception deleteException)
                {
                    throw new DeleteApplicationFailedException(win32app.id, deleteException);
                }

                // Thrown after a successful cleanup, or when there was nothing to clean up;
                // win32app?.id passes a null id in that second case.
                throw new ApplicationCreationFailedException(win32app?.id, ex);
            }
            return win32app;
        }

        /// <summary>
        /// Runs the whole content sequence for an existing app: a new content version, a content
        /// file (polled until a storage URI exists), the upload, the file commit (polled until
        /// commitFileSuccess), and finally the app commit. The outer RetryAzureUploadProcess reruns
        /// all of it, including creating a fresh content version, whenever the wrapped body ends
        /// with a retryable AzureUploadException. The inner one reruns only file creation when the
        /// storage URI request failed. transientError is retryable at both levels.
        /// </summary>
        public void SetApplicationContent(string intuneWinFilePath, IntuneWinInfo intuneWinInfo, Win32LoBApp win32LoBApp)
        {
            RetryAzureUploadProcess(() =>
            {
                try
                {
                    MobileAppContent contentVersion = CreateContentVersion(win32LoBApp.id);
                    Logger.Write($"ContentVersion created: id={contentVersion.id}");

                    Thread.Sleep(2000);
                    // The value sent as sizeEncrypted is the on-disk length of the .intunewin file
                    // at this path. It is read here, before the file is registered.
                    FileInfo intuneWinFileInfo = new FileInfo(intuneWinFilePath);
                    MobileAppContentFile file = RetryAzureUploadProcess(() => CreateContentFile(win32LoBApp.id, contentVersion.id, intuneWinInfo, intuneWinFileInfo.Length),
                        retryStates: new[] { MobileAppContentFile.mobileAppContentFileUploadState.azureStorageUriRequestFailed });
                    Logger.Write($"ContentFile created: id={file.id}");

                    Thread.Sleep(2000);

                    try
                    {
                        // The upload gets exactly one extra try, 2 seconds later, and only after
                        // HttpRequestException. A second failure, or any other exception type,
                        // goes to the surrounding catch.
                        UploadFileToAzure(file.azureStorageUri, file.azureStorageUriExpirationDateTime, intuneWinFilePath, win32LoBApp.id, contentVersion.id, file.id);
                        Logger.Write("Upload done");
                    }
                    catch (System.Net.Http.HttpRequestException ex)
                    {
                        Thread.Sleep(2000);
                        Logger.Write($"Failed to upload content file: {ex.Message}. Retrying…", Logger.Severity.Warning);
                        UploadFileToAzure(file.azureStorageUri, file.azureStorageUriExpirationDateTime, intuneWinFilePath, win32LoBApp.id, contentVersion.id, file.id);
                        Logger.Write("Upload done");
                    }
                    Thread.Sleep(2000);

                    // CommitFile has already polled until commitFileSuccess, or thrown.
                    // committedFile is the value the outer retry hands back to this method.
                    MobileAppContentFile committedFile = CommitFile(win32LoBApp.id, contentVersion.id, file.id, intuneWinInfo);
                    Logger.Write("File committed");

                    Thread.Sleep(2000);
                    // The app commit comes last because it names the content version whose file
                    // was just committed.
                    CommitApp(win32LoBApp, contentVersion.id);
                    Logger.Write("App committed");

                    return committedFile;
                }
                catch (Exception ex)
                {
                    Logger.WriteException("while trying to set content: " + win32LoBApp.displayName, ex);

                    // AzureUploadException leaves as it is, so the outer retry can repeat the
                    // sequence on CommitFileFailed; every other failure is wrapped as
                    // ApplicationCreationFailedException with the app id.
                    if (ex is AzureUploadException)
                    {
                        throw;
                    }
                    throw new ApplicationCreationFailedException(win32LoBApp.id, ex);
                }
            }, retryStates: new[] { MobileAppContentFile.mobileAppContentFileUploadState.commitFileFailed });
        }

        /// <summary>
        /// Patches largeIcon with the serialized MimeContent and resends allowAvailableUninstall
        /// from the app object. bool.ToString gives "True" or "False", so ToLower is needed to emit
        /// JSON's true or false. Every exception is logged and swallowed, so a caller cannot tell
        /// from this call whether the icon changed.
        /// </summary>
        public void UpdateApplicationIcon(Win32LoBApp app, MimeContent iconBytes)
        {
            try
            {
                string applicationId = app.id;
                Logger.Write("Updating Intune application icon. App Id:" + applicationId);

                // The body is built by string concatenation, with a comma at the start of each
                // later member. The result looks like {"@odata.type": ..., "largeIcon": {...},
                // "allowAvailableUninstall": false}.
                string requestBody = "{\r\n" +
                                     " \"@odata.type\": \"#microsoft.graph.win32LobApp\"";
                string jsonMimeContent = JsonConvert.SerializeObject(iconBytes, _jsonSettings);
                requestBody += $",\r\n \"largeIcon\": {jsonMimeContent}\r\n";
                requestBody += $",\r\n \"allowAvailableUninstall\": {app.allowAvailableUninstall.ToString().ToLower()}\r\n";
                requestBody += "}";
                IntuneProxy.PatchToIntune(this.UrlFact.GetUrl(UrlFactory.Perimeter.AppManagement, applicationId), requestBody);
            }
            catch (Exception ex)
            {
                Logger.WriteException("while attempting to set the icon on an already existing Intune application", ex);
            }
        }

        /// <summary>
        /// Sets the value of nominated properties.
        /// </summary>
        /// <param name="app"></param>
        /// <param name="propertyNameAndValues"></param>
        public void UpdateApplicationProperties(Win32LoBApp app, Dictionary<string, string> propertyNameAndValues)
        {
            try
            {
                string applicationId = app.id;
                Logger.Write("Updating Intune application metadata. App Id:" + applicationId);

                // Each value goes through JsonConvert.ToString, which quotes and escapes it, so
                // every property is sent as a JSON string. A value of 5" (with a quote inside) is
                // emitted as the JSON string "5\"".
                string requestBody = "{\r\n \"@odata.type\": \"#microsoft.graph.win32LobApp\"";

                foreach (var kvPair in propertyNameAndValues)
                {
                    requestBody += ",\r\n" +
                                   " \"" + kvPair.Key + "\": " + JsonConvert.ToString(kvPair.Value);
                    Logger.Write(kvPair.Key + "=" + kvPair.Value);
                }
                // allowAvailableUninstall is appended from the app object only when the caller did
                // not supply it. Dictionary keys are unique, so the key still appears once, and
                // the caller's entry wins.
                if (!propertyNameAndValues.ContainsKey("allowAvailableUninstall"))
                {
                    requestBody += ",\r\n" +
                                   " \"allowAvailableUninstall\": " + app.allowAvailableUninstall.ToString().ToLower();
                    Logger.Write("allowAvailableUninstall=" + app.allowAvailableUninstall.ToString().ToLower());
                }
                requestBody += "}";
                IntuneProxy.PatchToIntune(this.UrlFact.GetUrl(UrlFactory.Perimeter.AppManagement, applicationId), requestBody);
            }
            catch (Exception ex)
            {
                // Any exception in the block, including from the patch, is only logged; callers
                // are never told the update failed.
                Logger.WriteException("while updating an already existing Intune application", ex);
            }
        }

        /// <summary>
        /// Sets the value of nominated collection properties. Each collection is written as a JSON array of strings.
        /// </summary>
        /// <param name="app"></param>
        /// <param name="propertyNameAndValues"></param>
        public void UpdateApplicationProperties(Win32LoBApp app, Dictionary<string, ICollection<string>> propertyNameAndValues)
        {
            try
            {
                string applicationId = app.id;
                Logger.Write("Updating Intune application metadata. App Id:" + applicationId);

                string requestBody = "{\r\n \"@odata.type\": \"#microsoft.graph.win32LobApp\"";

                foreach (var kvPair in propertyNameAndValues)
                {
                    // Each key opens an array, and each value is written as a quoted string
                    // followed by a comma; TrimEnd then strips the final comma. For ["a", "b"] the
                    // text grows to '"a","b",' and ends as '"a","b"]'. An empty collection leaves
                    // the text ending in a line break, so nothing is trimmed and an empty array is
                    // sent.
                    requestBody += ",\r\n" +
                                   " \"" + kvPair.Key + "\": [\r\n";
                    foreach (string value in kvPair.Value)
                    {                           
                        requestBody += "\"" + value + "\"" + ",";
                    }
                    // Remove the final trailing comma for cases where appropriate
                    requestBody = requestBody.TrimEnd([',', ' ']);
                    requestBody += "]";
                    Logger.Write(kvPair.Key + "=" + string.Join(",", kvPair.Value));
                }
                // Same allowAvailableUninstall rule as the string-valued overload: added from the
                // app unless the caller passed that key.
                if (!propertyNameAndValues.ContainsKey("allowAvailableUninstall"))
                {
                    requestBody += ",\r\n" +
                                   " \"allowAvailableUninstall\": " + app.allowAvailableUninstall.ToString().ToLower();
                    Logger.Write("allowAvailableUninstall=" + app.allowAvailableUninstall.ToString().ToLower());
                }
                requestBody += "}";
                IntuneProxy.PatchToIntune(this.UrlFact.GetUrl(UrlFactory.Perimeter.AppManagement, applicationId), requestBody);
            }
            catch (Exception ex)
            {
                Logger.WriteException("while updating an already existing Intune application", ex);
            }
        }

        /// <summary>
        /// Sets the app ids to be placed on an ESP page
        /// </summary>
        /// <param name="deviceEnrollmentConfigurationsId"></param>
        /// <param name="selectedMobileAppIds"></param>
        public void UpdateEspSelectedMobileAppIds(string deviceEnrollmentConfigurationsId, List<string> selectedMobileAppIds)
        {
            Logger.Write($"Updating DeviceEnrollmentConfiguration [EspId: {deviceEnrollmentConfigurationsId}] [selectedMobileAppIds: {string.Join(", ", selectedMobileAppIds)}]");


            // The body carries the completion-page OData type and the full selectedMobileAppIds
            // list, not a change set. Ids are quoted and joined one per line, so ["a", "b"]
            // becomes [\r\n"a",\r\n"b"\r\n]. An empty list sends an empty array.
            string requestBody = "{\r\n" +
                     " \"@odata.type\": \"#microsoft.graph.windows10EnrollmentCompletionPageConfiguration\"\r\n,";

            var selectedMobileAppIdsQuery = $"\"selectedMobileAppIds\": [\r\n{string.Join(",\r\n", selectedMobileAppIds.Select(id => $"\"{id}\""))}\r\n]";

            requestBody += selectedMobileAppIdsQuery;
            requestBody += "\r\n}";
            // This synchronous version goes through PatchToIntune;
            // UpdateEspSelectedMobileAppIdsAsync builds the identical body and sends it with
            // PatchToIntuneAsync.
            IntuneProxy.PatchToIntune(this.UrlFact.GetUrl(UrlFactory.Perimeter.DeviceEnrollmentConfigurations, deviceEnrollmentConfigurationsId), requestBody);
        }

        /// <summary>
        /// Sets the value of roleScopeTagIds for an application.
        /// </summary>
        /// <param name="app"></param>
        /// <param name="selectedRoleScopeTagIds"></param>
        public void UpdateAppRoleScopeTagIds(Win32LoBApp app, ICollection<string> selectedRoleScopeTagIds)
        {
            string applicationId = app.id;
            Logger.Write($"Updating Application role scope tags [AppId: {applicationId}] [selectedRoleScopeTagIds: {string.Join(", ", selectedRoleScopeTagIds)}]");

            // Delegates to the collection overload, so the tag ids go out as a JSON string array
            // alongside allowAvailableUninstall. Any failure is logged there rather than thrown to
            // this caller.
            UpdateApplicationProperties(app, new Dictionary<string, ICollection<string>>() { { "roleScopeTagIds", selectedRoleScopeTagIds } });
        }

        /// <summary>
        /// Returns a list of all Win32 Applications. Every request only returns a certain amount of items
        /// thus the request works with paging.
        /// </summary>
        /// <param name="requestFilter"></param>
        public async Task<List<Win32LoBApp>> GetApplicationListAsync(IRequestFilter requestFilter, int maxItems = 20)
        {
            // maxItems sets the $top page size, not a total. The private overload follows NextLink
            // until it runs out, so every matching app comes back whatever maxItems is.
            // requestFilter is appended through its string form after the page size.
            return await GetApplicationListAsync($"{this.UrlFact.GetUrl(UrlFactory.Perimeter.AppManagement, string.Empty)}?{new RequestFilter.Top(maxItems)}&{requestFilter}").ConfigureAwait(false);
        }

        private async Task<List<Win32LoBApp>> GetApplicationListAsync(string url)
        {
            List<Win32LoBApp> allApplications = new List<Win32LoBApp>();

            // Loops until NextLink is null or blank, with a blocking 20 ms sleep between pages. A
            // page with no items still advances through its NextLink.
            while (!string.IsNullOrWhiteSpace(url))
            {
                var applicationCollection = await GetApplicationCollectionAsync(url).ConfigureAwait(false);
                allApplications.AddRange(applicationCollection.Items);
                url = applicationCollection.NextLink;
                Thread.Sleep(20);
            }
            return allApplications;
        }

        private async Task<MobileAppCollection> GetApplicationCollectionAsync(string url)
        {
            return JsonConvert.DeserializeObject<MobileAppCollection>
                (await IntuneProxy.GetFromIntuneAsync(url).ConfigureAwait(false),
                this._jsonSettings);
        }

        /// <summary>
        /// Returns an application based on an Intune Id.
        /// </summary>
        /// <param name="appId"></param>
        public Win32LoBApp GetApplicationById(string appId)
        {
            // Synchronous wrapper that blocks on GetApplicationByIdAsync.
            return GetApplicationByIdAsync(appId).GetAwaiter().GetResult();

        }

        public async Task<Win32LoBApp> GetApplicationByIdAsync(string appId)
        {
            return JsonConvert.DeserializeObject<Win32LoBApp>
                (await IntuneProxy.GetFromIntuneAsync(this.UrlFact.GetUrl(UrlFactory.Perimeter.AppManagement, appId)).ConfigureAwait(false),
                    this._jsonSettings);
        }

        /// <summary>
        /// Returns the direct url to an application based on an Intune Id.
        /// </summary>
        /// <param name="appId"></param>
        public string GetApplicationURLById(string appId)
        {
            // Strips either known login authority prefix from the proxy's Authority, leaving the
            // tenant segment that goes into the admin portal link. An authority in any other form
            // is inserted unchanged.
            string tenantId = IntuneProxy.Authority.Replace(@"https://login.windows.net/", string.Empty).Replace(@"https://login.microsoftonline.com/", string.Empty);
            string url = $@"https://endpoint.microsoft.com/{tenantId}/#blade/Microsoft_Intune_Apps/SettingsMenu/0/appId/{appId}";
            return url;
        }

        /// <summary>
        /// Deletes an application based on an Intune Id.
        /// </summary>
        /// <param name="appId"></param>
        public void DeleteApplication(string appId)
        {
            // Blocks until the DELETE completes. CreateApplication also uses this as its cleanup
            // step for a staged app.
            IntuneProxy.DeleteFromIntuneAsync(this.UrlFact.GetUrl(UrlFactory.Perimeter.AppManagement, appId)).GetAwaiter().GetResult();
        }

        /// <summary>
        /// Deletes an application as a batch operation based on a list of application Intune Ids.
        /// </summary>
        /// <param name="appIDCollection"></param>
        public async Task<BatchResultCollection> DeleteApplicationAsBatchAsync(List<string> appIDCollection)
        {
            // Sends one DELETE per app id as Graph batches, processed in parallel in the same way
            // as GetManagedDeviceDetectedAppsAsync. Each batch's per-request results are gathered
            // into one BatchResultCollection.
            List<Tuple<string, string>> requests = [];
            foreach (string appid in appIDCollection)
            {
                requests.Add(new Tuple<string, string>("DELETE", "/deviceAppManagement/mobileApps/" + appid));
            }

            List<GraphBatch> batches = GraphBatchCollection.Create(requests);
            Logger.Write($"Total batches to process: {batches.Count}", Logger.Severity.Debug);

            BatchResultCollection responses = new BatchResultCollection();

            await batches.ParallelForEachAsync(async batch =>
            {
                await Task.Run(async () =>
                {
                    Stopwatch sw = Stopwatch.StartNew();

                    StringContent httpContent = new StringContent(JsonConvert.SerializeObject(batch, _jsonSettings), Encoding.UTF8, "application/json");

                    BatchResultCollection responseItems = JsonConvert.DeserializeObject<BatchResultCollection>(await IntuneProxy.PostBatchToAzureAsync(httpContent).ConfigureAwait(false), _jsonSettings);
                    responses.AddRange(responseItems.Responses);

                    sw.Stop();
                    Logger.Write($"Batch runtime: {sw.Elapsed}", Logger.Severity.Debug);
                }).ConfigureAwait(false);
            }, Environment.ProcessorCount).ConfigureAwait(false);

            return responses;
        }
        #endregion Application removal

        #region Application creation internals

        /// <summary>
        /// Tells Intune to show our app to end users by comitting the app
        /// </summary>
        /// <param name="app">app to commit</param>
        /// <param name="contentVersionId">content version to commit</param>
        private void CommitApp(Win32LoBApp app, string contentVersionId)
        {
            // Sets committedContentVersion to the new content version id. This is the last request
            // in SetApplicationContent.
            string requestBody = "{" +
                                    "\"@odata.type\": \"#microsoft.graph.win32LobApp\"," +
                                    "\"committedContentVersion\": \"" + contentVersionId + "\"" +
                                 "}";

            IntuneProxy.PatchToIntune(this.UrlFact.GetUrl(UrlFactory.Perimeter.AppManagement, app.id), requestBody);
        }

        /// <summary>
        /// creates a Win32LoBApp (application) in Intune based on the parameter object
        /// </summary>
        /// <param name="win32LoBApp">app to create</param>
        private Win32LoBApp CreateWin32LobApp(Win32LoBApp win32LoBApp)
        {
            // Posts the input app serialized with defaults left out. The reply is parsed into a
            // new object whose id every later creation step uses.
            string requestBody = JsonConvert.SerializeObject(win32LoBApp, this._jsonSettings);
            Win32LoBApp resp = JsonConvert.DeserializeObject<Win32LoBApp>(IntuneProxy.PostToIntune(this.UrlFact.GetUrl(UrlFactory.Perimeter.AppManagement, string.Empty), requestBody), this._jsonSettings);
            return resp;
        }

        /// <summary>
        /// creates a contentVersion storage for a given application. (used to store the new uploaded version of an application)
        /// </summary>
        /// <param name="appId">application id</param>
        /// <returns>the created content version</returns>
        private MobileAppContent CreateContentVersion(string appId)
        {
            // An empty JSON object is enough to create a version. The returned MobileAppContent's
            // id is the version segment in the file, upload and commit URLs.
            return JsonConvert.DeserializeObject<MobileAppContent>(IntuneProxy.PostToIntune(this.UrlFact.GetUrl(UrlFactory.Perimeter.AppManagement, appId + "/microsoft.graph.win32LobApp/contentVersions"), "{ }"), this._jsonSettings);
        }

        /// <summary>
        /// gets all currently created contentVersion for a given application.
        /// </summary>
        /// <param name="appId">application id</param>
        /// <returns>all contentVersion ids</returns>
        private ICollection<int> GetContentVersions(string appId)
        {
            // Reads the app's version list and projects each entry's id to an int.
            return JsonConvert.DeserializeObject<ContentVersions>(IntuneProxy.GetFromIntuneAsync(this.UrlFact.GetUrl(UrlFactory.Perimeter.AppManagement, appId + "/microsoft.graph.win32LobApp/contentVersions"), AlroRex.Intune.IntuneProxy.ConsistencyLevel.Default).GetAwaiter().GetResult(), _jsonSettings)
                .ContentIds.Select(id => id.id)
                .ToList();
        }

        /// <summary>
        /// gets the latest created contentVersion for an given application.
        /// </summary>
        /// <param name="appId">application id</param>
        /// <returns>found latest content version</returns>
        public int GetLatestContentVersion(string appId)
        {
            // Picks the highest numeric version id. With no content versions the int sequence is
            // empty, and Enumerable.Max throws InvalidOperationException.
            return GetContentVersions(appId).Max();
        }

        /// <summary>
        /// creates a file storage in the MobileAppContent storage space
        /// </summary>
        /// <param name="appId">application id</param>
        /// <param name="contentVersionId">content version to create this file in</param>
        /// <param name="intuneWinInfo">informations about the .intunewin file to upload</param>
        /// <param name="intuneFileSize">size (in bite) of the .intunewin file to upload</param>
        /// <returns>the newly created file</returns>
        private MobileAppContentFile CreateContentFile(string appId, string contentVersionId, IntuneWinInfo intuneWinInfo, long intuneFileSize)
        {
            // size is the unencrypted content size from the .intunewin metadata, and sizeEncrypted
            // is the packaged file's length. isDependency = false and manifest = null are left out
            // of the JSON because the settings ignore default values.
            string requestBody = JsonConvert.SerializeObject(
                new MobileAppContentFile
                {
                    isDependency = false,
                    manifest = null,
                    name = intuneWinInfo.FileName,
                    size = intuneWinInfo.UnencryptedContentSize,
                    sizeEncrypted = intuneFileSize,
                }
                , this._jsonSettings);

            MobileAppContentFile file = JsonConvert.DeserializeObject<MobileAppContentFile>(IntuneProxy.PostToIntune(this.UrlFact.GetUrl(UrlFactory.Perimeter.AppManagement, appId + "/microsoft.graph.win32LobApp/contentVersions/" + contentVersionId + "/Files"), requestBody), this._jsonSettings);

            // The POST only registers the file, which starts in the URI-pending state, so the
            // method polls until azureStorageUriRequestSuccess. The polled object, now carrying
            // azureStorageUri and its expiry time, replaces the first reply.
            file = WaitAzureUploadProcess(appId + "/microsoft.graph.win32LobApp/contentVersions/" + contentVersionId + "/Files/" + file.id,
                                          MobileAppContentFile.mobileAppContentFileUploadState.azureStorageUriRequestSuccess,
                                          MobileAppContentFile.mobileAppContentFileUploadState.azureStorageUriRequestPending);
            return file;
        }

        public string GetFileManifest(string appId)
        {
            var file = GetMobileAppContentFile(appId);
            // manifest arrives Base64-encoded; it is decoded to bytes and read as ASCII, so any
            // byte above 127 comes out as '?'. A null manifest makes Convert.FromBase64String
            // throw ArgumentNullException.
            var manifest = Encoding.ASCII.GetString(Convert.FromBase64String(file.manifest));

            return manifest;
        }

        /// <summary>
        /// Gets a Mobile App Container File for the selected app
        /// </summary>
        /// <param name="appId"></param>
        /// <returns></returns>
        public MobileAppContentFile GetMobileAppContentFile(string appId)
        {
            // Chains two lookups: the highest content version id, then a file that can be read
            // under that version.
            return GetMobileAppContentFile(appId, GetLatestContentVersion(appId));
        }

        /// <summary>
        /// Gets a Mobile App Container File for the selected app
        /// </summary>
        /// <param name="appId">application id</param>
        /// <param name="contentId"></param>
        private MobileAppContentFile GetMobileAppContentFile(string appId, int contentId)
        {
            // Lists the app's content files, then for each file id requests that file under
            // contentId. The first request that does not throw wins, and every exception is
            // discarded. If the list has no items, or every lookup throws, an ArgumentException
            // names the app and version.
            var contentFile = GetMobileAppContentFiles(appId);

            foreach (var item in contentFile.items)
            {
                try
                {
                    return GetMobileAppContentFile(appId, contentId, item.id);
                }
                catch (Exception)
                {
                }
            }

            // in case of no item found throw an exception
            throw new ArgumentException(String.Format("Cannot find the {0} associated with AppId: {1} and ContentVersion: {2}.", nameof(MobileAppContentFile), appId, contentId));
        }

        /// <summary>
        /// Gets the collection of Mobile App Container Files for a given application
        /// </summary>
        /// <param name="appId">application id</param>
        private MobileAppContentFileCollection GetMobileAppContentFiles(string appId)
        {
            // Uses the FileManagement perimeter keyed by app id, not AppManagement, with an
            // explicit Default consistency level.
            string json = IntuneProxy.GetFromIntuneAsync(this.UrlFact.GetUrl(UrlFactory.Perimeter.FileManagement, appId), AlroRex.Intune.IntuneProxy.ConsistencyLevel.Default).GetAwaiter().GetResult();
            return JsonConvert.DeserializeObject<MobileAppContentFileCollection>(json, this._jsonSettings);
        }


        /// <summary>
        /// Gets a Mobile App Container File for the selected app
        /// </summary>
        /// <param name="appId">application id</param>
        /// <param name="contentId">gets the content file for a given content id</param>
        /// <param name="contentFileId">gets a specific content file</param>
        private MobileAppContentFile GetMobileAppContentFile(string appId, int contentId, string contentFileId)
        {
            // UrlFactory receives the app id, content version and file id as separate segments for
            // the FileManagement perimeter.
            return JsonConvert.DeserializeObject<MobileAppContentFile>(IntuneProxy.GetFromIntuneAsync(this.UrlFact.GetUrl(UrlFactory.Perimeter.FileManagement, appId, contentId.ToString(), contentFileId), AlroRex.Intune.IntuneProxy.ConsistencyLevel.Default).GetAwaiter().GetResult(), this._jsonSettings);
        }

        /// <summary>
        /// Downloads and decrypt the MobileAppContent file
        /// </summary>
        /// <param name="appId">application id used to find where the encrypted .bin file is stored</param>
        /// <param name="encryptionKey">decryption key</param>
        /// <param name="initializationVector">initialization vector</param>
        /// <param name="outputFolder">folder where to store the decrypted file</param>
        public void ExtractAppContent(string appId, string encryptionKey, string initializationVector, string outputFolder)
        {
            // Prepares outputFolder: creates it if missing, otherwise deletes its files and
            // subfolders one at a time. Each failure is logged and skipped, so anything that can't
            // be removed stays beside the extracted content.
            if (!Directory.Exists(outputFolder))
            {
                Directory.CreateDirectory(outputFolder);
            }
            else
            {
                foreach (var file in Directory.GetFiles(outputFolder))
                {
                    try
                    {
                        File.Delete(file);
                    }
                    catch (Exception ex)
                    {
                        Logger.Write($"Unable to delete pre-existing file: {ex.Message}", Logger.Severity.Warning);
                    }
                }
                foreach (var dir in Directory.GetDirectories(outputFolder).Select(f => new DirectoryInfo(f)))
                {
                    try
                    {
                        dir.Delete(true);
                    }
                    catch (Exception ex)
                    {
                        Logger.Write($"Unable to delete pre-existing folder: {ex.Message}", Logger.Severity.Warning);
                    }
                }
            }

            // Both temporary files live inside outputFolder. The finally block removes them even
            // when the download, decryption or unzip fails.
            string encryptedPath = Path.Combine(outputFolder, "encryptedFile.bin");
            string decryptedPath = Path.Combine(outputFolder, "decryptedFile.bin");
            try
            {
                MobileAppContentFile appFile = GetMobileAppContentFile(appId);

                // Download, decryption and unzip run in this order, each blocking until done. The
                // key and IV are passed through exactly as the caller gave them.
                IntuneProxy.DownloadFromAzure(appFile.azureStorageUri, encryptedPath);

                IntuneWinBuilder.Decrypt(encryptedPath, encryptionKey, initializationVector, decryptedPath).GetAwaiter().GetResult();
                IntuneWinBuilder.Unzip(decryptedPath, outputFolder).GetAwaiter().GetResult();
            }
            finally
            {
                // Both deletes share one try, so if deleting the encrypted file throws, the
                // decrypted file is left in place. The failure is only logged, and an exception
                // from the try body still propagates.
                try
                {
                    File.Delete(encryptedPath);
                    File.Delete(decryptedPath);
                }
                catch (Exception ex)
                {
                    Logger.WriteException("while deleting temporary files during Intune Win32 app content extraction", ex);
                }
            }
        }
        /// <summary>
        /// Upload an app to Azure
        /// </summary>
        /// <param name="azureStorageUri">URL of the Azure Storage endpoint</param>
        /// <param name="urlExpirationDateTime">The URL expiration date and time</param>
        /// <param name="filePath">path to the encrypted .intunewin file</param>
        /// <param name="appId">app id</param>
        /// <param name="contentVersionId">content version id</param>
        /// <param name="fileId">content file id</param>
        private void UploadFileToAzure(string azureStorageUri, DateTime urlExpirationDateTime, string filePath, string appId, string contentVersionId, string fileId)
        {
            // Blocks on AzureUploader, which the two-argument constructor leaves null. The URI's
            // expiry time travels with it inside AzureStorageFile.
            AzureUploader.UploadFileAsync(new AzureStorageFile(azureStorageUri, urlExpirationDateTime, filePath, appId, contentVersionId, fileId)).GetAwaiter().GetResult();
        }

        /// <summary>
        /// Commit the content file : tell Intune this is the one we want to use for the app
        /// </summary>
        /// <param name="appId">application id</param>
        /// <param name="contentVersionId">content version id</param>
        /// <param name="contentFileId">content file id</param>
        /// <param name="intuneWinInfo">all informations about the .intune file needed by Intune</param>
        private MobileAppContentFile CommitFile(string appId, string contentVersionId, string contentFileId, IntuneWinInfo intuneWinInfo)
        {
            // Copies the encryption key, IV, file digest, digest algorithm, HMAC, HMAC key and
            // profile identifier from the .intunewin metadata into FileEncryptionInfo. The
            // serialized object is then wrapped as {"fileEncryptionInfo": ...} by string
            // concatenation.
            string requestBody = JsonConvert.SerializeObject(
                new FileEncryptionInfo()
                {
                    encryptionKey = intuneWinInfo.EncryptionKey,
                    initializationVector = intuneWinInfo.InitializationVector,
                    fileDigest = intuneWinInfo.FileDigest,
                    fileDigestAlgorithm = intuneWinInfo.FileDigestAlgorithm,
                    mac = intuneWinInfo.Hmac,
                    macKey = intuneWinInfo.HmacKey,
                    profileIdentifier = intuneWinInfo.ProfileIdentifier,
                }
                , this._jsonSettings);

            requestBody = "{\"fileEncryptionInfo\":" + requestBody + "}";

            // The POST's return value is ignored; the outcome is judged only by polling the file's
            // state. Any state other than commitFilePending or commitFileSuccess throws
            // AzureUploadException, and commitFileFailed is what SetApplicationContent's outer
            // retry acts on.
            IntuneProxy.PostToIntune(this.UrlFact.GetUrl(UrlFactory.Perimeter.AppManagement, appId + "/microsoft.graph.win32LobApp/contentVersions/" + contentVersionId + "/Files/" + contentFileId + "/commit"), requestBody);

            return WaitAzureUploadProcess(appId + "/microsoft.graph.win32LobApp/contentVersions/" + contentVersionId + "/Files/" + contentFileId,
                                          MobileAppContentFile.mobileAppContentFileUploadState.commitFileSuccess,
                                          MobileAppContentFile.mobileAppContentFileUploadState.commitFilePending);
        }

        #endregion Application creation internals

        #region Assignments

        public MobileAppAssignmentCollection GetAssignmentCollection(string appId)
        {
            Logger.Write($"Getting assignments for AppId: {appId}");
            // The synchronous version passes ConsistencyLevel.Default explicitly, whereas the
            // async overload calls the one-argument GetFromIntuneAsync.
            string json = IntuneProxy.GetFromIntuneAsync(this.UrlFact.GetUrl(UrlFactory.Perimeter.AppManagement, appId + "/assignments"), AlroRex.Intune.IntuneProxy.ConsistencyLevel.Default).GetAwaiter().GetResult();
            return JsonConvert.DeserializeObject<MobileAppAssignmentCollection>(json, this._jsonSettings);
        }

        public async Task<MobileAppAssignmentCollection> GetAssignmentCollectionAsync(string appId)
        {
            Logger.Write($"Getting assignments for AppId: {appId}");
            string json = await IntuneProxy.GetFromIntuneAsync(this.UrlFact.GetUrl(UrlFactory.Perimeter.AppManagement, appId + "/assignments")).ConfigureAwait(false);
            return JsonConvert.DeserializeObject<MobileAppAssignmentCollection>(json, this._jsonSettings);
        }

        /// <summary>
        /// Assign a group to the app
        /// </summary>
        /// <param name="appId">app's id</param>
        /// <param name="assignment">assignment to create</param>
        public MobileAppAssignment AddAssignment(string appId, MobileAppAssignment assignment)
        {
            // Clean() is called on the caller's own assignment object, not a copy, before it is
            // serialized and posted.
            assignment.Clean();

            string json = JsonConvert.SerializeObject(assignment, _jsonSettings);
            string url = this.UrlFact.GetUrl(UrlFactory.Perimeter.AppManagement, appId + "/assignments");
            return JsonConvert.DeserializeObject<MobileAppAssignment>(IntuneProxy.PostToIntune(url, json), _jsonSettings);
        }

        /// <summary>
        /// Assign a group to the app
        /// </summary>
        /// <param name="appId">app's id</param>
        /// <param name="assignments">assignments to add to the app</param>
        public List<MobileAppAssignment> AddAssignment(string appId, MobileAppAssignmentCollection assignments)
        {
            // Adds each assignment in turn, with a 2-second pause before each. A failure is logged
            // and skipped, so later assignments still go through. The returned list holds the
            // input assignments that succeeded, not Graph's replies, each with target.groupName
            // filled in.
            Logger.Write($"{assignments.Items.Count} assignments to add…");
            List<MobileAppAssignment> addedAssignments = new List<MobileAppAssignment>();
            foreach (MobileAppAssignment assignment in assignments.Items)
            {
                Thread.Sleep(2000);
                try
                {
                    MobileAppAssignment newAssignment = AddAssignment(appId, assignment);

                    // GetGroupName catches its own lookup failures and returns a fallback, so a
                    // name problem does not drop an assignment that was already created.
                    string groupName = GetGroupName(assignment.target.groupId, assignment.target.odataType);
                    assignment.target.groupName = groupName;
                    addedAssignments.Add(assignment);

                    Logger.Write($"Assignment {newAssignment.id} created with intent: {newAssignment.intent} for group: {groupName}");
                }
                catch (Exception e)
                {
                    Logger.Write($"An error occurred while adding an assignment: {e.Message}", Logger.Severity.Errors);
                }
            }
            return addedAssignments;
        }

        /// <summary>
        /// Copy assignment to an application
        /// </summary>
        /// <param name="sourceAppId">source app id</param>
        /// <param name="targetAppId">target app id</param>
        public List<MobileAppAssignment> CopyAssignments(string sourceAppId, string targetAppId)
        {
            // Reads the source app's assignments and posts each one to the target app. Every copy
            // that posts without throwing is returned with its group name filled in.
            List<MobileAppAssignment> assignments = GetAssignmentCollection(sourceAppId).Items;
            List<MobileAppAssignment> copiedAssignments = new List<MobileAppAssignment>();
            Logger.Write($"The previous release of the app is assigned to {assignments.Count} group{(assignments.Count > 1 ? "s." : ".")}");
            foreach (MobileAppAssignment assignment in assignments)
            {
                // Serialized before groupName is set below, so the posted body carries the
                // assignment exactly as it was read from the source app.
                string json = JsonConvert.SerializeObject(assignment, _jsonSettings);
                try
                {
                    string groupName = GetGroupName(assignment.target.groupId, assignment.target.odataType);
                    Logger.Write($"Assigning new application to group: '{groupName}' with intent: {assignment.intent}.");
                    IntuneProxy.PostToIntune(this.UrlFact.GetUrl(UrlFactory.Perimeter.AppManagement, targetAppId + "/assignments"), json);

                    assignment.target.groupName = groupName;
                    copiedAssignments.Add(assignment);

                    // The 2-second pause follows only successful posts; after a failed one the
                    // loop moves straight to the next assignment.
                    Thread.Sleep(2000);
                }
                catch (Exception e)
                {
                    Logger.Write($"An error occurred while assigning the new application to a group: {e.Message}", Logger.Severity.Errors);
                }
            }

            return copiedAssignments;
        }

        /// <summary>
        /// Update an application assignments
        /// </summary>
        /// <param name="appId">application id</param>
        /// <param name="currentAssignments">current application assignments</param>
        /// <param name="desiredAssignments">assignments to create after deletion</param>
        public void UpdateAssignments(string appId, List<MobileAppAssignment> currentAssignments, List<MobileAppAssignment> desiredAssignments)
        {
            // Delete-then-add: every current assignment is removed, a 5-second pause follows, then
            // each desired assignment is added. Nothing here catches exceptions, so a failure
            // stops the sequence at the point it was reached.
            foreach (var currentAssignment in currentAssignments)
            {
                DeleteAssignment(appId, currentAssignment.id);
            }
            Thread.Sleep(5000); // safe

            foreach (var desiredAssignment in desiredAssignments)
            {
                AddAssignment(appId, desiredAssignment);
            }
        }

        /// <summary>
        /// Update assignment settings in-place when possible. Avoid deleting and recreating assignments.
        /// </summary>
        /// <param name="appId"></param>
        /// <param name="currentAssignment"></param>
        /// <param name="desiredAssignmentSettings"></param>
        public void UpdateAssignmentInPlace(string appId, MobileAppAssignment currentAssignment, MobileAppAssignment desiredAssignmentSettings)
        {
            // Works only when both assignments target the same group; otherwise it logs a warning
            // and changes nothing.
            if (currentAssignment.target.groupId == desiredAssignmentSettings.target.groupId)
            {
                Logger.Write($"Updating assignment settings [AppId: {appId}] [AssignmentId: {currentAssignment.id}]");

                try
                {
                    // Because Microsoft Graph not allowing single endpoint for Update or Create of Assignment we have to get the full collection of Assignments, then
                    // Patch the collection.  Only the complete Group Collection will be accepted by Microsoft Graph. Even threat the update will be for a single Assignment item.
                    var currentMobileAppAssignments = GetAssignmentCollection(appId);

                    // The assignment is located by id in a fresh copy of the collection. If it is
                    // no longer there, nothing is posted.
                    var currentMobileAppAssignment = currentMobileAppAssignments.Items.FirstOrDefault(a => a.id == currentAssignment.id);
                    if (currentMobileAppAssignment == null)
                    {
                        Logger.Write($"Unable to identify an existing assignment to update with assignmentId {currentAssignment.id} - no changes will be made", Logger.Severity.Errors);

                        return;
                    }

                    // Null desired settings clear the current settings. Otherwise
                    // installTimeSettings comes from the desired side only when the current
                    // assignment has none, so an existing install time is kept. Notifications,
                    // restart settings and delivery optimization priority are overwritten from the
                    // desired settings. Intent and target are left as they are.
                    if (desiredAssignmentSettings.settings == null)
                    {
                        currentMobileAppAssignment.settings = null;
                    }
                    else
                    {
                        if (currentMobileAppAssignment.settings.installTimeSettings == null && desiredAssignmentSettings.settings.installTimeSettings != null)
                        {
                            desiredAssignmentSettings.settings.installTimeSettings.SetToFixeDate();
                            currentMobileAppAssignment.settings.installTimeSettings = desiredAssignmentSettings.settings.installTimeSettings;
                        }

                        currentMobileAppAssignment.settings.notifications = desiredAssignmentSettings.settings.notifications;
                        currentMobileAppAssignment.settings.restartSettings = desiredAssignmentSettings.settings.restartSettings;
                        currentMobileAppAssignment.settings.deliveryOptimizationPriority = desiredAssignmentSettings.settings.deliveryOptimizationPriority;
                    }


                    // The whole collection, with only this one assignment changed, is posted to
                    // the app's assign action as {mobileAppAssignments: [...]}. Errors anywhere in
                    // this block are logged and not rethrown.
                    var jsonPayload = JsonConvert.SerializeObject(new
                    {
                        mobileAppAssignments = currentMobileAppAssignments.Items
                    }, _jsonSettings);

                    Logger.Write(jsonPayload.ToString(), Logger.Severity.Debug);

                    IntuneProxy.PostToIntuneAsync(this.UrlFact.GetUrl(UrlFactory.Perimeter.AppManagement, appId + @"/assign"), jsonPayload).GetAwaiter().GetResult();
                }
                catch (Exception ex)
                {
                    Logger.Write($"An error occurred while updating the assignment settings: {ex.Message}", Logger.Severity.Errors);
                }
            }
            else
            {
                Logger.Write("It is not possible to update an assignment in place for mismatched groupId", Logger.Severity.Warning);
            }
        }

        /// <summary>
        /// Yield a complete new set of Assignments with specified settings which overwrite existing Assignments intented values.
        /// </summary>
        /// <param name="appid"></param>
        /// <param name="desiredAssignments"></param>
        public void UpdateAssignmentsInPlace(string appid, List<MobileAppAssignment> desiredAssignments)
        {
            // Posts the given list in one assign call as the app's whole assignment set, with no
            // merge against current assignments. Exceptions propagate to the caller.
            var jsonPayload = JsonConvert.SerializeObject(new
            {
                mobileAppAssignments = desiredAssignments
            }, _jsonSettings);

            Logger.Write($"Updating assignments for AppId: {appid}");
            Logger.Write(jsonPayload.ToString(), Logger.Severity.Debug);
            IntuneProxy.PostToIntuneAsync(this.UrlFact.GetUrl(UrlFactory.Perimeter.AppManagement, appid + @"/assign"), jsonPayload).GetAwaiter().GetResult();
        }

        /// <summary>
        /// Delete an assignment
        /// </summary>
        /// <param name="appId">application id</param>
        public void DeleteAssignment(string appId)
        {
            try
            {
                // Removes every assignment of the app one at a time, with a 2-second pause after
                // each. A failure on one assignment is logged and the loop continues; a failure
                // fetching the list is logged and ends the call.
                List<MobileAppAssignment> assignments = GetAssignmentCollection(appId).Items;
                Logger.Write($"{assignments.Count} assignments to delete.");
                foreach (MobileAppAssignment assignment in assignments)
                {
                    try
                    {
                        string groupName = GetGroupName(assignment.target.groupId, assignment.target.odataType);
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
        /// Delete an application assignment
        /// </summary>
        /// <param name="appId">application id on which to remove the assignment</param>
        /// <param name="assignmentId">assignment id to remove of the application</param>
        public void DeleteAssignment(string appId, string assignmentId)
        {
            // Single DELETE that blocks until done; exceptions propagate to the caller.
            IntuneProxy.DeleteFromIntuneAsync(this.UrlFact.GetUrl(UrlFactory.Perimeter.AppManagement, appId + "/assignments/" + assignmentId)).GetAwaiter().GetResult();
        }

        /// <summary>
        /// Recreate an application assignment
        /// </summary>
        /// <param name="applicationId"></param>
        /// <param name="currentAssignment"></param>
        /// <param name="desiredAssignmentSettings"></param>
        public void RecreateAssignment(string applicationId, MobileAppAssignment currentAssignment, MobileAppAssignment desiredAssignmentSettings)
        {
            try
            {
                // Recreation requires both assignments to target the same group. The delete runs
                // before the add, so if the add fails the old assignment is already gone and the
                // exception is only logged.
                if (currentAssignment.target.groupId == desiredAssignmentSettings.target.groupId)
                {
                    Logger.Write($"Removing existing assignment [AssignmentId: {currentAssignment.id}]");
                    DeleteAssignment(applicationId, currentAssignment.id);
                    // The group name is resolved only for the log line; a lookup failure returns a
                    // fallback name instead of throwing.
                    string groupName = GetGroupName(desiredAssignmentSettings.target.groupId, desiredAssignmentSettings.target.odataType);
                    MobileAppAssignment newAssignment = AddAssignment(applicationId, desiredAssignmentSettings);
                    Logger.Write($"Assignment {newAssignment.id} created with intent: {newAssignment.intent} for group: {groupName}");
                }
                else
                {
                    Logger.Write($"The group id provided for assignment recreation do not match: [CurrentAssignmentGroupId: {currentAssignment.target.groupId}] [DesiredAssignmentGroupId: {desiredAssignmentSettings.target.groupId}]", Logger.Severity.Errors);
                    return;
                }
            }
            catch (Exception ex)
            {
                Logger.WriteException("while recreating an assignment", ex);
                return;
            }
        }

        #endregion Assignments

        #region Group communication

        /// <summary>
        /// gets the name of a group, given its id. If name is not known because group is special (like 'All Users') defaultName parameter 
        /// should be given the name of the group, to be used in such cases.
        /// </summary>
        /// <param name="groupId">azure group id</param>
        /// <returns>group display name</returns>
        public string GetGroupName(string groupId)
        {
            // Passes an empty default, so a failed lookup returns string.Empty. The fallback
            // defaultName ?? groupId yields '' rather than the id, because '' is not null.
            return GetGroupName(groupId, string.Empty);

        }
        /// <summary>
        /// gets the name of a group, given its id. If name is not known because group is special (like 'All Users') defaultName parameter 
        /// should be given the name of the group, to be used in such cases.
        /// </summary>
        /// <param name="groupId">azure group id</param>
        /// <param name="defaultName">default name if path for other fallback groups</param>
        /// <returns>group display name</returns>
        public string GetGroupName(string groupId, string defaultName)
        {
            // With no group id, defaultName is treated as the target's OData type. The all-devices
            // and all-licensed-users types map to readable names, and any other value is returned
            // as is. GetGroupName(null, "#microsoft.graph.allDevicesAssignmentTarget") therefore
            // returns "All Devices" without a request.
            if (string.IsNullOrEmpty(groupId) && !string.IsNullOrEmpty(defaultName))
            {
                return defaultName switch
                {
                    "#microsoft.graph.allDevicesAssignmentTarget" => "All Devices",
                    "#microsoft.graph.allLicensedUsersAssignmentTarget" => "All Users",
                    _ => defaultName,
                };
            }
            try
            {
                // Any failure, such as an unknown id or a reply that parses to null, is logged and
                // falls through to the fallback return.
                AzureGroup group = JsonConvert.DeserializeObject<AzureGroup>(IntuneProxy.GetFromIntuneAsync(this.UrlFact.GetUrl(UrlFactory.Perimeter.Groups, groupId), AlroRex.Intune.IntuneProxy.ConsistencyLevel.Default).GetAwaiter().GetResult(), this._jsonSettings);
                return group.displayName;
            }
            catch (Exception ex)
            {
                Logger.WriteException("while getting the entra group based on the groupId of " + groupId, ex);
            }

            // Fallback order is defaultName, then groupId, then empty. A non-null defaultName wins
            // even when it holds an OData type string, so a failed lookup for a group target
            // returns that type string.
            return defaultName ?? groupId ?? string.Empty;
        }

        /// <summary>
        /// gets the name of a group, given its id. If name is not known because group is special (like 'All Users') defaultName parameter 
        /// should be given the name of the group, to be used in such cases.
        /// </summary>
        /// <param name="groupId">azure group id</param>
        /// <returns>group display name</returns>
        public async Task<string> GetGroupNameAsync(string groupId)
        {
            return await GetGroupNameAsync(groupId, string.Empty).ConfigureAwait(false);
        }
        /// <summary>
        /// gets the name of a group, given its id. If name is not known because group is special (like 'All Users') defaultName parameter 
        /// should be given the name of the group, to be used in such cases.
        /// </summary>
        /// <param name="groupId">azure group id</param>
        /// <param name="defaultName">default name if path for other fallback groups</param>
        /// <returns>group display name</returns>
        public async Task<string> GetGroupNameAsync(string groupId, string defaultName)
        {
            // Same decision steps as GetGroupName(string, string), but awaited, and only the
            // exception message is logged.
            if (string.IsNullOrEmpty(groupId) && !string.IsNullOrEmpty(defaultName))
            {
                return defaultName switch
                {
                    "#microsoft.graph.allDevicesAssignmentTarget" => "All Devices",
                    "#microsoft.graph.allLicensedUsersAssignmentTarget" => "All Users",
                    _ => defaultName,
                };
            }

            try
            {
                AzureGroup group = JsonConvert.DeserializeObject<AzureGroup>(await IntuneProxy.GetFromIntuneAsync(this.UrlFact.GetUrl(UrlFactory.Perimeter.Groups, groupId)).ConfigureAwait(false), this._jsonSettings);
                return group.displayName;
            }
            catch (Exception ex)
            {
                Logger.Write(ex.Message, Logger.Severity.Errors);
            }

            return defaultName ?? (groupId ?? string.Empty);
        }

        /// <summary>
        /// gets a list of group matching the given string
        /// </summary>
        /// <param name="partOfTheName">part of the group display name to search</param>
        /// <param name="stringOperator">search criteria (start with / end with / equal / contains)</param>
        /// <returns>a list of found groups</returns>
        public AzureGroupCollection SearchSecurityGroup(string partOfTheName, RequestFilter.FilterDisplayName.Operator stringOperator)
        {
            // A Contains search is sent with the Eventual consistency level; every other operator
            // uses Default. The page size is 999 and only the first page is returned; more pages
            // come through GetSecurityGroupCollection(nextLink).
            IntuneProxy.ConsistencyLevel consistencyLevel = AlroRex.Intune.IntuneProxy.ConsistencyLevel.Default;
            if (stringOperator == RequestFilter.FilterDisplayName.Operator.Contains)
            {
                consistencyLevel = AlroRex.Intune.IntuneProxy.ConsistencyLevel.Eventual;
            }
            return GetAzureSecurityGroupCollection($"{this.UrlFact.GetUrl(UrlFactory.Perimeter.Groups, string.Empty)}?{new RequestFilter.FilterDisplayName(partOfTheName, stringOperator)}&{new RequestFilter.Top(999)}", consistencyLevel);
        }

        /// <summary>
        /// Gets a list of all groups
        /// </summary>
        /// <returns>a list of found groups</returns>
        public AzureGroupCollection GetSecurityGroupCollection()
        {
            // Returns only the first page of all groups, 999 per page; callers continue with the
            // NextLink overload.
            return GetAzureSecurityGroupCollection($"{this.UrlFact.GetUrl(UrlFactory.Perimeter.Groups, string.Empty)}?{new RequestFilter.Top(999)}");
        }

        /// <summary>
        /// Gets next pack of security groups given a next link
        /// </summary>
        /// <param name="nextLink">next link to query</param>
        /// <returns>the result of the next request</returns>
        public AzureGroupCollection GetSecurityGroupCollection(string nextLink)
        {
            return GetAzureSecurityGroupCollection(nextLink);
        }

        /// <summary>
        /// Gets an azure security groups collection; this can then be enumerated to get all the pages managed by Azure
        /// </summary>
        /// <param name="url">url to use to query groups</param>
        /// <returns>the query result</returns>
        private AzureGroupCollection GetAzureSecurityGroupCollection(string url, IntuneProxy.ConsistencyLevel level = AlroRex.Intune.IntuneProxy.ConsistencyLevel.Default)
        {
            string json = IntuneProxy.GetFromIntuneAsync(url, level).GetAwaiter().GetResult();
            return JsonConvert.DeserializeObject<AzureGroupCollection>(json, this._jsonSettings);
        }

        /// <summary>
        /// creates a Security Group in Azure
        /// </summary>
        /// <param name="group">group to create</param>
        /// <returns>the created group</returns>
        public AzureGroup CreateSecurityGroup(AzureGroup group)
        {
            // Posts the group as JSON and returns Graph's reply parsed as AzureGroup.
            string requestBody = JsonConvert.SerializeObject(group, this._jsonSettings);
            return JsonConvert.DeserializeObject<AzureGroup>(IntuneProxy.PostToIntune(this.UrlFact.GetUrl(UrlFactory.Perimeter.Groups, string.Empty), requestBody), this._jsonSettings);
        }

        public List<AzureDirectoryObject> GetGroupMembers(string groupId)
        {
            // Fetches one page of up to 999 members and deserializes it with
            // AzureDirectoryObjectDeserializer instead of _jsonSettings. No paging follows, so
            // only that first page is returned.
            return JsonConvert.DeserializeObject<List<AzureDirectoryObject>>(IntuneProxy.GetFromIntuneAsync(this.UrlFact.GetUrl(UrlFactory.Perimeter.Groups, $"{groupId}/members?{new RequestFilter.Top(999)}"), AlroRex.Intune.IntuneProxy.ConsistencyLevel.Default).GetAwaiter().GetResult(), new AzureDirectoryObjectDeserializer());
        }

        #endregion Group communication

        #region Filters retrieval

        /// <summary>
        /// gets a list of filters matching the given string
        /// </summary>
        /// <param name="partOfTheName">part of the filter display name to search</param>
        /// <param name="stringOperator">search criteria (start with / end with / equal / contains)</param>
        /// <returns>a list of found filters</returns>
        public AzureFilterObjectCollection SearchFilterGroup(string partOfTheName, RequestFilter.FilterDisplayName.Operator stringOperator)
        {
            // Same consistency rule as SearchSecurityGroup (Eventual only for Contains), applied
            // to the filters endpoint.
            IntuneProxy.ConsistencyLevel consistencyLevel = AlroRex.Intune.IntuneProxy.ConsistencyLevel.Default;
            if (stringOperator == RequestFilter.FilterDisplayName.Operator.Contains)
            {
                consistencyLevel = AlroRex.Intune.IntuneProxy.ConsistencyLevel.Eventual;
            }
            return GetAzureFilterCollection($"{this.UrlFact.GetUrl(UrlFactory.Perimeter.Filters, string.Empty)}?{new RequestFilter.FilterDisplayName(partOfTheName, stringOperator)}&{new RequestFilter.Top(999)}", consistencyLevel);
        }

        /// <summary>
        /// Gets a list of all filters
        /// </summary>
        /// <returns>a list of found filters</returns>
        public AzureFilterObjectCollection GetFilterCollection()
        {
            // Unlike the search, the full listing is limited to filters for the windows10AndLater
            // platform, with up to 999 per page.
            RequestFilterBuilder builder = new RequestFilterBuilder()
                .AddFilter(new RequestFilter.Top(999))
                .AddFilter(new RequestFilter.FilterPlatform(new List<AzureFilterObject.DevicePlatformType> { AzureFilterObject.DevicePlatformType.windows10AndLater }));

            return GetAzureFilterCollection($"{this.UrlFact.GetUrl(UrlFactory.Perimeter.Filters, string.Empty)}?{builder.Build()}");
        }

        /// <summary>
        /// Gets next pack of filters given a next link
        /// </summary>
        /// <param name="nextLink">next link to query</param>
        /// <returns>the result of the next request</returns>
        public AzureFilterObjectCollection GetFilterCollection(string nextLink)
        {
            return GetAzureFilterCollection(nextLink);
        }

        public AzureFilterObject GetFilterById(string filterId)
        {
            return GetAzureFilterById(this.UrlFact.GetUrl(UrlFactory.Perimeter.Filters, filterId) ?? string.Empty);
        }

        /// <summary>
        /// Gets an azure filters collection; this can then be enumerated to get all the pages managed by Azure
        /// </summary>
        /// <param name="url">url to use to query filters</param>
        /// <param name="level">Consistency level header value</param>
        /// <returns>the query result</returns>
        private AzureFilterObjectCollection GetAzureFilterCollection(string url, IntuneProxy.ConsistencyLevel level = AlroRex.Intune.IntuneProxy.ConsistencyLevel.Default)
        {
            Logger.Write($"Getting Azure filter collection from: {url}", Logger.Severity.Debug);
            string json = IntuneProxy.GetFromIntuneAsync(url, level).GetAwaiter().GetResult();
            return JsonConvert.DeserializeObject<AzureFilterObjectCollection>(json, this._jsonSettings);
        }

        private AzureFilterObject GetAzureFilterById(string url, IntuneProxy.ConsistencyLevel level = AlroRex.Intune.IntuneProxy.ConsistencyLevel.Default)
        {
            string json = IntuneProxy.GetFromIntuneAsync(url, level).GetAwaiter().GetResult();
            return JsonConvert.DeserializeObject<AzureFilterObject>(json, this._jsonSettings);
        }
        #endregion Filters retrieval

        #region App categories

        public string GetNotes(string appId)
        {
            // Loads the whole app to read one field, and blocks the calling thread while doing so.
            var app = GetApplicationById(appId);
            return app.notes;
        }


        /// <summary>
        /// Assigns a category to an application
        /// </summary>
        /// <param name="appId">application id to assign</param>
        /// <param name="categoryId">category id to assign on the application</param>
        public void AssignAppCategory(string appId, string categoryId)
        {
            if (appId == null)
            {
                throw new ArgumentNullException(nameof(appId));
            }
            if (categoryId == null)
            {
                throw new ArgumentNullException(nameof(categoryId));
            }

            // Checks the current assignment with an extra GET and posts only when the category is
            // missing, so repeating the call does not post a second time. The body is a $ref
            // pointing at the category's Graph beta resource, posted to the app's categories
            // collection.
            if (IsAppCategoryAssigned(categoryId, appId))
            {
                Logger.Write("[" + categoryId + "] is already assigned to AppId: [" + appId + "]", Logger.Severity.Debug);
            }
            else
            {
                Logger.Write("Assigning AppCategory: [" + categoryId + "] to [" + appId + "]");

                string requestBody = "{\"@odata.id\":\"https://graph.microsoft.com/beta/deviceAppManagement/mobileAppCategories/" + categoryId + "\"}";

                string url = this.UrlFact.GetUrl(UrlFactory.Perimeter.Categories, appId) + "/$ref";
                IntuneProxy.PostToIntune(url, requestBody);
            }
        }

        /// <summary>
        /// Assigns a category to an application
        /// </summary>
        /// <param name="appId">application id to assign</param>
        /// <param name="category">category to (un)assign for the desired app</param>
        /// <param name="checkIfAlreadyAssigned">indicates whether the category should be checked for existing assignment (to avoid duplicate handling) or not. Set to false to disregard potential unwanted extra API calls.</param>
        public void AssignAppCategory(string appId, MobileAppCategory category, bool checkIfAlreadyAssigned)
        {
            if (appId == null)
            {
                throw new ArgumentNullException(nameof(appId));
            }
            if (category == null)
            {
                throw new ArgumentNullException(nameof(category));
            }

            // With checkIfAlreadyAssigned set to false, the post is sent without the lookup,
            // saving one GET per category; a category that is already assigned is then posted
            // again.
            if (checkIfAlreadyAssigned && IsAppCategoryAssigned(category, appId))
            {
                Logger.Write("[" + category.displayName + "] is already assigned to AppId: " + appId, Logger.Severity.Debug);
            }
            else
            {
                Logger.Write("Assigning AppCategory: [" + category.displayName + "] to [" + appId + "]");

                string requestBody = "{\"@odata.id\":\"https://graph.microsoft.com/beta/deviceAppManagement/mobileAppCategories/" + category.id + "\"}";

                string url = this.UrlFact.GetUrl(UrlFactory.Perimeter.Categories, appId) + "/$ref";
                IntuneProxy.PostToIntune(url, requestBody);
            }
        }

        /// <summary>
        /// Copy an application categories to another one
        /// </summary>
        /// <param name="sourceCategories">source application category</param>
        /// <param name="destinationAppId">application to where to copy categories</param>
        /// <param name="checkIfAlreadyAssigned">indicates whether the category should be checked for existing assignment (to avoid duplicate handling) or not. Set to false to disregard potential unwanted extra API calls.</param>
        public List<MobileAppCategory> CopyAppCategories(MobileAppCategoryCollection sourceCategories, string destinationAppId, bool checkIfAlreadyAssigned)
        {
            List<MobileAppCategory> appCategories = new List<MobileAppCategory>();
            Logger.Write("Copying Categories to [" + destinationAppId + "]");
            try
            {
                // Each category is assigned independently: a failure is logged and the next one is
                // tried. Only categories that posted without throwing are returned.
                foreach (var category in sourceCategories.Items)
                {
                    try
                    {
                        AssignAppCategory(destinationAppId, category, checkIfAlreadyAssigned);
                        appCategories.Add(category);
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
            return appCategories;
        }

        /// <summary>
        /// Create an app category
        /// </summary>
        /// <param name="categoryName">category name</param>
        /// <returns>the newly created category</returns>
        public MobileAppCategory CreateAppCategory(string categoryName)
        {
            // Rejects null or empty names. Unlike CreateAppCategoryAsync, a whitespace-only name
            // passes this check.
            if (string.IsNullOrEmpty(categoryName))
            {
                throw new ArgumentException();
            }

            MobileAppCategory category = new MobileAppCategory
            {
                displayName = categoryName
            };

            return CreateAppCategory(category);
        }

        /// <summary>
        /// Create an app category
        /// </summary>
        /// <param name="categoryName">category name</param>
        /// <returns>the newly created category</returns>
        public async Task<MobileAppCategory> CreateAppCategoryAsync(string categoryName)
        {
            if (string.IsNullOrWhiteSpace(categoryName))
            {
                throw new ArgumentException("The parameter cannot be null, empty or whitespace.", nameof(categoryName));
            }

            MobileAppCategory category = new()
            {
                displayName = categoryName
            };

            return await CreateAppCategoryAsync(category).ConfigureAwait(false);
        }

        /// <summary>
        /// Create an application category
        /// </summary>
        /// <param name="category">category to create</param>
        /// <returns>the newly create category</returns>
        public MobileAppCategory CreateAppCategory(MobileAppCategory category)
        {
            if (category == null)
            {
                throw new ArgumentNullException(nameof(category));
            }
            Logger.Write("Creating App Category: [" + category.displayName + "]");
            string requestBody = JsonConvert.SerializeObject(category, this._jsonSettings);

            // The returned category is parsed from the POST reply. After the pause, the whole
            // category cache is reloaded so that AppCategories and GetAppCategoryByName include
            // the new entry.
            MobileAppCategory newCategory = JsonConvert.DeserializeObject<MobileAppCategory>(IntuneProxy.PostToIntune(this.UrlFact.GetUrl(UrlFactory.Perimeter.Categories, string.Empty), requestBody), this._jsonSettings);
            Thread.Sleep(2000); // we wait a few seconds for the server to properly index the category before refreshing
            RefreshAppCategories();
            return newCategory;
        }

        /// <summary>
        /// Create an application category
        /// </summary>
        /// <param name="category">category to create</param>
        /// <returns>the newly create category</returns>
        public async Task<MobileAppCategory> CreateAppCategoryAsync(MobileAppCategory category)
        {
            if (category == null)
            {
                throw new ArgumentNullException(nameof(category));
            }

            // Async counterpart of CreateAppCategory: same post, 2-second pause and cache reload,
            // awaited instead of blocking.
            Logger.Write($"Creating App Category: [{category.displayName}]");
            string requestBody = JsonConvert.SerializeObject(category, this._jsonSettings);
            HttpResponseMessage response = await IntuneProxy.PostToIntuneAsync(this.UrlFact.GetUrl(UrlFactory.Perimeter.Categories, string.Empty), requestBody).ConfigureAwait(false);
            string responseString = await response.Content.ReadAsStringAsync();
            MobileAppCategory newCategory = JsonConvert.DeserializeObject<MobileAppCategory>(responseString, this._jsonSettings);

            // we wait a few seconds for the server to properly index the category before refreshing
            await Task.Delay(2000);
            await RefreshAppCategoriesAsync().ConfigureAwait(false);
            return newCategory;
        }

        /// <summary>
        /// Delete an application category
        /// </summary>
        /// <param name="categoryId">category id</param>
        public void DeleteAppCategory(string categoryId)
        {
            if (categoryId == null)
            {
                throw new ArgumentNullException(nameof(categoryId));
            }
            Logger.Write("Deleting App Category: " + categoryId);

            // The category id is appended to the category collection URL; the cache is reloaded
            // after the pause below.
            IntuneProxy.DeleteFromIntuneAsync(this.UrlFact.GetUrl(UrlFactory.Perimeter.Categories, string.Empty)
                + "/" + categoryId).GetAwaiter().GetResult();
            Thread.Sleep(2000); // we wait a few seconds for the server to properly index the deletion before refreshing
            RefreshAppCategories();
        }

        /// <summary>
        /// Returns an app category looking up its name
        /// </summary>
        /// <param name="categoryName">category name</param>
        /// <param name="createIfMissing">flag indicate if we want to create the resource if missing</param>
        /// <returns>found category</returns>
        private MobileAppCategory GetAppCategoryByName(string categoryName, bool createIfMissing)
        {
            if (categoryName == null)
            {
                throw new ArgumentNullException(nameof(categoryName));
            }

            // Searches the cached AppCategories, loading it on first use. string.Compare with
            // ignoreCase set to true makes 'Tools' match 'tools', and the first match wins.
            foreach (MobileAppCategory category in AppCategories.Items)
            {
                if (string.Compare(category.displayName, categoryName, true) == 0)
                {
                    return category;
                }
            }

            // When nothing matches and creation is allowed, CreateAppCategory creates the category
            // and refreshes the cache. Otherwise ArgumentOutOfRangeException names the missing
            // display name.
            if (createIfMissing)
            {
                // we create the missing category and return it
                return CreateAppCategory(new MobileAppCategory
                {
                    displayName = categoryName
                });
            }
            else
            {
                throw new ArgumentOutOfRangeException(nameof(categoryName), "None of the MobileAppCategories match the given DisplayName: " + categoryName);
            }
        }

        /// <summary>
        /// Gets all available categories
        /// </summary>
        /// <returns>every categories</returns>
        private MobileAppCategoryCollection GetAppCategories()
        {
            // Blocking fetch of all categories with no paging, so the cache holds whatever a
            // single reply contains.
            string json = IntuneProxy.GetFromIntuneAsync(this.UrlFact.GetUrl(UrlFactory.Perimeter.Categories, string.Empty), AlroRex.Intune.IntuneProxy.ConsistencyLevel.Default).GetAwaiter().GetResult();
            return JsonConvert.DeserializeObject<MobileAppCategoryCollection>(json, this._jsonSettings);
        }

        /// <summary>
        /// Gets all categories for a given app
        /// </summary>
        /// <param name="appId">application id</param>
        /// <returns>a collection of app categories</returns>
        public MobileAppCategoryCollection GetAppCategories(string appId)
        {
            if (appId == null)
            {
                throw new ArgumentNullException(nameof(appId));
            }
            // Reads the categories attached to one app, using the Categories perimeter keyed by
            // app id.
            string json = IntuneProxy.GetFromIntuneAsync(this.UrlFact.GetUrl(UrlFactory.Perimeter.Categories, appId), AlroRex.Intune.IntuneProxy.ConsistencyLevel.Default).GetAwaiter().GetResult();
            return JsonConvert.DeserializeObject<MobileAppCategoryCollection>(json, this._jsonSettings);
        }

        /// <summary>
        /// Verifies if a category is already assigned to given app
        /// </summary>
        /// <param name="category">category to search for</param>
        /// <param name="appId">application id</param>
        /// <returns>true if category already assigned to the app</returns>
        public bool IsAppCategoryAssigned(MobileAppCategory category, string appId)
        {
            Logger.Write("Checking if an AppCategory is already assigned: [" + category.displayName + "] [" + appId + "]", Logger.Severity.Debug);
            return IsAppCategoryAssigned(category.id, appId);
        }

        /// <summary>
        /// Verifies if a category is already assigned to given app
        /// </summary>
        /// <param name="categoryId">category id to look for</param>
        /// <param name="appId">application id</param>
        /// <returns>true if category already assigned to the app</returns>
        public bool IsAppCategoryAssigned(string categoryId, string appId)
        {
            // Issues a fresh GET on every call and compares ids case-insensitively; the
            // AppCategories cache is not consulted.
            foreach (MobileAppCategory category in GetAppCategories(appId).Items)
            {
                if (string.Compare(category.id, categoryId, true) == 0)
                {
                    return true;
                }
            }
            return false;
        }

        /// <summary>
        /// Refreshes categories alwas holded in memory
        /// </summary>
        public void RefreshAppCategories()
        {
            _appCategories = GetAppCategories();
        }

        /// <summary>
        /// Refreshes categories alwas holded in memory
        /// </summary>
        public async Task RefreshAppCategoriesAsync()
        {
            _appCategories = await GetAppCategoriesAsync().ConfigureAwait(false);
        }

        /// <summary>
        /// Gets all available categories
        /// </summary>
        /// <returns>every categories</returns>
        private async Task<MobileAppCategoryCollection> GetAppCategoriesAsync()
        {
            string json = await IntuneProxy.GetFromIntuneAsync(this.UrlFact.GetUrl(UrlFactory.Perimeter.Categories, string.Empty)).ConfigureAwait(false);
            return JsonConvert.DeserializeObject<MobileAppCategoryCollection>(json, this._jsonSettings);
        }

        /// <summary>
        /// Unassigns a category on a given app
        /// </summary>
        /// <param name="appId">application id</param>
        /// <param name="category">category to unassign</param>
        public void UnassignAppCategory(string appId, MobileAppCategory category)
        {
            if (appId == null)
            {
                throw new ArgumentNullException(nameof(appId));
            }
            if (category == null)
            {
                throw new ArgumentNullException(nameof(category));
            }

            // Deletes the $ref only after confirming the category is assigned, so an unassigned
            // category costs one GET and no DELETE.
            if (!IsAppCategoryAssigned(category, appId))
            {
                Logger.Write("[" + category.displayName + "] is not assigned to this AppId " + appId, Logger.Severity.Debug);
            }
            else
            {
                Logger.Write("[" + category.displayName + "] will be unassigned from AppId " + appId);
                string url = this.UrlFact.GetUrl(UrlFactory.Perimeter.Categories, appId) + "/" + category.id + "/$ref";

                IntuneProxy.DeleteFromIntuneAsync(url).GetAwaiter().GetResult();
            }
        }

        /// <summary>
        /// Batches one GET per app that expands categories and selects only id and categories. The
        /// batches run concurrently, and each reply's MobileAppCategoryCollection is collected
        /// under a lock, so results arrive in completion order rather than app order.
        /// </summary>
        public async Task<List<MobileAppCategoryCollection>> GetAppCategoriesAsync(List<Win32LoBApp> applicationList)
        {
            Logger.Write($"Retrieving App categories for {applicationList.Count} applications.", Logger.Severity.Debug);
            List<Tuple<string, string>> requests = [];
            foreach (var app in applicationList)
            {
                requests.Add(new Tuple<string, string>("GET", "/deviceAppManagement/mobileApps/" + app.id + @"?$expand=categories&$select=id,categories"));
            }

            List<GraphBatch> batches = GraphBatchCollection.Create(requests);
            List<MobileAppCategoryCollection> result = new List<MobileAppCategoryCollection>();

            await batches.ParallelForEachAsync(async batch =>
            {
                await Task.Run(async () =>
                {
                    StringContent httpContent = new StringContent(JsonConvert.SerializeObject(batch, _jsonSettings), Encoding.UTF8, "application/json");

                    GraphBatchResponseCollection<AppCategoriesResponse, MobileAppCategoryCollection> responses = JsonConvert.DeserializeObject<GraphBatchResponseCollection<AppCategoriesResponse, MobileAppCategoryCollection>>(await IntuneProxy.PostBatchToAzureAsync(httpContent).ConfigureAwait(false), _jsonSettings);
                    lock (result) result.AddRange(responses.GetSummary());
                }).ConfigureAwait(false);
            }, Environment.ProcessorCount).ConfigureAwait(false);
            Logger.Write($"{result.Count} App category collections retrieved.", Logger.Severity.Debug);
            return result;
        }
        #endregion App categories


        #region Role scope tags

        /// <summary>
        /// Gets all value for the RoleScopeTags endpoint and handles depaging.
        /// </summary>
        /// <returns></returns>
        public async Task<List<RoleScopeTag>> GetRoleScopeTagsAsync()
        {
            Logger.Write("Quering Microsoft Graph for Role Scope Tags.");
            List<RoleScopeTag> roleScopeTags = [];

            // Reads every role scope tag page and skips items with a blank id. The result is only
            // returned, not stored; RefreshRoleScopeTagsAsync stores it.
            var roleScopeTagCollection = await GetRoleScopeTagCollectionAsync(this.UrlFact.GetUrl(UrlFactory.Perimeter.RoleScopeTag, string.Empty) ?? string.Empty).ConfigureAwait(false);
            foreach (var item in roleScopeTagCollection.Items)
            {
                if (!string.IsNullOrWhiteSpace(item.id))
                {
                    roleScopeTags.Add(item);
                }
            }
            string nextRequestUrl = roleScopeTagCollection.NextLink;
            while (!string.IsNullOrWhiteSpace(nextRequestUrl))
            {
                roleScopeTagCollection = await GetRoleScopeTagCollectionAsync(roleScopeTagCollection.NextLink).ConfigureAwait(false);
                nextRequestUrl = roleScopeTagCollection.NextLink;
                foreach (var item in roleScopeTagCollection.Items)
                {
                    if (!string.IsNullOrWhiteSpace(item.id))
                    {
                        roleScopeTags.Add(item);
                    }
                }
            }

            return roleScopeTags;
        }

        private async Task<RoleScopeTagCollection> GetRoleScopeTagCollectionAsync(string url)
        {
            return JsonConvert.DeserializeObject<RoleScopeTagCollection>(await IntuneProxy.GetFromIntuneAsync(url).ConfigureAwait(false),
                this._jsonSettings);
        }

        /// <summary>
        /// Gets the role scope tags of an application.  
        /// </summary>
        /// <param name="appId"></param>
        /// <returns></returns>
        public async Task<RoleScopeTagCollection> GetRoleScopeTagsAsync(string appId, bool refreshRoleScopeTags = false)
        {
            if (appId == null)
            {
                throw new ArgumentNullException(nameof(appId));
            }

            // Resolves the app's roleScopeTagIds against the cached RoleScopeTags, dropping ids
            // the cache doesn't know. If the cache holds tags 0 and 5 and the app lists 5 and 9,
            // the result holds only tag 5. Pass refreshRoleScopeTags = true when the cache may be
            // empty or out of date.
            if (refreshRoleScopeTags)
            {
                await RefreshRoleScopeTagsAsync().ConfigureAwait(false);
            }

            Win32LoBApp app = await GetApplicationByIdAsync(appId).ConfigureAwait(false);
            List<string> allAppsList = [.. RoleScopeTags.Select(scope => scope.id)];
            List<string> appedRoleScopeTags = [.. allAppsList.Intersect(app.roleScopeTagIds)];

            // The result keeps the cache's order and full tag objects, not just the ids.
            return new RoleScopeTagCollection { Items = [.. RoleScopeTags.Where(scope => appedRoleScopeTags.Contains(scope.id))] };
        }
        #endregion Role scope tags

        #region Intune Sharing and Collaborative Rights

        /// <summary>
        /// Install summaries added to MobileAppExtendedInfo object
        /// </summary>
        /// <param name="applicationList"></param>
        [Obsolete("This endpoint does not provide installSummary anymore.")]
        public async Task<List<MobileAppExtendedInfo>> GetAppExtendedInfoAsync(List<Win32LoBApp> applicationList)
        {
            // Same batch-and-lock pattern as GetAppCategoriesAsync, expanding categories,
            // installSummary and assignments per app, and producing one MobileAppExtendedInfo per
            // summarized reply.
            Logger.Write($"Retrieving App Extended info for {applicationList.Count} applications.", Logger.Severity.Debug);

            List<Tuple<string, string>> requests = [];
            foreach (var app in applicationList)
            {
                requests.Add(new Tuple<string, string>("GET", "/deviceAppManagement/mobileApps/" + app.id + @"?$expand=categories,installSummary,assignments&$select=id,categories,installSummary,assignments"));
            }

            List<GraphBatch> batches = GraphBatchCollection.Create(requests);
            List<MobileAppExtendedInfo> appExtendedInfoList = new List<MobileAppExtendedInfo>();

            await batches.ParallelForEachAsync(async batch =>
            {
                await Task.Run(async () =>
                {
                    StringContent httpContent = new StringContent(JsonConvert.SerializeObject(batch, _jsonSettings), Encoding.UTF8, "application/json");

                    GraphBatchResponseCollection<AppExtendedInfoResponse, MobileAppExtendedInfo> responses = JsonConvert.DeserializeObject<GraphBatchResponseCollection<AppExtendedInfoResponse, MobileAppExtendedInfo>>(await IntuneProxy.PostBatchToAzureAsync(httpContent).ConfigureAwait(false), _jsonSettings);

                    lock (appExtendedInfoList) appExtendedInfoList.AddRange(responses.GetSummary());
                }).ConfigureAwait(false);
            }, Environment.ProcessorCount).ConfigureAwait(false);
            Logger.Write($"{appExtendedInfoList.Count} AppExtendedInfo retrieved.", Logger.Severity.Debug);
            return appExtendedInfoList;
        }

        public MobileAppInstallSummary GetInstallSummary(string appId)
        {
            if (appId == null)
            {
                throw new ArgumentNullException(nameof(appId));
            }

            // Blocking read of one app's installSummary sub-resource, with an explicit Default
            // consistency level.
            return JsonConvert.DeserializeObject<MobileAppInstallSummary>(IntuneProxy.GetFromIntuneAsync(this.UrlFact.GetUrl(UrlFactory.Perimeter.AppManagement, appId + "/installSummary"), AlroRex.Intune.IntuneProxy.ConsistencyLevel.Default).GetAwaiter().GetResult(), _jsonSettings);

        }

        public async Task<List<MobileAppInstallSummary>> GetInstallSummariesAsync(List<Win32LoBApp> applicationList)
        {
            // Batches the installSummary sub-resource for every app, as GetInstallSummary does for
            // one, and merges the summaries under a lock in completion order.
            Logger.Write($"Retrieving install summaries for {applicationList.Count} applications.", Logger.Severity.Debug);

            List<Tuple<string, string>> requests = [];
            foreach (var app in applicationList)
            {
                requests.Add(new Tuple<string, string>("GET", "/deviceAppManagement/mobileApps/" + app.id + @"/installSummary"));
            }

            List<GraphBatch> batches = GraphBatchCollection.Create(requests);
            List<MobileAppInstallSummary> installSummaries = new List<MobileAppInstallSummary>();

            await batches.ParallelForEachAsync(async batch =>
            {
                await Task.Run(async () =>
                {
                    StringContent httpContent = new StringContent(JsonConvert.SerializeObject(batch, _jsonSettings), Encoding.UTF8, "application/json");

                    GraphBatchResponseCollection<InstallSummaryResponse, MobileAppInstallSummary> responses = JsonConvert.DeserializeObject<GraphBatchResponseCollection<InstallSummaryResponse, MobileAppInstallSummary>>(await IntuneProxy.PostBatchToAzureAsync(httpContent).ConfigureAwait(false), _jsonSettings);
                    lock (installSummaries) installSummaries.AddRange(responses.GetSummary());
                }).ConfigureAwait(false);
            }, Environment.ProcessorCount).ConfigureAwait(false);
            Logger.Write($"{installSummaries.Count} install summaries retrieved.", Logger.Severity.Debug);
            return installSummaries;
        }

        #endregion Intune Sharing and Collaborative Rights

        #region EndpointPrepareManager

        /// <summary>
        /// Adds an app to a specified ESP page.
        /// </summary>
        /// <param name="appId"></param>
        /// <param name="espId"></param>
        public void AddAppToEsp(string appId, string espId)
        {
            // Synchronous wrapper; it blocks until the patch and the profile refresh have
            // finished.
            AddAppToEspAsync(appId, espId).GetAwaiter().GetResult();
        }

        /// <summary>
        /// Asynchronously adds an app to a specified ESP page.
        /// </summary>
        /// <param name="appId"></param>
        /// <param name="espId"></param>
        public async Task AddAppToEspAsync(string appId, string espId)
        {
            // Looks the profile up in the EspProfiles cache, so an id not loaded by
            // RefreshEspProfilesAsync is skipped without error. When the app is new to the
            // profile, the cached object is updated first and then the full id list is patched; an
            // app already present causes no patch. The cache is reloaded afterwards whether or not
            // a patch was sent.
            var desiredEsp = EspProfiles.FirstOrDefault(esp => esp.id == espId);

            if (desiredEsp is not null)
            {
                // ToList copies the ids, so the cached profile keeps its old list until the
                // assignment below replaces it.
                var selectedMobileAppIds = desiredEsp.selectedMobileAppIds.ToList();
                if (!selectedMobileAppIds.Contains(appId))
                {
                    selectedMobileAppIds.Add(appId);
                    desiredEsp.selectedMobileAppIds = selectedMobileAppIds;
                    await UpdateEspSelectedMobileAppIdsAsync(espId, selectedMobileAppIds).ConfigureAwait(false);
                }
            }

            await RefreshEspProfilesAsync().ConfigureAwait(false);
        }

        /// <summary>
        /// Sets the value of selected app ids to be placed on an ESP page.
        /// </summary>
        /// <param name="deviceEnrollmentConfigurationsId"></param>
        /// <param name="selectedMobileAppIds"></param>
        public async Task UpdateEspSelectedMobileAppIdsAsync(string deviceEnrollmentConfigurationsId, List<string> selectedMobileAppIds)
        {
            Logger.Write($"Updating DeviceEnrollmentConfiguration [EspId: {deviceEnrollmentConfigurationsId}] [selectedMobileAppIds: {string.Join(", ", selectedMobileAppIds)}]");


            // Same body as UpdateEspSelectedMobileAppIds, sent with PatchToIntuneAsync so the
            // caller can await it.
            string requestBody = "{\r\n" +
                     " \"@odata.type\": \"#microsoft.graph.windows10EnrollmentCompletionPageConfiguration\"\r\n,";

            var selectedMobileAppIdsQuery = $"\"selectedMobileAppIds\": [\r\n{string.Join(",\r\n", selectedMobileAppIds.Select(id => $"\"{id}\""))}\r\n]";

            requestBody += selectedMobileAppIdsQuery;
            requestBody += "\r\n}";
            await IntuneProxy.PatchToIntuneAsync(this.UrlFact.GetUrl(UrlFactory.Perimeter.DeviceEnrollmentConfigurations, deviceEnrollmentConfigurationsId), requestBody).ConfigureAwait(false);
        }


        /// <summary>
        /// Removes an app from its ESP assignment page.
        /// </summary>
        /// <param name="appId"></param>
        /// <param name="espId"></param>
        public async Task RemoveAppFromEsp(string appId, string espId)
        {
            // Mirror of AddAppToEspAsync: it patches only when the app is currently on the
            // profile, then refreshes the cache either way. List.Remove drops only the first
            // matching id.
            var desiredEsp = EspProfiles.FirstOrDefault(esp => esp.id == espId);

            if (desiredEsp is not null)
            {
                var selectedMobileAppIds = desiredEsp.selectedMobileAppIds.ToList();
                if (selectedMobileAppIds.Contains(appId))
                {
                    selectedMobileAppIds.Remove(appId);
                    desiredEsp.selectedMobileAppIds = selectedMobileAppIds;
                    await UpdateEspSelectedMobileAppIdsAsync(espId, selectedMobileAppIds).ConfigureAwait(false);
                }
            }
            await RefreshEspProfilesAsync().ConfigureAwait(false);
        }

        public List<string> GetCurrentAppEsp(string id)
        {
            // Works from the cached profiles and returns the ids of every cached ESP profile that
            // lists the app. It returns an empty list when no profile matches, and null only if
            // EspProfiles is null.
            if (EspProfiles?.ToList() is List<DeviceEnrollmentConfiguration> collection)
            {
                return collection.Where(esp => esp.selectedMobileAppIds.Contains(id)).Select(esp => esp.id).ToList();
            }
            return null;
        }
        #endregion EndpointPrepareManager

        #region Application Dependencies

        public void UpdateDependencies(string oldAppId, string newAppId)
        {
            // Moves dependency links from oldAppId to newAppId. Relationships are split by target
            // type: for ParentOf entries, each target app's own ChildOf list is rewritten to point
            // at the new app; ChildOf entries are merged onto the new app and then cleared from
            // the old one. An app with no relationships returns after a single GET.
            MobileAppDependencyCollection relationships = GetAppDependencies(oldAppId);

            if (!relationships.Items.Any())
            {
                // Exit early
                return;
            }

            Logger.Write($"Found {relationships.Items.Count} dependencies attached to {oldAppId}");

            List<MobileAppDependency> childRelationships = relationships.ListByTargetType(MobileAppDependency.targetTypeEnum.ChildOf);
            List<MobileAppDependency> parentRelationships = relationships.ListByTargetType(MobileAppDependency.targetTypeEnum.ParentOf);

            if (parentRelationships.Any())
            {
                // These apps need their individual relationship updated with the ne appId
                UpdateParentDependencies(oldAppId, newAppId, parentRelationships);
            }

            if (childRelationships.Any())
            {
                // The old appId has it's dependencies removed and needs to be updated
                UpdateChildDependencies(oldAppId, newAppId, childRelationships);
            }
        }

        public MobileAppDependencyCollection GetAppDependencies(string targetAppId)
        {
            string json = IntuneProxy.GetFromIntuneAsync(this.UrlFact.GetUrl(UrlFactory.Perimeter.AppManagement, targetAppId + "/relationships"), AlroRex.Intune.IntuneProxy.ConsistencyLevel.Default).GetAwaiter().GetResult();
            return JsonConvert.DeserializeObject<MobileAppDependencyCollection>(json, this._jsonSettings);
        }

        public void UpdateParentDependencies(string oldAppId, string newAppId, List<MobileAppDependency> parentRelationships)
        {
            if (!parentRelationships.Any())
            {
                // Exit early
                return;
            }

            Logger.Write($"Found {parentRelationships.Count} parent dependency relationships attached to {oldAppId}");

            foreach (MobileAppDependency parentItem in parentRelationships)
            {
                // For each ParentOf entry, loads the target app's ChildOf relationships and sets
                // targetId to newAppId on entries whose relationship id equals this entry's id.
                // The target's full ChildOf list, including unchanged entries, is then posted
                // back.
                List<MobileAppDependency> childRelationships = GetAppDependencies(parentItem.targetId).ListByTargetType(MobileAppDependency.targetTypeEnum.ChildOf);
                foreach (MobileAppDependency relationship in childRelationships.Where(x => x.id == parentItem.id))
                {
                    relationship.targetId = newAppId;
                }

                // Set the updated values back to the parent apps
                PostDependencyRelationship(parentItem.targetId, childRelationships);
            }
        }

        public void UpdateChildDependencies(string oldAppId, string newAppId, List<MobileAppDependency> childRelationships)
        {
            if (!childRelationships.Any())
            {
                // Exit early
                return;
            }

            Logger.Write($"Found {childRelationships.Count} child dependency relationships attached to {oldAppId}");

            // The relationships are added to the new app before the old app's are cleared, so a
            // failure between the two steps leaves them on both apps rather than on neither.
            PatchDependencyRelationship(newAppId, childRelationships);
            DeleteDependencyRelationship(oldAppId);
        }

        public void PatchDependencyRelationship(string targetAppId, List<MobileAppDependency> relationships)
        {
            string requestBody = string.Empty;
            // Merges by targetId: incoming relationships whose targetId already exists on the
            // target app are dropped, and the rest are appended. With existing targets A and B and
            // incoming B and C, the posted list is A, B, C. With no existing ChildOf
            // relationships, the incoming list is posted unchanged.
            List<MobileAppDependency> existingRelationships = GetAppDependencies(targetAppId).ListByTargetType(MobileAppDependency.targetTypeEnum.ChildOf);

            if (existingRelationships.Any())
            {
                Logger.Write($"Found {existingRelationships.Count} existing dependency relationships from {targetAppId}");

                // If we find any where the new relationships do not contain the targetId we add it to the existing relationships collection
                IEnumerable<MobileAppDependency> merge = relationships.Where(newRels => !existingRelationships.Any(existingRels => existingRels.targetId == newRels.targetId));
                if (merge.Any())
                {
                    Logger.Write("Adding new dependency relationships to " + targetAppId);
                    existingRelationships.AddRange(merge);
                    Logger.Write($"Total dependencies after merge: {existingRelationships.Count}", Logger.Severity.Debug);
                }
                else
                {
                    Logger.Write("No new unique dependencies on " + targetAppId, Logger.Severity.Debug);
                }
                requestBody = CreateDependencyPostBody(existingRelationships);
            }
            else
            {
                // Just set the new objects as nothing currently exists
                Logger.Write("No dependencies on " + targetAppId, Logger.Severity.Debug);
                requestBody = CreateDependencyPostBody(relationships);
            }

            IntuneProxy.PostToIntune(this.UrlFact.GetUrl(UrlFactory.Perimeter.AppManagement, targetAppId + "/updateRelationships"), requestBody);
        }

        public void PostDependencyRelationship(string targetAppId, List<MobileAppDependency> relationships)
        {
            Logger.Write("Updating parent dependencies for " + targetAppId);
            string requestBody = CreateDependencyPostBody(relationships);
            IntuneProxy.PostToIntune(this.UrlFact.GetUrl(UrlFactory.Perimeter.AppManagement, targetAppId + "/updateRelationships"), requestBody);
        }

        public void DeleteDependencyRelationship(string targetAppId)
        {
            Logger.Write("Removing all dependencies from " + targetAppId);
            // Posts an empty relationships array, serialized without _jsonSettings, giving
            // {"relationships":[]}.
            string requestBody = JsonConvert.SerializeObject(new
            {
                relationships = new List<MobileAppDependency>()
            });
            IntuneProxy.PostToIntune(this.UrlFact.GetUrl(UrlFactory.Perimeter.AppManagement, targetAppId + "/updateRelationships"), requestBody);
        }

        public string CreateDependencyPostBody(List<MobileAppDependency> relationships)
        {
            // Swaps an IgnorePropertiesResolver into the shared settings for this one
            // serialization, so the count fields, id and the target display, version, publisher
            // and type fields stay out of the body. ContractResolver is then set back to null,
            // which returns later calls to Newtonsoft's default resolver. The reset has to follow
            // the serialize call, or every later request using _jsonSettings would also drop
            // properties with these names.
            _jsonSettings.ContractResolver = new IgnorePropertiesResolver(["dependentAppCount", "dependsOnAppCount", "id", "targetDisplayName", "targetDisplayVersion", "targetPublisher", "targetType"]);
            string requestBody = JsonConvert.SerializeObject(new
            {
                relationships
            }, _jsonSettings);
            _jsonSettings.ContractResolver = null;

            return requestBody;
        }

        #endregion Application Dependencies

        #region Detection Rules

        /// <summary>
        /// Patches detectionRules with the serialized array, and resends allowAvailableUninstall in
        /// lowercase JSON form. The whole array is sent on each call, and exceptions from the patch
        /// propagate to the caller.
        /// </summary>
        public void UpdateDetection(Win32LoBApp targetApp, DetectionRule[] detectionRules)
        {
            string applicationId = targetApp.id;
            Logger.Write($"Updating detectionRules for application {applicationId} with {detectionRules.Length} rule{(detectionRules.Length == 1 ? string.Empty : "s")} total.", Logger.Severity.Debug);

            string requestBody = "{\r\n \"@odata.type\": \"#microsoft.graph.win32LobApp\"";
            string groupJson = JsonConvert.SerializeObject(detectionRules, _jsonSettings);

            requestBody += $",\r\n \"detectionRules\": {groupJson}\r\n";
            requestBody += $",\r\n \"allowAvailableUninstall\": {targetApp.allowAvailableUninstall.ToString().ToLower()}\r\n";
            requestBody += "}";

            IntuneProxy.PatchToIntune(this.UrlFact.GetUrl(UrlFactory.Perimeter.AppManagement, applicationId), requestBody);
        }

        #endregion Detection Rules

        #region Requirements Rules

        /// <summary>
        /// Same body shape as UpdateDetection, carrying requirementRules. Unlike the icon and
        /// property updates, nothing here catches exceptions.
        /// </summary>
        public void UpdateRequirements(Win32LoBApp targetApp, RequirementRule[] requirementRules)
        {
            string applicationId = targetApp.id;
            Logger.Write($"Updating requirementRules for application {applicationId} with {requirementRules.Length} rule{(requirementRules.Length == 1 ? string.Empty : "s")} total.", Logger.Severity.Debug);

            string requestBody = "{\r\n \"@odata.type\": \"#microsoft.graph.win32LobApp\"";
            string groupJson = JsonConvert.SerializeObject(requirementRules, _jsonSettings);

            requestBody += $",\r\n \"requirementRules\": {groupJson}\r\n";
            requestBody += $",\r\n \"allowAvailableUninstall\": {targetApp.allowAvailableUninstall.ToString().ToLower()}\r\n";
            requestBody += "}";

            IntuneProxy.PatchToIntune(this.UrlFact.GetUrl(UrlFactory.Perimeter.AppManagement, applicationId), requestBody);
        }

        #endregion Requirements Rules

        #region Return Codes

        /// <summary>
        /// Same pattern for returnCodes: the OData type, the serialized array and
        /// allowAvailableUninstall, patched onto the app by id.
        /// </summary>
        public void PatchReturnCodes(Win32LoBApp targetApp, Win32LobAppReturnCode[] returnCodes)
        {
            string applicationId = targetApp.id;
            Logger.Write($"Updating returnCodes for application {applicationId} with {returnCodes.Length} returnCode{(returnCodes.Length == 1 ? string.Empty : "s")} total.", Logger.Severity.Debug);

            string requestBody = "{\r\n \"@odata.type\": \"#microsoft.graph.win32LobApp\"";
            string codeJson = JsonConvert.SerializeObject(returnCodes, _jsonSettings);

            requestBody += $",\r\n \"returnCodes\": {codeJson}\r\n";
            requestBody += $",\r\n \"allowAvailableUninstall\": {targetApp.allowAvailableUninstall.ToString().ToLower()}\r\n";
            requestBody += "}";

            IntuneProxy.PatchToIntune(this.UrlFact.GetUrl(UrlFactory.Perimeter.AppManagement, applicationId), requestBody);
        }

        #endregion Return Codes
    }
}
