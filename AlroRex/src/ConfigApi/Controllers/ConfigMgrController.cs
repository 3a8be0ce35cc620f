/*
 * Exposes ConfigMgr operations over HTTP under api/configmgr. Each action is gated by the
 * Authorize and AuthorizeLocalGroupMember attributes and calls the injected config manager
 * service. Actions with query input check it and usually percent-decode it, then pass a lambda and
 * a context phrase to the inherited ExecuteServiceMethod or ExecuteServiceMethodAsync helper,
 * whose return value is the action's result. Three reads instead queue their work on the job
 * manager and answer 202 Accepted with a job id and a Location under /api/jobs, so the caller
 * fetches the outcome from that job resource. The connection test shapes every response itself,
 * reporting failure inside a 200 body, and swaps the GUI's password mask for the stored password
 * when provider and login match.
 */
using System;
using System.Collections.Generic;
using System.ComponentModel.DataAnnotations;
using System.Net;
using System.Net.Http;
using System.Threading.Tasks;
using System.Web.Http;
using Newtonsoft.Json;
using velveren.Logger;
using velveren.Logger.Extensions;
using Loggers = velveren.Logger.Extensions;
using AlroRex.ConfigApi.DTOs;
using AlroRex.Events;
using AlroRex.Factories;
using AlroRex.Jobs;
using AlroRex.Services.Interfaces;
using static PelbeFen.Enums;
using TordeNia;
using TordeNia.ApplicationDiscovery;
using TordeNia.ConfigMgr;

namespace AlroRex.ConfigApi.Controllers
{
    /// <summary>Handles all ConfigMgr-related API endpoints.</summary>  
    [RoutePrefix("api/configmgr")]
    public class ConfigMgrController : VelverenApiController
    {
        /// <summary>
        /// Every action in this controller calls into this service; the controller keeps no
        /// ConfigMgr state of its own beyond the injected references.
        /// </summary>
        private readonly IConfigMgrService _configMgrService;
        /// <summary>
        /// Read only by TestConnectionAsync, to look up the stored SMS Provider, login and password
        /// when the request carries the masked placeholder instead of a real password.
        /// </summary>
        private readonly ICoreSettingsService _coreSettingsService;
        /// <summary>
        /// Used by the three job-backed endpoints (applications, applications/managed,
        /// applications/discovered) to queue work whose id is returned to the caller in a 202
        /// response.
        /// </summary>
        private readonly IJobManager _jobManager;
        /// <summary>
        /// A logger created with the same category name as the one given to the base class, used
        /// here for job-enqueue messages and connection-test failures.
        /// </summary>
        private readonly VelverenLogger _logger;

        /// <summary>
        /// Only the token of the cancellation source is passed on, to the base controller; the
        /// source itself is not kept, and the logger factory is asked for two instances under one
        /// name.
        /// </summary>
        public ConfigMgrController(IConfigMgrService configMgrService, ICoreSettingsService coreSettingsService, IEventAggregator eventAggregator, ILoggerFactory loggerFactory, System.Threading.CancellationTokenSource cancellationTokenSource, IJobManager jobManager)
            : base(eventAggregator, cancellationTokenSource.Token, loggerFactory.CreateInstance("ConfigMgrController"))
        {
            _configMgrService = configMgrService;
            _coreSettingsService = coreSettingsService;
            _jobManager = jobManager;
            _logger = loggerFactory.CreateInstance("ConfigMgrController");
        }

        /// <summary>
        /// Read endpoints like this one admit LocalAdmin, ConfigMgrRead and ConfigMgrWrite members,
        /// while endpoints that change ConfigMgr state list only LocalAdmin and ConfigMgrWrite;
        /// keep that split when adding routes.
        /// </summary>
        [HttpGet]
        [Authorize]
        [AuthorizeLocalGroupMember(VelverenRole.LocalAdmin, VelverenRole.ConfigMgrRead, VelverenRole.ConfigMgrWrite)]
        [Route("heartbeat")]
        public IHttpActionResult Heartbeat()
        {
            return ExecuteServiceMethod(() =>
            {
                // The empty 200 is reached only when EnsureConnection returns without throwing; a
                // throw goes to ExecuteServiceMethod, so the failure response is whatever that
                // helper produces.
                _configMgrService.EnsureConnection();
                return Ok();
            }, "while performing heartbeat.");
        }

