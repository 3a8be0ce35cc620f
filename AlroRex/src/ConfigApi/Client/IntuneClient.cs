/*
 * Exposes a typed async client for an HTTP API rooted at "api/intune": each public method builds a
 * relative route, chooses an HttpClient verb through a delegate and passes both to a base class
 * helper. Most routes carry the tenant Guid in the query string, while string path segments and
 * free-text query values go through Uri.EscapeDataString. Quick operations use ExecuteRequest, and
 * report endpoints use ExecuteRequestWithJobPolling with the injected jobs client, a timeout
 * setting key and the same one-second span. The only state kept here is the readonly jobs client,
 * so the methods need no particular call order.
 */
using System;
using System.Collections.Generic;
using System.Net.Http;
using System.Threading;
using System.Threading.Tasks;
using Newtonsoft.Json;
using AlroRex.ConfigApi.Client.Interfaces;
using AlroRex.Factories;
using TallaLin.Interfaces;
using static PelbeFen.Enums;
using TordeNia;
using TordeNia.ApplicationDiscovery;
using TordeNia.Intune;
using CyraTia;
using static AlroRex.Intune.RequestFilter;

namespace AlroRex.ConfigApi.Client
{
    /// <summary>
    /// Every public method is a thin wrapper: none parses a response itself, and
    /// GetPackageEncryptionInfos is the only one that changes what a base helper returns.
    /// </summary>
    public class IntuneClient : BaseApiClient, IIntuneClient
    {
        /// <summary>
        /// Only the report methods that call ExecuteRequestWithJobPolling use this; being readonly,
        /// it stays the instance given to the constructor.
        /// </summary>
        private readonly IJobsClient _jobsClient;

        /// <summary>
        /// All routes below are built under the "api/intune" base route that is passed to the base
        /// class.
        /// </summary>
        public IntuneClient(HttpClient httpClient, IJobsClient jobsClient, IRegistry registry, ILoggerFactory loggerFactory)
            : base(httpClient, "api/intune", registry, loggerFactory)
        {
            // Checked here so that a missing jobs client fails at construction rather than at the
            // first report call.
            _jobsClient = jobsClient ?? throw new ArgumentNullException(nameof(jobsClient));
        }

        /// <summary>
        /// productType defaults to ProductType.Unknown and goes into the query by member name, e.g.
        /// productType=Unknown; the tenant Guid is written in its default hyphenated form.
        /// </summary>
        public async Task<List<ManagedApp>> GetAllSupportedAppsWithDetectionStatus(Guid tenantId, ProductType productType = ProductType.Unknown, CancellationToken cancellationToken = default)
        {
            // Report endpoints go through job polling instead of a single request. The string is
            // the timeout setting key passed to the helper, and the one-second span is passed on
            // with it. The same pattern is used by every report method below.
            return await ExecuteRequestWithJobPolling<List<ManagedApp>>(
                _httpClient.GetAsync,
                $"{_baseRoute}/report/allsupportedapps?tenantId={tenantId}&productType={productType}",
                _jobsClient,
                "AllSupportedAppsJobTimeout",
                TimeSpan.FromSeconds(1),
                cancellationToken).ConfigureAwait(false);
        }

        /// <summary>
        /// PutAsync is called with a null body, so the path segments alone name the app and the
        /// profile. A null appId or espId makes Uri.EscapeDataString throw before any request is
        /// sent.
        /// </summary>
        public async Task AddAppToEsp(Guid tenantId, string appId, string espId)
        {
            await ExecuteRequest<object>(
                uri => _httpClient.PutAsync(uri, null),
                $"{_baseRoute}/applications/{Uri.EscapeDataString(appId)}/esp/{Uri.EscapeDataString(espId)}?tenantId={tenantId}").ConfigureAwait(false);
        }

        /// <summary>
        /// Same shape as AddAppToEsp, a bodiless PUT naming app and category in the path; the
        /// object type argument is discarded because the method returns a plain Task.
        /// </summary>
        public async Task AssignAppCategory(Guid tenantId, string appId, string categoryId)
        {
            await ExecuteRequest<object>(
                uri => _httpClient.PutAsync(uri, null),
                $"{_baseRoute}/applications/{Uri.EscapeDataString(appId)}/categories/{Uri.EscapeDataString(categoryId)}?tenantId={tenantId}").ConfigureAwait(false);
        }

        /// <summary>
        /// This overload posts the TenantAuth as a JSON body to getroles and puts no tenant id in
        /// the query, unlike the Guid overload below, which uses a GET on roles.
        /// </summary>
        public async Task<IEnumerable<string>> GetRolesAsync(TenantAuth tenantAuth)
        {
            return await ExecuteRequest<IEnumerable<string>>(
                uri => _httpClient.PostAsJsonAsync(uri, tenantAuth),
                $"{_baseRoute}/getroles").ConfigureAwait(false);
        }

        public async Task<IEnumerable<string>> GetRolesAsync(Guid tenantId)
        {
            // GetAsync is passed as a method group and the helper supplies the uri; this method
            // takes no cancellation token.
            return await ExecuteRequest<IEnumerable<string>>(
                _httpClient.GetAsync,
                $"{_baseRoute}/roles?tenantId={tenantId}").ConfigureAwait(false);
        }

        /// <summary>
        /// The category goes out as the JSON body, and the value returned is deserialized from the
        /// response rather than being the object that was passed in.
        /// </summary>
        public async Task<MobileAppCategory> CreateAppCategoryAsync(Guid tenantId, MobileAppCategory category)
        {
            return await ExecuteRequest<MobileAppCategory>(
                uri => _httpClient.PostAsJsonAsync(uri, category),
                $"{_baseRoute}/categories?tenantId={tenantId}").ConfigureAwait(false);
        }

        /// <summary>
        /// This overload forwards CancellationToken.None, so the delete cannot be cancelled from
        /// here.
        /// </summary>
        public Task DeleteApplication(Guid tenantId, string appId) =>
            DeleteApplication(tenantId, appId, CancellationToken.None);

        /// <summary>
        /// The two-argument (uri, ct) delegate, with cancellationToken as the last argument, is
        /// what lets the helper hand the caller's token to DeleteAsync.
        /// </summary>
        public async Task DeleteApplication(Guid tenantId, string appId, CancellationToken cancellationToken)
        {
            await ExecuteRequest<object>(
                (uri, ct) => _httpClient.DeleteAsync(uri, ct),
                $"{_baseRoute}/applications/{Uri.EscapeDataString(appId)}?tenantId={tenantId}",
                cancellationToken).ConfigureAwait(false);
        }

        /// <summary>
        /// Forwards CancellationToken.None; use the overload that takes a token to allow
        /// cancellation.
        /// </summary>
        public Task DeleteAssignment(Guid tenantId, string appId) =>
            DeleteAssignment(tenantId, appId, CancellationToken.None);

        /// <summary>
        /// The route ends at /assignments with no assignment id; UpdateAssignments sends its PUT to
        /// this same route and GetAssignmentCollection reads from it.
        /// </summary>
        public async Task DeleteAssignment(Guid tenantId, string appId, CancellationToken cancellationToken)
        {
            await ExecuteRequest<object>(
                (uri, ct) => _httpClient.DeleteAsync(uri, ct),
                $"{_baseRoute}/applications/{Uri.EscapeDataString(appId)}/assignments?tenantId={tenantId}",
                cancellationToken).ConfigureAwait(false);
        }

        /// <summary>
        /// The whole request object, AppId included, is posted as the JSON body, so the app id
        /// appears both in the path and in the payload.
        /// </summary>
        public async Task ExtractAppContent(Guid tenantId, AppContentExtractionRequest extractionRequest)
        {
            // extractionRequest must not be null, because its AppId is read to build the route
            // before anything is sent.
            await ExecuteRequest<object>(
                uri => _httpClient.PostAsJsonAsync(uri, extractionRequest),
                $"{_baseRoute}/applications/{Uri.EscapeDataString(extractionRequest.AppId)}/content/extract?tenantId={tenantId}").ConfigureAwait(false);
        }