        [HttpGet]
        [Authorize]
        [AuthorizeLocalGroupMember(VelverenRole.LocalAdmin, VelverenRole.ConfigMgrRead, VelverenRole.ConfigMgrWrite)]
        [Route("siteinfo")]
        public IHttpActionResult SiteInfo()
        {
            return ExecuteServiceMethod(() =>
            {
                return Ok(_configMgrService.GetConfigMgrSiteInfo());
            }, "while retrieving ConfigMgr site info.");
        }

        [HttpGet]
        [Authorize]
        [AuthorizeLocalGroupMember(VelverenRole.LocalAdmin, VelverenRole.ConfigMgrRead, VelverenRole.ConfigMgrWrite)]
        [Route("siteinfo/scopeid")]
        public IHttpActionResult ScopeId()
        {
            // The context phrase here is the same as in SiteInfo and IsConfigured, so messages
            // from these three routes cannot be told apart by that text alone.
            return ExecuteServiceMethod(() =>
            {
                return Ok(_configMgrService.GetSiteScopeId());
            }, "while retrieving ConfigMgr site info.");
        }

        [HttpGet]
        [Authorize]
        [AuthorizeLocalGroupMember(VelverenRole.LocalAdmin, VelverenRole.ConfigMgrRead, VelverenRole.ConfigMgrWrite)]
        [Route("isconfigured")]
        public IHttpActionResult IsConfigured()
        {
            return ExecuteServiceMethod(() =>
            {
                return Ok(_configMgrService.IsConfigured());
            }, "while retrieving ConfigMgr site info.");
        }

        [HttpGet]
        [Authorize]
        [AuthorizeLocalGroupMember(VelverenRole.LocalAdmin, VelverenRole.ConfigMgrRead, VelverenRole.ConfigMgrWrite)]
        [Route("distributionpointgroups")]
        public async Task<IHttpActionResult> GetConfigMgrDistributionPointGroups()
        {
            // ConfigureAwait(false) is applied both to the service task and to the helper's task,
            // so neither continuation is tied to the captured request context.
            return await ExecuteServiceMethodAsync(async () =>
            {
                var groups = await _configMgrService.GetSmsDistributionPointGroupsAsync().ConfigureAwait(false);
                return Ok(groups);
            }, "while retrieving distribution point groups.").ConfigureAwait(false);
        }

        [HttpGet]
        [Authorize]
        [AuthorizeLocalGroupMember(VelverenRole.LocalAdmin, VelverenRole.ConfigMgrRead, VelverenRole.ConfigMgrWrite)]
        [Route("distributionpoints")]
        public IHttpActionResult GetDistributionPointsForPackageId([FromUri] string packageId)
        {
            return ExecuteServiceMethod(() =>
            {
                // Validation sits inside the lambda, so whatever RequireNonEmpty raises is handled
                // by the same helper as a failure from the service call.
                ApiInputValidation.RequireNonEmpty(packageId, nameof(packageId));
                // Model binding has already decoded the query string once and UnescapeDataString
                // decodes again, so packageId=ABC%2520 binds as ABC%20 and reaches the service as
                // ABC followed by a space.
                return Ok(_configMgrService.GetDistributionPointsForPackageId(Uri.UnescapeDataString(packageId)));
            }, "while retrieving distribution points for package ID.");
        }

        [HttpGet]
        [Authorize]
        [AuthorizeLocalGroupMember(VelverenRole.LocalAdmin, VelverenRole.ConfigMgrRead, VelverenRole.ConfigMgrWrite)]
        [Route("distributionpoints/search")]
        public IHttpActionResult GetDistributionPoints([FromUri] string dpNameFilter = null)
        {
            return ExecuteServiceMethod(() =>
            {
                // Null, empty or whitespace filters all become null before the call; any other
                // filter is decoded once more, so dpNameFilter=DP%252A binds as DP%2A and reaches
                // the service as DP*.
                return Ok(_configMgrService.GetDistributionPoints(string.IsNullOrWhiteSpace(dpNameFilter) ? null : Uri.UnescapeDataString(dpNameFilter)));
            }, "while retrieving distribution points by name.");
        }

        [HttpGet]
        [Authorize]
        [AuthorizeLocalGroupMember(VelverenRole.LocalAdmin, VelverenRole.ConfigMgrRead, VelverenRole.ConfigMgrWrite)]
        [Route("securityscopes")]
        public async Task<IHttpActionResult> GetConfigMgrSecurityScopes()
        {
            return await ExecuteServiceMethodAsync(async () =>
            {
                var scopes = await _configMgrService.GetSecurityScopesAsync().ConfigureAwait(false);
                return Ok(scopes);
            }, "while retrieving security scopes.").ConfigureAwait(false);
        }

        [HttpGet]
        [Authorize]
        [AuthorizeLocalGroupMember(VelverenRole.LocalAdmin, VelverenRole.ConfigMgrRead, VelverenRole.ConfigMgrWrite)]
        [Route("categories/admin")]
        public async Task<IHttpActionResult> GetConfigMgrAdminCategories()
        {
            return await ExecuteServiceMethodAsync(async () =>
            {
                var categories = await _configMgrService.GetAdminCategoriesAsync().ConfigureAwait(false);
                return Ok(categories);
            }, "while retrieving admin categories.").ConfigureAwait(false);
        }

        [HttpPost]
        [Authorize]
        [AuthorizeLocalGroupMember(VelverenRole.LocalAdmin, VelverenRole.ConfigMgrWrite)]
        [Route("categories/admin")]
        public IHttpActionResult CreateConfigMgrAdminCategory([FromUri] string categoryName)
        {
            return ExecuteServiceMethod(() =>
            {
                // The category name goes to the service without UnescapeDataString, unlike most
                // query values in this controller, so any percent sequence left after binding
                // arrives as sent.
                ApiInputValidation.RequireNonEmpty(categoryName, nameof(categoryName));
                return Ok(_configMgrService.CreateAdminCategory(categoryName));
            }, "while creating admin category.");
        }

        [HttpGet]
        [Authorize]
        [AuthorizeLocalGroupMember(VelverenRole.LocalAdmin, VelverenRole.ConfigMgrRead, VelverenRole.ConfigMgrWrite)]
        [Route("categories/user")]
        public async Task<IHttpActionResult> GetConfigMgrUserCategories()
        {
            return await ExecuteServiceMethodAsync(async () =>
            {
                var categories = await _configMgrService.GetUserCategoriesAsync().ConfigureAwait(false);
                return Ok(categories);
            }, "while retrieving user categories.").ConfigureAwait(false);
        }

        [HttpPost]
        [Authorize]
        [AuthorizeLocalGroupMember(VelverenRole.LocalAdmin, VelverenRole.ConfigMgrWrite)]
        [Route("categories/user")]
        public IHttpActionResult CreateConfigMgrUserCategory([FromUri] string categoryName)
        {
            return ExecuteServiceMethod(() =>
            {
                ApiInputValidation.RequireNonEmpty(categoryName, nameof(categoryName));
                // Mirrors the admin category creation route, with the same write-only role list,
                // but calls CreateUserCategory.
                return Ok(_configMgrService.CreateUserCategory(categoryName));
            }, "while creating user category.");
        }

        [HttpGet]
        [Authorize]
        [AuthorizeLocalGroupMember(VelverenRole.LocalAdmin, VelverenRole.ConfigMgrRead, VelverenRole.ConfigMgrWrite)]
        [Route("collections")]
        public async Task<IHttpActionResult> GetConfigMgrDeviceCollections()
        {
            return await ExecuteServiceMethodAsync(async () =>
            {
                // This route and the collections/{collectionId} overload call the same service
                // method; here the argument is fixed and nothing from the request is read.
                var collections = await _configMgrService.GetConfigMgrDeviceCollectionsAsync("").ConfigureAwait(false);
                return Ok(collections);
            }, "while retrieving collections.").ConfigureAwait(false);
        }

        [HttpGet]
        [Authorize]
        [AuthorizeLocalGroupMember(VelverenRole.LocalAdmin, VelverenRole.ConfigMgrRead, VelverenRole.ConfigMgrWrite)]
        [Route("collections/{collectionId}")]
        public async Task<IHttpActionResult> GetConfigMgrDeviceCollections(string collectionId)
        {
            return await ExecuteServiceMethodAsync(async () =>
            {
                // collectionId comes from the route segment and, unlike the query values
                // elsewhere, is passed on without UnescapeDataString.
                ApiInputValidation.RequireNonEmpty(collectionId, nameof(collectionId));
                var collections = await _configMgrService.GetConfigMgrDeviceCollectionsAsync(collectionId).ConfigureAwait(false);
                return Ok(collections);
            }, "while retrieving collections.").ConfigureAwait(false);
        }