        public async Task<List<PackageEncryptionInfo>> GetPackageEncryptionInfos(Guid tenantId)
        {
            // No token is accepted here, so callers cannot cancel this request.
            var result = await ExecuteRequest<List<PackageEncryptionInfo>>(
                _httpClient.GetAsync,
                $"{_baseRoute}/encryptioninfo?tenantId={tenantId}").ConfigureAwait(false);
            // A null result (for example an empty response) is turned into an empty list, so
            // callers can enumerate without a null check.
            return result ?? new List<PackageEncryptionInfo>();
        }

        /// <summary>
        /// Returns only the categories attached to one app, with the app id in the path;
        /// GetAppCategoriesAsync below lists the tenant's categories, and both deserialize into the
        /// same collection type.
        /// </summary>
        public async Task<MobileAppCategoryCollection> GetAppCategories(Guid tenantId, string appId)
        {
            return await ExecuteRequest<MobileAppCategoryCollection>(
                _httpClient.GetAsync,
                $"{_baseRoute}/applications/{Uri.EscapeDataString(appId)}/categories?tenantId={tenantId}").ConfigureAwait(false);
        }

        /// <summary>
        /// refresh is interpolated as True or False, so the default sends refresh=False; the same
        /// categories route receives a POST in CreateAppCategoryAsync.
        /// </summary>
        public async Task<MobileAppCategoryCollection> GetAppCategoriesAsync(Guid tenantId, bool refresh = false)
        {
            return await ExecuteRequest<MobileAppCategoryCollection>(
                _httpClient.GetAsync,
                $"{_baseRoute}/categories?tenantId={tenantId}&refresh={refresh}").ConfigureAwait(false);
        }

        /// <summary>
        /// tenantName defaults to the empty string, which is sent as an empty tenantName= value
        /// rather than being left out; passing null makes Uri.EscapeDataString throw before the job
        /// starts.
        /// </summary>
        public async Task<IEnumerable<AppInstallationStatusItem>> GetAppInstallStatus(Guid tenantId, bool useCache, string tenantName = "", CancellationToken cancellationToken = default)
        {
            return await ExecuteRequestWithJobPolling<IEnumerable<AppInstallationStatusItem>>(
                _httpClient.GetAsync,
                $"{_baseRoute}/report/appinstallstatus?tenantId={tenantId}&useCache={useCache}&tenantName={Uri.EscapeDataString(tenantName)}",
                _jobsClient,
                "AppInstallStatusJobTimeout",
                TimeSpan.FromSeconds(1),
                cancellationToken).ConfigureAwait(false);
        }

        /// <summary>
        /// Differs from GetAppInstallStatus in route, timeout key and return type: it asks for the
        /// cached report, sends no tenant name and returns a List instead of an IEnumerable.
        /// </summary>
        public async Task<List<AppInstallationStatusItem>> GetCachedAppInstallStatus(Guid tenantId, bool useCache, CancellationToken cancellationToken = default)
        {
            return await ExecuteRequestWithJobPolling<List<AppInstallationStatusItem>>(
                _httpClient.GetAsync,
                $"{_baseRoute}/report/cachedappinstallstatus?tenantId={tenantId}&useCache={useCache}",
                _jobsClient,
                "CachedAppInstallStatusJobTimeout",
                TimeSpan.FromSeconds(1),
                cancellationToken).ConfigureAwait(false);
        }

        /// <summary>
        /// The app is deserialized as Win32LoBApp, and a null appId throws during route building.
        /// </summary>
        public async Task<Win32LoBApp> GetApplicationById(Guid tenantId, string appId)
        {
            return await ExecuteRequest<Win32LoBApp>(
                _httpClient.GetAsync,
                $"{_baseRoute}/applications/{Uri.EscapeDataString(appId)}?tenantId={tenantId}").ConfigureAwait(false);
        }