        [HttpGet]
        [Authorize]
        [AuthorizeLocalGroupMember(VelverenRole.LocalAdmin, VelverenRole.ConfigMgrRead, VelverenRole.ConfigMgrWrite)]
        [Route("applications")]
        [AsyncJobResponse(typeof(JobAcceptedDto))]
        public IHttpActionResult GetConfigMgrApplications()
        {
            // The job delegate wraps the synchronous GetApplicationDTOs call; the response carries
            // only the job id, and the application list is read from the job resource afterwards.
            var jobId = _jobManager.Enqueue(async ct => _configMgrService.GetApplicationDTOs());
            _logger.LogInformation($"ConfigMgr applications job enqueued. JobId={jobId}");
            // Answers 202 Accepted with the id in a JobAcceptedDto body and a relative Location of
            // /api/jobs/{jobId}, so a job id of 42 gives /api/jobs/42; the managed and discovered
            // app endpoints repeat these same three steps.
            var response = Request.CreateResponse(HttpStatusCode.Accepted, new JobAcceptedDto(jobId));
            response.Headers.Location = new Uri($"/api/jobs/{jobId}", UriKind.Relative);
            return ResponseMessage(response);
        }

        [HttpGet]
        [Authorize]
        [AuthorizeLocalGroupMember(VelverenRole.LocalAdmin, VelverenRole.ConfigMgrRead, VelverenRole.ConfigMgrWrite)]
        [Route("applications/contentlocations")]
        public async Task<IHttpActionResult> GetConfigMgrApplicationContentLocations([FromUri] string modelName)
        {
            return await ExecuteServiceMethodAsync(async () =>
            {
                ApiInputValidation.RequireNonEmpty(modelName, nameof(modelName));
                // The model name is decoded once more after binding before the lookup, the same as
                // the delete routes below do with it.
                var contents = await _configMgrService.GetApplicationContentsFromModelNameAsync(Uri.UnescapeDataString(modelName)).ConfigureAwait(false);
                return Ok(contents);
            }, "while retrieving application content locations.").ConfigureAwait(false);
        }

        /// <summary>
        /// Omitting deleteContent binds it as true, so the service receives true unless the caller
        /// sends deleteContent=false; success is a bodyless 204.
        /// </summary>
        [HttpDelete]
        [Authorize]
        [AuthorizeLocalGroupMember(VelverenRole.LocalAdmin, VelverenRole.ConfigMgrWrite)]
        [Route("applications")]
        [NoContentResponse]
        public IHttpActionResult DeleteConfigMgrApplication([FromUri] string modelName, [FromUri] bool deleteContent = true)
        {
            return ExecuteServiceMethod(() =>
            {
                ApiInputValidation.RequireNonEmpty(modelName, nameof(modelName));
                var decodedModelName = Uri.UnescapeDataString(modelName);
                _configMgrService.DeleteApplication(decodedModelName, deleteContent);
                return StatusCode(HttpStatusCode.NoContent);
            }, "while deleting application.");
        }

        [HttpDelete]
        [Authorize]
        [AuthorizeLocalGroupMember(VelverenRole.LocalAdmin, VelverenRole.ConfigMgrWrite)]
        [Route("applications/deployments")]
        public IHttpActionResult DeleteConfigMgrApplicationDeployment([FromUri] string modelName)
        {
            return ExecuteServiceMethod(() =>
            {
                ApiInputValidation.RequireNonEmpty(modelName, nameof(modelName));
                var decodedModelName = Uri.UnescapeDataString(modelName);
                // Unlike DeleteConfigMgrApplication, this answers 200 with whatever
                // DeleteDeployments returns rather than 204.
                return Ok(_configMgrService.DeleteDeployments(decodedModelName));
            }, "while deleting application deployment.");
        }

        /// <summary>
        /// Uses POST to carry the current managed apps in the body, yet admits read roles and
        /// carries AllowReadOnlyUiSession, as the discovered-apps and component query endpoints
        /// also do.
        /// </summary>
        [HttpPost]
        [Authorize]
        [AuthorizeLocalGroupMember(VelverenRole.LocalAdmin, VelverenRole.ConfigMgrRead, VelverenRole.ConfigMgrWrite)]
        [Route("applications/managed")]
        [AllowReadOnlyUiSession]
        [AsyncJobResponse(typeof(JobAcceptedDto))]
        public IHttpActionResult GetConfigMgrManagedApps([FromBody] List<ManagedApp> currentManagedApps)
        {
            // currentManagedApps is captured by the closure, so the list bound from this request's
            // body is what the job passes on when it runs; it is not checked for null before
            // queuing.
            var jobId = _jobManager.Enqueue(async ct =>
            {
                var managedApps = await _configMgrService.SearchManagedApplicationsInConfigMgr(currentManagedApps).ConfigureAwait(false);
                return managedApps;
            });

            _logger.LogInformation($"ConfigMgr managed apps job enqueued. JobId={jobId}");
            var response = Request.CreateResponse(HttpStatusCode.Accepted, new JobAcceptedDto(jobId));
            response.Headers.Location = new Uri($"/api/jobs/{jobId}", UriKind.Relative);
            return ResponseMessage(response);
        }

        [HttpPost]
        [Authorize]
        [AuthorizeLocalGroupMember(VelverenRole.LocalAdmin, VelverenRole.ConfigMgrRead, VelverenRole.ConfigMgrWrite)]
        [Route("applications/discovered")]
        [AllowReadOnlyUiSession]
        [AsyncJobResponse(typeof(JobAcceptedDto))]
        public IHttpActionResult GetConfigMgrDiscoveredApps([FromBody] List<ManagedApp> currentManagedApps)
        {
            // Same job pattern as the managed apps endpoint, with the body list handed to
            // GetDiscoveredApplicationsAsync instead.
            var jobId = _jobManager.Enqueue(async ct =>
            {
                var discoveredApps = await _configMgrService.GetDiscoveredApplicationsAsync(currentManagedApps).ConfigureAwait(false);
                return discoveredApps;
            });

            _logger.LogInformation($"ConfigMgr discovered apps job enqueued. JobId={jobId}");
            var response = Request.CreateResponse(HttpStatusCode.Accepted, new JobAcceptedDto(jobId));
            response.Headers.Location = new Uri($"/api/jobs/{jobId}", UriKind.Relative);
            return ResponseMessage(response);
        }

        [HttpGet]
        [Authorize]
        [AuthorizeLocalGroupMember(VelverenRole.LocalAdmin, VelverenRole.ConfigMgrRead, VelverenRole.ConfigMgrWrite)]
        [Route("applications/folders")]
        public async Task<IHttpActionResult> GetConfigMgrApplicationFolders()
        {
            return await ExecuteServiceMethodAsync(async () =>
            {
                var folders = await _configMgrService.GetConsoleFolderStructureAsync(0).ConfigureAwait(false);
                return Ok(folders);
            }, "while retrieving application folders.").ConfigureAwait(false);
        }

        [HttpPost]
        [Authorize]
        [AuthorizeLocalGroupMember(VelverenRole.LocalAdmin, VelverenRole.ConfigMgrWrite)]
        [Route("applications/folders")]
        public async Task<IHttpActionResult> CreateConfigMgrApplicationsFolder([FromUri] string folderPath)
        {
            return await ExecuteServiceMethodAsync(async () =>
            {
                ApiInputValidation.RequireNonEmpty(folderPath, nameof(folderPath));
                // Decoding happens before the safety check so RequireSafeConsoleFolderPath
                // inspects the same path the service receives; checking the still-escaped form
                // would let encoded characters past the check.
                var decoded = Uri.UnescapeDataString(folderPath);
                ApiInputValidation.RequireSafeConsoleFolderPath(decoded, nameof(folderPath));
                // The node id returned by CreateNewFolder becomes the 200 body.
                var nodeId = await _configMgrService.CreateNewFolder(decoded).ConfigureAwait(false);
                return Ok(nodeId);
            }, "while creating application folder.").ConfigureAwait(false);
        }

        [HttpPut]
        [Authorize]
        [AuthorizeLocalGroupMember(VelverenRole.LocalAdmin, VelverenRole.ConfigMgrWrite)]
        [Route("applications/movecontent")]
        [NoContentResponse]
        public IHttpActionResult UpdateConfigMgrApplicationContentPath([FromUri] string packageId, [FromUri] string contentPath)
        {
            return ExecuteServiceMethod(() =>
            {
                // Both values are checked before the service call, and each is decoded once more
                // just before being passed, packageId first and contentPath second.
                ApiInputValidation.RequireNonEmpty(packageId, nameof(packageId));
                ApiInputValidation.RequireNonEmpty(contentPath, nameof(contentPath));
                _configMgrService.UpdateContentPath(Uri.UnescapeDataString(packageId), Uri.UnescapeDataString(contentPath));
                return StatusCode(HttpStatusCode.NoContent);
            }, "while updating application content path.");
        }