        /// <summary>
        /// requestFilter is escaped as a single query value, so spaces, '&amp;' or '=' cannot split
        /// the query, e.g. "a b" is sent as a%20b. This is one direct request, not job polling.
        /// </summary>
        public async Task<List<Win32LoBApp>> GetApplicationListAsync(Guid tenantId, string requestFilter, CancellationToken cancellationToken = default)
        {
            return await ExecuteRequest<List<Win32LoBApp>>(
                _httpClient.GetAsync,
                $"{_baseRoute}/applications?tenantId={tenantId}&requestFilter={Uri.EscapeDataString(requestFilter)}",
                cancellationToken).ConfigureAwait(false);
        }

        /// <summary>
        /// Report-based counterpart of GetApplicationListAsync: it takes a useCache flag instead of
        /// a filter and waits on the job under the CachedApplicationListJobTimeout key.
        /// </summary>
        public async Task<List<Win32LoBApp>> GetCachedApplicationListAsync(Guid tenantId, bool useCache, CancellationToken cancellationToken = default)
        {
            return await ExecuteRequestWithJobPolling<List<Win32LoBApp>>(
                _httpClient.GetAsync,
                $"{_baseRoute}/report/cachedapplications?tenantId={tenantId}&useCache={useCache}",
                _jobsClient,
                "CachedApplicationListJobTimeout",
                TimeSpan.FromSeconds(1),
                cancellationToken).ConfigureAwait(false);
        }

        /// <summary>
        /// Forwards CancellationToken.None to the cancellable overload.
        /// </summary>
        public Task<MobileAppAssignmentCollection> GetAssignmentCollection(Guid tenantId, string appId) =>
            GetAssignmentCollection(tenantId, appId, CancellationToken.None);

        /// <summary>
        /// The (uri, ct) delegate lets the helper pass cancellationToken to GetAsync, as in
        /// DeleteAssignment.
        /// </summary>
        public async Task<MobileAppAssignmentCollection> GetAssignmentCollection(Guid tenantId, string appId, CancellationToken cancellationToken)
        {
            return await ExecuteRequest<MobileAppAssignmentCollection>(
                (uri, ct) => _httpClient.GetAsync(uri, ct),
                $"{_baseRoute}/applications/{Uri.EscapeDataString(appId)}/assignments?tenantId={tenantId}",
                cancellationToken).ConfigureAwait(false);
        }

        /// <summary>
        /// id is a free-form string escaped into the query, and a null id throws from
        /// Uri.EscapeDataString before polling begins.
        /// </summary>
        public async Task<List<ManagedDevice>> GetDetectedAppManagedDevicesAsync(Guid tenantId, string id, CancellationToken cancellationToken = default)
        {
            return await ExecuteRequestWithJobPolling<List<ManagedDevice>>(
                _httpClient.GetAsync,
                $"{_baseRoute}/report/detectedappmanageddevices?tenantId={tenantId}&id={Uri.EscapeDataString(id)}",
                _jobsClient,
                "DetectedAppManagedDevicesJobTimeout",
                TimeSpan.FromSeconds(1),
                cancellationToken).ConfigureAwait(false);
        }

        /// <summary>
        /// Same report family as GetAllSupportedAppsWithDetectionStatus, but it adds useCache and
        /// waits under its own DetectedAppsJobTimeout key.
        /// </summary>
        public async Task<List<ManagedApp>> GetDetectedApps(Guid tenantId, bool useCache, ProductType productType = ProductType.Unknown, CancellationToken cancellationToken = default)
        {
            return await ExecuteRequestWithJobPolling<List<ManagedApp>>(
                _httpClient.GetAsync,
                $"{_baseRoute}/report/detectedapps?tenantId={tenantId}&useCache={useCache}&productType={productType}",
                _jobsClient,
                "DetectedAppsJobTimeout",
                TimeSpan.FromSeconds(1),
                cancellationToken).ConfigureAwait(false);
        }