        [HttpGet]
        [Authorize]
        [AuthorizeLocalGroupMember(VelverenRole.LocalAdmin, VelverenRole.ConfigMgrRead, VelverenRole.ConfigMgrWrite)]
        [Route("applications/directorycontentinfo")]
        public IHttpActionResult GetConfigMgrDirectoryContentInfo()
        {
            return ExecuteServiceMethod(() =>
            {
                return Ok(_configMgrService.GetConfigMgrDirectoryContentInfo());
            }, "while retrieving directory content info.");
        }

        [HttpGet]
        [Authorize]
        [AuthorizeLocalGroupMember(VelverenRole.LocalAdmin, VelverenRole.ConfigMgrRead, VelverenRole.ConfigMgrWrite)]
        [Route("applications/appcontentinfo")]
        public IHttpActionResult GetConfigMgrAppContentInfo()
        {
            return ExecuteServiceMethod(() =>
            {
                return Ok(_configMgrService.GetConfigMgrAppContentInfo());
            }, "while retrieving app content info.");
        }

        [HttpPut]
        [Authorize]
        [AuthorizeLocalGroupMember(VelverenRole.LocalAdmin, VelverenRole.ConfigMgrWrite)]
        [Route("updates/sync")]
        public IHttpActionResult TriggerSupSyncNow([FromUri] bool fullSync)
        {
            return ExecuteServiceMethod(() =>
            {
                // fullSync is passed through unchanged and the service's return value becomes the
                // 200 body.
                return Ok(_configMgrService.TriggerSupSyncNow(fullSync));
            }, "while syncing updates.");
        }

        [HttpGet]
        [Authorize]
        [AuthorizeLocalGroupMember(VelverenRole.LocalAdmin, VelverenRole.ConfigMgrRead, VelverenRole.ConfigMgrWrite)]
        [Route("updates/wsusSyncManagerConfig")]
        public IHttpActionResult GetWsusSyncManagerConfig()
        {
            return ExecuteServiceMethod(() =>
            {
                return Ok(_configMgrService.GetWsusSyncManagerConfig());
            }, "while retrieving WSUS sync manager config.");
        }

        [HttpGet]
        [Authorize]
        [AuthorizeLocalGroupMember(VelverenRole.LocalAdmin, VelverenRole.ConfigMgrRead, VelverenRole.ConfigMgrWrite)]
        [Route("updates/categories")]
        public async Task<IHttpActionResult> GetConfigMgrUpdateCategories(string productName)
        {
            return await ExecuteServiceMethodAsync(async () =>
            {
                // productName has no [FromUri] but binds from the query string anyway, as Web API
                // does by default for simple types, and is then decoded once more like the other
                // query values.
                ApiInputValidation.RequireNonEmpty(productName, nameof(productName));
                var categories = await _configMgrService.GetUpdateCategoriesAsync(Uri.UnescapeDataString(productName)).ConfigureAwait(false);
                return Ok(categories);
            }, "while retrieving update categories.").ConfigureAwait(false);
        }

        [HttpPut]
        [Authorize]
        [AuthorizeLocalGroupMember(VelverenRole.LocalAdmin, VelverenRole.ConfigMgrWrite)]
        [Route("updates/categories")]
        [NoContentResponse]
        public IHttpActionResult SetConfigMgrUpdateCategoryState([FromUri] string categoryId, [FromUri] bool enabled)
        {
            return ExecuteServiceMethod(() =>
            {
                ApiInputValidation.RequireNonEmpty(categoryId, nameof(categoryId));
                // The decoded category id and the enabled flag go to SetProductState together;
                // success is a bodyless 204 with no service result returned.
                _configMgrService.SetProductState(Uri.UnescapeDataString(categoryId), enabled);
                return StatusCode(HttpStatusCode.NoContent);
            }, "while setting update category state.");
        }

        [HttpGet]
        [Authorize]
        [AuthorizeLocalGroupMember(VelverenRole.LocalAdmin, VelverenRole.ConfigMgrRead, VelverenRole.ConfigMgrWrite)]
        [Route("updates/packages/conflict")]
        public async Task<IHttpActionResult> GetConfigMgrPackageConflicts(string sourcePath)
        {
            return await ExecuteServiceMethodAsync(async () =>
            {
                ApiInputValidation.RequireNonEmpty(sourcePath, nameof(sourcePath));
                // The source path is decoded once more before the conflict lookup, so a
                // double-encoded share path arrives in plain form.
                var conflicts = await _configMgrService.GetConflictingDeploymentPackagesAsync(Uri.UnescapeDataString(sourcePath)).ConfigureAwait(false);
                return Ok(conflicts);
            }, "while retrieving package conflicts.").ConfigureAwait(false);
        }

        [HttpGet]
        [Authorize]
        [AuthorizeLocalGroupMember(VelverenRole.LocalAdmin, VelverenRole.ConfigMgrRead, VelverenRole.ConfigMgrWrite)]
        [Route("components")]
        public IHttpActionResult GetConfigMgrComponents()
        {
            return ExecuteServiceMethod(() =>
            {
                return Ok(_configMgrService.GetComponents());
            }, "while retrieving components.");
        }
        
        [HttpPost]
        [Authorize]
        [AuthorizeLocalGroupMember(VelverenRole.LocalAdmin, VelverenRole.ConfigMgrRead, VelverenRole.ConfigMgrWrite)]
        [Route("components/query")]
        [AllowReadOnlyUiSession]
        public IHttpActionResult QueryComponent([FromBody] SmsComponent smsComponent)
        {
            // The context phrase serializes smsComponent before ExecuteServiceMethod runs, on
            // every call including successful ones; a missing body serializes to the text null,
            // giving "while querying component: null".
            return ExecuteServiceMethod(() =>
            {
                ApiInputValidation.RequireBody(smsComponent, nameof(smsComponent));
                return Ok(_configMgrService.QueryComponent(smsComponent));
            }, $"while querying component: {JsonConvert.SerializeObject(smsComponent)}");
        }

        /// <summary>
        /// Restart, start and stop share the query endpoint's shape, including the eager
        /// serialization of the body into the context phrase, but admit only LocalAdmin and
        /// ConfigMgrWrite.
        /// </summary>
        [HttpPost]
        [Authorize]
        [AuthorizeLocalGroupMember(VelverenRole.LocalAdmin, VelverenRole.ConfigMgrWrite)]
        [Route("components/restart")]
        public IHttpActionResult RestartComponent([FromBody] SmsComponent smsComponent)
        {
            return ExecuteServiceMethod(() =>
            {
                ApiInputValidation.RequireBody(smsComponent, nameof(smsComponent));
                return Ok(_configMgrService.RestartComponent(smsComponent));
            }, $"while restarting component: {JsonConvert.SerializeObject(smsComponent)}");
        }

        [HttpPost]
        [Authorize]
        [AuthorizeLocalGroupMember(VelverenRole.LocalAdmin, VelverenRole.ConfigMgrWrite)]
        [Route("components/start")]
        public IHttpActionResult StartComponent([FromBody] SmsComponent smsComponent)
        {
            return ExecuteServiceMethod(() =>
            {
                ApiInputValidation.RequireBody(smsComponent, nameof(smsComponent));
                return Ok(_configMgrService.StartComponent(smsComponent));
            }, $"while starting component: {JsonConvert.SerializeObject(smsComponent)}");
        }

        [HttpPost]
        [Authorize]
        [AuthorizeLocalGroupMember(VelverenRole.LocalAdmin, VelverenRole.ConfigMgrWrite)]
        [Route("components/stop")]
        public IHttpActionResult StopComponent([FromBody] SmsComponent smsComponent)
        {
            return ExecuteServiceMethod(() =>
            {
                ApiInputValidation.RequireBody(smsComponent, nameof(smsComponent));
                return Ok(_configMgrService.StopComponent(smsComponent));
            }, $"while stopping component: {JsonConvert.SerializeObject(smsComponent)}");
        }
        
        [HttpGet]
        [Authorize]
        [AuthorizeLocalGroupMember(VelverenRole.LocalAdmin, VelverenRole.ConfigMgrRead, VelverenRole.ConfigMgrWrite)]
        [Route("components/certmanagement")]
        public IHttpActionResult TestCertManagement()
        {
            // Being a GET, this test admits the read role as well, and the service's result is
            // returned as the 200 body.
            return ExecuteServiceMethod(() =>
            {
                return Ok(_configMgrService.TestCertManagement());
            }, "while testing certificate management.");
        }
        [HttpGet]
        [Authorize]
        [AuthorizeLocalGroupMember(VelverenRole.LocalAdmin, VelverenRole.ConfigMgrRead, VelverenRole.ConfigMgrWrite)]
        [Route("adminroles/exists")]
        public IHttpActionResult TestAdminRoleExists([FromUri] string roleName)
        {
            return ExecuteServiceMethod(() =>
            {
                ApiInputValidation.RequireNonEmpty(roleName, nameof(roleName));
                // The context phrase uses roleName as bound, before the extra UnescapeDataString
                // that is applied only to the service argument.
                return Ok(_configMgrService.TestAdminRoleExists(Uri.UnescapeDataString(roleName)));
            }, $"while testing if admin role exists: {roleName}");
        }