        /// <summary>
        /// applicationName is escaped, so a name such as "Foo &amp; Bar" is sent as Foo%20%26%20Bar
        /// instead of breaking the query apart.
        /// </summary>
        public async Task<List<DeviceAppInstance>> GetCachedDeviceInstancesAsync(Guid tenantId, string applicationName,
            ProductType productType = ProductType.Unknown, CancellationToken cancellationToken = default)
        {
            return await ExecuteRequestWithJobPolling<List<DeviceAppInstance>>(
                _httpClient.GetAsync,
                $"{_baseRoute}/report/deviceinstances?tenantId={tenantId}&applicationName={Uri.EscapeDataString(applicationName)}&productType={productType}",
                _jobsClient,
                "DeviceInstancesJobTimeout",
                TimeSpan.FromSeconds(1),
                cancellationToken).ConfigureAwait(false);
        }

        /// <summary>
        /// This is the only report method that POSTs: the managedApp list is captured by the lambda
        /// as the JSON body while the tenant id stays in the query.
        /// </summary>
        public async Task<List<DeviceAppInstance>> GetDeviceAppInstancesAsync(Guid tenantId, List<ManagedApp> managedApp, CancellationToken cancellationToken = default)
        {
            return await ExecuteRequestWithJobPolling<List<DeviceAppInstance>>(
                uri => _httpClient.PostAsJsonAsync(uri, managedApp),
                $"{_baseRoute}/report/DeviceAppInstances?tenantId={tenantId}",
                _jobsClient,
                "DeviceAppInstancesJobTimeout",
                TimeSpan.FromSeconds(1),
                cancellationToken).ConfigureAwait(false);
        }

        /// <summary>
        /// Lists the enrollment profiles linked to one app; the bool overload below uses the fixed
        /// segment esp where this one puts the escaped app id.
        /// </summary>
        public async Task<List<DeviceEnrollmentConfiguration>> GetEspProfiles(Guid tenantId, string appId)
        {
            return await ExecuteRequest<List<DeviceEnrollmentConfiguration>>(
                _httpClient.GetAsync,
                $"{_baseRoute}/applications/{Uri.EscapeDataString(appId)}/esp?tenantId={tenantId}").ConfigureAwait(false);
        }

        /// <summary>
        /// Without an app id this lists every enrollment-status profile for the tenant; refresh is
        /// sent as "True" or "False".
        /// </summary>
        public async Task<List<DeviceEnrollmentConfiguration>> GetEspProfiles(Guid tenantId, bool refresh = false)
        {
            return await ExecuteRequest<List<DeviceEnrollmentConfiguration>>(
                _httpClient.GetAsync,
                $"{_baseRoute}/applications/esp?tenantId={tenantId}&refresh={refresh}").ConfigureAwait(false);
        }

        /// <summary>
        /// filterId is escaped as one path segment, so a '/' inside it is sent as %2F and stays
        /// part of the id.
        /// </summary>
        public async Task<AzureFilterObject> GetFilterByIdAsync(Guid tenantId, string filterId)
        {
            return await ExecuteRequest<AzureFilterObject>(
                _httpClient.GetAsync,
                $"{_baseRoute}/filters/{Uri.EscapeDataString(filterId)}?tenantId={tenantId}").ConfigureAwait(false);
        }

        public async Task<AzureFilterObjectCollection> GetFilterCollection(Guid tenantId, string? nextLink,
            bool refresh = false)
        {
            // A non-empty nextLink replaces the refresh flag rather than adding to it, so refresh
            // has effect only on the first page. Null and "" both count as "no next link"; the
            // link is escaped because it is itself a URL with its own query string.
            var route = string.IsNullOrEmpty(nextLink)
                ? $"{_baseRoute}/filters?tenantId={tenantId}&refresh={refresh}"
                : $"{_baseRoute}/filters?tenantId={tenantId}&nextLink={Uri.EscapeDataString(nextLink)}";

            return await ExecuteRequest<AzureFilterObjectCollection>(_httpClient.GetAsync, route).ConfigureAwait(false);
        }