        [HttpPost]
        [Authorize]
        [AuthorizeLocalGroupMember(VelverenRole.LocalAdmin, VelverenRole.ConfigMgrWrite)]
        [Route("adminroles/import")]
        public IHttpActionResult ImportAdminRole([FromBody] string rolesXml, [FromUri] bool overwrite = false)
        {
            return ExecuteServiceMethod(() =>
            {
                // rolesXml binds from the body through the request's media type formatter, so with
                // a JSON body it must arrive as a JSON string literal; overwrite is false unless
                // the query sets it.
                ApiInputValidation.RequireNonEmpty(rolesXml, nameof(rolesXml));
                return Ok(_configMgrService.ImportAdminRole(rolesXml, overwrite));
            }, "while importing admin role.");
        }

        [HttpPost]
        [Authorize]
        [AuthorizeLocalGroupMember(VelverenRole.LocalAdmin, VelverenRole.ConfigMgrWrite)]
        [Route("testconnection")]
        public async Task<IHttpActionResult> TestConnectionAsync([FromBody] SmsProviderTestRequestDto request)
        {
            // Web API leaves request null when the body is missing or cannot be deserialized; that
            // case and a blank provider name both end in 400 before any connection attempt.
            if (request == null || string.IsNullOrWhiteSpace(request.SmsProviderName))
            {
                // Runs only on this early-exit path; neither the success path nor the two failure
                // handlers below call it.
                await DrainRequestBodyAsync(Request).ConfigureAwait(false);
                return BadRequest("An SMS Provider name is required to test the connection.");
            }

            try
            {
                // The GUI masks the password with unicode dots when it loads existing settings rather
                // than sending a blank value. Treat the mask as "keep current" so a test run from the
                // Settings page does not clobber the stored password; the stored password is only
                // used for the stored SMS Provider and login, as a settings save keeps it.
                var password = request.SmsPassword;
                if (password == "••••••••••••••••••••••••••••••••")
                {
                    // If no core settings exist, or the provider or login differs from the stored
                    // one, the password becomes null and the test runs without one. Nothing from the
                    // request is saved here, so the stored settings stay unchanged whatever the outcome.
                    var current = _coreSettingsService.GetCoreSettings();
                    // The provider name is compared case-insensitively and the login exactly, with
                    // null on either side treated as empty: stored SITE01 matches a requested
                    // site01, but stored login DOMAIN\svc does not match domain\svc, so the
                    // password becomes null.
                    password = current != null
                        && string.Equals(current.SmsProviderName ?? string.Empty, request.SmsProviderName, StringComparison.OrdinalIgnoreCase)
                        && string.Equals(current.SmsLogin ?? string.Empty, request.SmsLogin ?? string.Empty, StringComparison.Ordinal)
                        ? current.SmsPassword : null;
                }

                // This action does not go through ExecuteServiceMethod; a throw from
                // EnsureConnection or from GetCoreSettings above lands in one of the two catch
                // blocks, so every outcome is shaped here.
                _configMgrService.EnsureConnection(request.SmsProviderName, request.SmsLogin, password);
                return Ok(new SmsProviderTestResultDto { Success = true });
            }
            catch (UnauthorizedAccessException ex)
            {
                _logger.LogException($"while testing the SMS Provider connection to {request.SmsProviderName}", ex);
                // GetBaseException follows InnerException to the innermost exception, so a wrapped
                // error reports the root message rather than the wrapper's.
                return Ok(new SmsProviderTestResultDto { Success = false, Unauthorized = true, ErrorMessage = ex.GetBaseException().Message });
            }
            catch (Exception ex)
            {
                // Any other exception ends here with Unauthorized left at its default, and its
                // innermost message is returned as ErrorMessage.
                _logger.LogException($"while testing the SMS Provider connection to {request.SmsProviderName}", ex);
                return Ok(new SmsProviderTestResultDto { Success = false, ErrorMessage = ex.GetBaseException().Message });
            }
        }

    }
}