        /// <summary>
        /// The members come back as List&lt;AzureDirectoryObject&gt;, and groupId is escaped as a
        /// path segment.
        /// </summary>
        public async Task<List<AzureDirectoryObject>> GetGroupMembers(Guid tenantId, string groupId)
        {
            return await ExecuteRequest<List<AzureDirectoryObject>>(
                _httpClient.GetAsync,
                $"{_baseRoute}/securitygroups/{Uri.EscapeDataString(groupId)}/members?tenantId={tenantId}").ConfigureAwait(false);
        }

        /// <summary>
        /// defaultName is only sent in the query and never used here as a local fallback, so the
        /// result is whatever the response holds; spaces in it are sent as %20.
        /// </summary>
        public async Task<string> GetGroupName(Guid tenantId, string groupId, string defaultName)
        {
            return await ExecuteRequest<string>(
                _httpClient.GetAsync,
                $"{_baseRoute}/securitygroups/{Uri.EscapeDataString(groupId)}/name?tenantId={tenantId}&defaultName={Uri.EscapeDataString(defaultName)}").ConfigureAwait(false);
        }

        /// <summary>
        /// The nullable type argument means callers must handle a null result, since nothing here
        /// substitutes a default as GetPackageEncryptionInfos does.
        /// </summary>
        public async Task<RegisteredApplication?> GetRegisteredApplicationAsync(Guid tenantId)
        {
            return await ExecuteRequest<RegisteredApplication?>(
                _httpClient.GetAsync,
                $"{_baseRoute}/registeredapplication?tenantId={tenantId}").ConfigureAwait(false);
        }

        /// <summary>
        /// A sub-path of the registeredapplication route, and a null result is passed through
        /// unchanged.
        /// </summary>
        public async Task<PasswordCredential?> GetConfiguredApplicationSecretCredentialAsync(Guid tenantId)
        {
            return await ExecuteRequest<PasswordCredential?>(
                _httpClient.GetAsync,
                $"{_baseRoute}/registeredapplication/configuredsecretcredential?tenantId={tenantId}").ConfigureAwait(false);
        }

        /// <summary>
        /// The Entra tenant id comes back as a string, separate from the Guid tenantId that
        /// addresses the request.
        /// </summary>
        public async Task<string?> GetEntraTenantIdAsync(Guid tenantId)
        {
            return await ExecuteRequest<string?>(
                _httpClient.GetAsync,
                $"{_baseRoute}/entratenantid?tenantId={tenantId}").ConfigureAwait(false);
        }

        /// <summary>
        /// refresh defaults to false and is sent as refresh=False, and a null list is returned as
        /// it is.
        /// </summary>
        public async Task<List<RoleScopeTag>? > GetRoleScopeTags(Guid tenantId, bool refresh = false)
        {
            return await ExecuteRequest<List<RoleScopeTag>?>(
                _httpClient.GetAsync,
                $"{_baseRoute}/rolescopetags?tenantId={tenantId}&refresh={refresh}").ConfigureAwait(false);
        }

        public async Task<AzureGroupCollection> GetSecurityGroupCollection(Guid tenantId, string? nextLink = null)
        {
            // The first page is requested when nextLink is null or empty; later pages pass the
            // service's link back escaped, since it contains its own '?' and '&'.
            var route = string.IsNullOrEmpty(nextLink)
                ? $"{_baseRoute}/securitygroups?tenantId={tenantId}"
                : $"{_baseRoute}/securitygroups?tenantId={tenantId}&nextLink={Uri.EscapeDataString(nextLink)}";

            return await ExecuteRequest<AzureGroupCollection>(_httpClient.GetAsync, route).ConfigureAwait(false);
        }

        /// <summary>
        /// Reverse of AddAppToEsp: the same route with DELETE instead of PUT, sent without a token.
        /// </summary>
        public async Task RemoveAppFromEsp(Guid tenantId, string appId, string espId)
        {
            await ExecuteRequest<object>(
                uri => _httpClient.DeleteAsync(uri),
                $"{_baseRoute}/applications/{Uri.EscapeDataString(appId)}/esp/{Uri.EscapeDataString(espId)}?tenantId={tenantId}").ConfigureAwait(false);
        }

        /// <summary>
        /// Only partOfTheName is sent, escaped, with no match operator, unlike SearchSecurityGroup.
        /// </summary>
        public async Task<AzureFilterObjectCollection> SearchFilterGroup(Guid tenantId, string partOfTheName)
        {
            return await ExecuteRequest<AzureFilterObjectCollection>(
                _httpClient.GetAsync,
                $"{_baseRoute}/filters/search?tenantId={tenantId}&partOfTheName={Uri.EscapeDataString(partOfTheName)}").ConfigureAwait(false);
        }

        /// <summary>
        /// stringOperator is interpolated by its enum member name rather than its number, so
        /// renaming a member changes the value the service receives.
        /// </summary>
        public async Task<AzureGroupCollection> SearchSecurityGroup(Guid tenantId, string partOfTheName, FilterDisplayName.Operator stringOperator)
        {
            return await ExecuteRequest<AzureGroupCollection>(
                _httpClient.GetAsync,
                $"{_baseRoute}/securitygroups/search?tenantId={tenantId}&partOfTheName={Uri.EscapeDataString(partOfTheName)}&stringOperator={stringOperator}").ConfigureAwait(false);
        }

        /// <summary>
        /// DeleteAsync cannot carry a body, so the category goes out as JSON in an explicit DELETE
        /// request. An HttpRequestMessage can be sent only once, so each call builds a new one; the
        /// delegate below ignores its uri argument and sends this prebuilt request, so the route
        /// passed alongside it must stay the same as the one here.
        /// </summary>
        public async Task UnassignAppCategory(Guid tenantId, string appId, MobileAppCategory category)
        {
            // The category is serialized once here as UTF-8 JSON with an application/json content
            // type before the helper runs.
            var request = new HttpRequestMessage(HttpMethod.Delete, $"{_baseRoute}/applications/{Uri.EscapeDataString(appId)}/categories?tenantId={tenantId}")
            {
                Content = new StringContent(JsonConvert.SerializeObject(category), System.Text.Encoding.UTF8, "application/json"),
            };

            // The uri argument is not used by this delegate. No caller token reaches this method,
            // so the send always runs with CancellationToken.None.
            await ExecuteRequest<object>((uri, ct) => _httpClient.SendAsync(request, ct),
                $"{_baseRoute}/applications/{Uri.EscapeDataString(appId)}/categories?tenantId={tenantId}",
                CancellationToken.None).ConfigureAwait(false);
        }

        /// <summary>
        /// Sends a single current and desired pair for one assignment to updateinplace, while
        /// UpdateAssignments sends whole lists to the plain assignments route.
        /// </summary>
        public async Task UpdateAssignmentInPlace(Guid tenantId, string appId, MobileAppAssignment currentAssignment, MobileAppAssignment desiredAssignmentSettings)
        {
            // The anonymous object's property names become the JSON field names, so renaming these
            // two locals changes the payload the service reads.
            await ExecuteRequest<object>(
                uri => _httpClient.PutAsJsonAsync(uri, new { currentAssignment, desiredAssignmentSettings }),
                $"{_baseRoute}/applications/{Uri.EscapeDataString(appId)}/assignments/updateinplace?tenantId={tenantId}").ConfigureAwait(false);
        }

        public async Task UpdateAssignments(Guid tenantId, string appId, List<MobileAppAssignment> currentAssignments, List<MobileAppAssignment> desiredAssignments)
        {
            // As in UpdateAssignmentInPlace, the field names in the body come from these local
            // names; both the current and the desired lists are sent so the service can work out
            // the difference.
            await ExecuteRequest<object>(
                uri => _httpClient.PutAsJsonAsync(uri, new { currentAssignments, desiredAssignments }),
                $"{_baseRoute}/applications/{Uri.EscapeDataString(appId)}/assignments?tenantId={tenantId}").ConfigureAwait(false);
        }
    }
}
