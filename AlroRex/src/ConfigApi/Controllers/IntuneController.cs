/*
 * Exposes Intune management and reporting operations over HTTP, each aimed at a saved tenant
 * chosen by the tenantId query value. Most actions run through a wrapper that reads tenantId from
 * the bound action arguments, finds the tenant in the core settings, connects the shared Intune
 * repository to it, and only then runs the action's own repository call. Report actions check
 * their input up front, enqueue a background job and answer 202 Accepted with the job ID; some of
 * those jobs first connect the separate report repository. Role lookups authenticate with supplied
 * or saved application credentials and turn authentication failures into 400 responses with
 * trimmed messages.
 */
using AlroRex.ConfigApi.DTOs;
using AlroRex.Events;
using AlroRex.Exceptions;
using AlroRex.Factories;
using AlroRex.Factories.Interfaces;
using AlroRex.Intune;
using static AlroRex.Intune.RequestFilter;
using AlroRex.Jobs;
using AlroRex.Repositories.Interfaces;
using AlroRex.Services.Interfaces;
using PelbeFen;
using System;
using System.Collections.Generic;
using System.Linq;
using System.Net;
using System.Net.Http;
using System.Threading;
using System.Threading.Tasks;
using System.Web.Http;
using static PelbeFen.Enums;
using velveren.Logger.Extensions;

namespace AlroRex.ConfigApi.Controllers
{
    /// <summary>
    /// Every route here sits under api/intune. The PUT and DELETE actions, the category and
    /// content-extraction POSTs, and the encryption-info GET allow only LocalAdmin and IntuneWrite.
    /// Every other action also admits IntuneRead.
    /// </summary>
    [RoutePrefix("api/intune")]
    public class IntuneController : VelverenApiController
    {
        /// <summary>
        /// Used only by the report actions, always inside background jobs. The live report jobs
        /// connect it through ExecuteIntuneReportServiceMethodAsync. The cached-data and
        /// device-instance jobs call it directly and pass the tenant ID instead.
        /// </summary>
        private readonly IIntuneReportRepository _intuneReportRepository;
        /// <summary>
        /// Source of the saved tenant list. Each lookup calls GetCoreSettings again and searches
        /// IntuneTenants by ID.
        /// </summary>
        private readonly ICoreSettingsService _coreSettingsService;
        /// <summary>
        /// Created once per controller instance from its factory. ExecuteIntuneServiceMethodAsync
        /// connects it to the request's tenant before each wrapped action uses it.
        /// </summary>
        private readonly IIntuneRepository _intuneRepository;
        /// <summary>
        /// Queues report work. Each Enqueue returns the job ID that the report actions send back in
        /// the 202 body and in the Location header.
        /// </summary>
        private readonly IJobManager _jobManager;

        /// <summary>
        /// Each repository is built from its factory here, once, so every action of one controller
        /// instance shares the same two repository objects. Only the Token of the cancellation
        /// source goes to the base class, and the logger is created under the name Intune.
        /// </summary>
        public IntuneController(
            IFactory<IIntuneRepository> intuneRepositoryFactory,
            IFactory<IIntuneReportRepository> intuneReportRepositoryFactory,
            ICoreSettingsService coreSettingsService,
            IEventAggregator eventAggregator,
            ILoggerFactory loggerFactory,
            IJobManager jobManager,
            CancellationTokenSource cancellationTokenSource)
            : base(eventAggregator, cancellationTokenSource.Token, loggerFactory.CreateInstance("Intune"))
        {
            _intuneRepository = intuneRepositoryFactory.CreateInstance();
            _intuneReportRepository = intuneReportRepositoryFactory.CreateInstance();
            _coreSettingsService = coreSettingsService;
            _jobManager = jobManager;
        }

        /// <summary>
        /// Fails with 400 for an empty GUID before any lookup, and with a 400 naming the ID when no
        /// saved tenant matches. Only after both checks pass does it await Connect on the Intune
        /// repository.
        /// </summary>
        private async Task EnsureIntuneServiceTenantConnectionAsync(Guid tenantId)
        {
            // Uses the same message as the wrapper's own check, so an empty ID gives the same 400
            // whichever check catches it.
            if (tenantId == Guid.Empty)
            {
                throw new ConfigApiException("Tenant ID parameter is missing, invalid, or empty.", (int)HttpStatusCode.BadRequest);
            }

            // Find returns the first tenant whose Id matches, or null when none does, so with
            // duplicate IDs in the settings the earliest entry wins.
            var tenant = _coreSettingsService
                .GetCoreSettings()
                .IntuneTenants
                .Find(t => t.Id == tenantId);

            if (tenant == null)
            {
                throw new ConfigApiException($"Unable to find tenant based on provided TenantId {tenantId}.", (int)HttpStatusCode.BadRequest);
            }

            // tenant.Id equals the requested ID, because Find matched on it. No result is checked,
            // so a failed connection can only surface as an exception from this await.
            await _intuneRepository.Connect(tenant.Id).ConfigureAwait(false);
        }

        /// <summary>
        /// Connects the report repository to the saved tenant with the specified ID.
        /// </summary>
        private async Task EnsureIntuneReportServiceTenantConnectionAsync(Guid tenantId)
        {
            // Follows the Intune connect helper step for step, with identical messages, but
            // connects the report repository. Changing a message in only one helper would make the
            // two kinds of action report the same condition differently.
            if (tenantId == Guid.Empty)
            {
                throw new ConfigApiException("Tenant ID parameter is missing, invalid, or empty.", (int)HttpStatusCode.BadRequest);
            }

            var tenant = _coreSettingsService
                .GetCoreSettings()
                .IntuneTenants
                .Find(t => t.Id == tenantId);

            if (tenant == null)
            {
                throw new ConfigApiException($"Unable to find tenant based on provided TenantId {tenantId}.", (int)HttpStatusCode.BadRequest);
            }

            // The report repository is connected with the matched tenant's ID. Any failure shows
            // up only as an exception from this await.
            await _intuneReportRepository.Connect(tenant.Id).ConfigureAwait(false);
        }

        /// <summary>
        /// Wraps an Intune service controller method execution to ensure that the required tenant is connected before performing the operation.
        /// Exceptions that occur during the operation are caught and handled with a custom error message.
        /// </summary>
        /// <param name="func">An asynchronous function that returns an <see cref="IHttpActionResult"/>, representing the operation to be performed.</param>
        /// <param name="errorMessage">The error message to return if the operation fails.</param>
        /// <returns>An <see cref="IHttpActionResult"/> that either represents the result of the operation or an error response.</returns>
        private async Task<IHttpActionResult> ExecuteIntuneServiceMethodAsync(Func<Task<IHttpActionResult>> func, string errorMessage)
        {
            var result = await ExecuteServiceMethodAsync(async () =>
            {
                // The tenant ID is looked up by the parameter name tenantId in the bound
                // arguments, not passed in. Any action using this wrapper must therefore declare a
                // Guid parameter with exactly that name. A missing entry, a value of another type,
                // and Guid.Empty all lead to the 400 below.
                if (ActionContext.ActionArguments.TryGetValue("tenantId", out var tenantIdObj)
                    && tenantIdObj is Guid tenantId && tenantId != Guid.Empty)
                {
                    // Connecting happens inside the lambda given to ExecuteServiceMethodAsync. A
                    // ConfigApiException from the tenant lookup therefore reaches that method the
                    // same way as an exception from the action itself.
                    await EnsureIntuneServiceTenantConnectionAsync(tenantId).ConfigureAwait(false);
                }
                else
                {
                    throw new ConfigApiException("Tenant ID parameter is missing, invalid, or empty.", (int)HttpStatusCode.BadRequest);
                }

                // The action runs only once the connection step has returned. If connecting
                // throws, func is never called.
                var funcResult = await func().ConfigureAwait(false);
                return funcResult;
            }, errorMessage).ConfigureAwait(false);

            return result;
        }

        /// <summary>
        /// Wraps an Intune report service controller method execution to ensure
        /// that the required tenant is connected before performing the report
        /// operation. Mirrors <see cref="ExecuteIntuneServiceMethodAsync"/>
        /// but targets the report-repository connect helper.
        /// Exceptions that occur during the operation are caught and handled
        /// with a custom error message.
        /// </summary>
        /// <param name="func">An asynchronous function that returns an <see cref="IHttpActionResult"/>, representing the report operation to be performed.</param>
        /// <param name="errorMessage">The error message to return if the operation fails.</param>
        /// <returns>An <see cref="IHttpActionResult"/> that either represents the result of the operation or an error response.</returns>
        private async Task<IHttpActionResult> ExecuteIntuneReportServiceMethodAsync(Func<Task<IHttpActionResult>> func, string errorMessage)
        {
            var result = await ExecuteServiceMethodAsync(async () =>
            {
                // Reads the same tenantId argument. Inside a background job this is still the
                // argument dictionary of the request that queued the job, because the job lambda
                // captures the controller instance.
                if (ActionContext.ActionArguments.TryGetValue("tenantId", out var tenantIdObj)
                    && tenantIdObj is Guid tenantId && tenantId != Guid.Empty)
                {
                    // The only difference from the Intune wrapper is the target: this connects the
                    // report repository instead.
                    await EnsureIntuneReportServiceTenantConnectionAsync(tenantId).ConfigureAwait(false);
                }
                else
                {
                    throw new ConfigApiException("Tenant ID parameter is missing, invalid, or empty.", (int)HttpStatusCode.BadRequest);
                }

                // All three callers in this class pass a func that only returns Ok(), so their
                // real report query runs after this wrapper returns.
                var funcResult = await func().ConfigureAwait(false);
                return funcResult;
            }, errorMessage).ConfigureAwait(false);

            return result;
        }

        /// <summary>
        /// Checks the body first, so a null body is caught before its properties are read.
        /// ApplicationId and Authority are required on both paths. UseCertificateAuth then decides
        /// which credential fields are required: thumbprint and store name for a certificate, the
        /// secret otherwise. A certificate request with an empty secret passes, and so does a
        /// secret request with no thumbprint.
        /// </summary>
        private static void ValidateTenantAuth(TordeNia.Intune.TenantAuth tenantAuth, string name)
        {
            ApiInputValidation.RequireBody(tenantAuth, name);
            ApiInputValidation.RequireNonEmpty(tenantAuth.ApplicationId, "ApplicationId");
            ApiInputValidation.RequireNonEmpty(tenantAuth.Authority, "Authority");

            if (tenantAuth.UseCertificateAuth)
            {
                ApiInputValidation.RequireNonEmpty(tenantAuth.ApplicationCertificateThumbprint, "ApplicationCertificateThumbprint");
                ApiInputValidation.RequireNonEmpty(tenantAuth.ApplicationCertificateStoreName, "ApplicationCertificateStoreName");
            }
            else
            {
                ApiInputValidation.RequireNonEmpty(tenantAuth.ApplicationSecret, "ApplicationSecret");
            }
        }

        /// <summary>
        /// Calls the Intune repository with the given credentials directly, with no tenant lookup
        /// or connection, so it needs no saved tenant. MSAL failures become a 400 carrying the
        /// shortened MSAL message. ArgumentException becomes a 400 with fixed advice. Any other
        /// exception passes through to the caller's wrapper unchanged.
        /// </summary>
        private async Task<IHttpActionResult> GetRolesForTenantAuthAsync(TordeNia.Intune.TenantAuth tenantAuth)
        {
            try
            {
                var roles = await _intuneRepository.GetRolesAsync(tenantAuth).ConfigureAwait(false);
                return Ok(roles);
            }
            catch (Microsoft.Identity.Client.MsalException ex)
            {
                // The full exception text, which can hold trace and correlation IDs, goes only to
                // the debug log. The client gets the shortened message.
                base._logger?.LogDebug($"Entra ID authentication failed while getting roles: {ex}");
                throw new ConfigApiException(SanitizeAuthenticationFailure(ex.Message), (int)HttpStatusCode.BadRequest);
            }
            catch (ArgumentException ex)
            {
                base._logger?.LogDebug($"Invalid tenant authentication values supplied while getting roles: {ex}");
                // The argument error's own text is not sent back. Every ArgumentException yields
                // this same advice text.
                throw new ConfigApiException("The supplied tenant authentication settings are incomplete or invalid. Verify the application ID, secret or certificate, and authority, then try again.", (int)HttpStatusCode.BadRequest);
            }
        }

        /// <summary>
        /// Cuts the message at the first "Trace ID:" marker or, if there is none, at the first
        /// "Correlation ID:" marker, ignoring case, then trims the rest. For example, "Invalid
        /// client secret. Trace ID: 12 Correlation ID: 34" becomes "Invalid client secret.".
        /// Because the trace marker is searched first, "X Correlation ID: 3 Trace ID: 4" keeps "X
        /// Correlation ID: 3".
        /// </summary>
        private static string SanitizeAuthenticationFailure(string message)
        {
            // A null, empty or blank message yields the generic advice text.
            if (string.IsNullOrWhiteSpace(message))
            {
                return "Authentication with Entra ID failed for the supplied application registration. Verify the application ID, secret or certificate, and authority, then try again.";
            }

            var traceIndex = message.IndexOf("Trace ID:", StringComparison.OrdinalIgnoreCase);
            if (traceIndex < 0)
            {
                traceIndex = message.IndexOf("Correlation ID:", StringComparison.OrdinalIgnoreCase);
            }

            var summary = (traceIndex >= 0 ? message.Substring(0, traceIndex) : message).Trim();
            // A message that begins with a marker leaves nothing after trimming, so it also falls
            // back to the generic advice.
            return string.IsNullOrWhiteSpace(summary)
                ? "Authentication with Entra ID failed for the supplied application registration. Verify the application ID, secret or certificate, and authority, then try again."
                : summary;
        }

        /// <summary>
        /// Answers 202 Accepted at once with a job ID; the app list is produced later by the queued
        /// job. productType is ProductType.Unknown when the query omits it and is passed to the
        /// repository unchanged.
        /// </summary>
        [HttpGet]
        [Authorize]
        [AuthorizeLocalGroupMember(VelverenRole.LocalAdmin, VelverenRole.IntuneRead, VelverenRole.IntuneWrite)]
        [Route("report/allsupportedapps")]
        [AsyncJobResponse(typeof(AlroRex.ConfigApi.DTOs.JobAcceptedDto))]
        public async Task<IHttpActionResult> GetAllSupportedAppsWithDetectionStatus(
            [FromUri] Guid tenantId,
            [FromUri] ProductType productType = ProductType.Unknown)
        {
            // Checked before queuing, so an empty ID gets an immediate 400 instead of a job that
            // fails later.
            if (tenantId == Guid.Empty)
            {
                return BadRequest("The 'tenantId' value must be a valid, non-empty GUID.");
            }

            var jobId = _jobManager.Enqueue(async (ct) =>
            {
                // Runs the report wrapper only to connect the report repository to the tenant
                // before the query. Any result other than Ok means the connection failed.
                var result = await ExecuteIntuneReportServiceMethodAsync(async () =>
                    Ok(), "while getting all supported apps with detection status.").ConfigureAwait(false);
                if (!(result is System.Web.Http.Results.OkResult))
                {
                    throw new InvalidOperationException($"Unable to connect to tenant {tenantId} while getting all supported apps with detection status.");
                }
                // Runs only after the connection check above has passed. The tenant ID is also
                // passed to the query itself.
                var apps = await _intuneReportRepository.GetAllSupportedAppsWithDetectionStatus(tenantId, productType).ConfigureAwait(false);
                return apps;
            });

            // The body is an anonymous object holding jobId, and Location is the relative path
            // /api/jobs/ followed by that ID, where the caller can follow the job.
            var httpResponse = Request.CreateResponse(
                HttpStatusCode.Accepted,
                new { jobId });
            httpResponse.Headers.Location = new Uri($"/api/jobs/{jobId}", UriKind.Relative);
            return ResponseMessage(httpResponse);
        }

        /// <summary>
        /// appId and espId come from the route and tenantId from the query string. Both IDs are
        /// checked for emptiness only after the tenant is connected, because the checks run inside
        /// the wrapped lambda.
        /// </summary>
        [HttpPut]
        [Authorize]
        [AuthorizeLocalGroupMember(VelverenRole.LocalAdmin, VelverenRole.IntuneWrite)]
        [Route("applications/{appId}/esp/{espId}")]
        public async Task<IHttpActionResult> AddAppToEsp([FromUri] Guid tenantId, string appId, string espId)
        {
            var result = await ExecuteIntuneServiceMethodAsync(async () =>
            {
                ApiInputValidation.RequireNonEmpty(appId, "appId");
                ApiInputValidation.RequireNonEmpty(espId, "espId");

                await _intuneRepository.AddAppToEsp(appId, espId).ConfigureAwait(false);
                return Ok();
            }, "while adding app to ESP.").ConfigureAwait(false);

            return result;
        }

        /// <summary>
        /// Same order as AddAppToEsp: connect the tenant, validate the two route IDs, then assign
        /// the category. Success returns an empty 200.
        /// </summary>
        [HttpPut]
        [Authorize]
        [AuthorizeLocalGroupMember(VelverenRole.LocalAdmin, VelverenRole.IntuneWrite)]
        [Route("applications/{appId}/categories/{categoryId}")]
        public async Task<IHttpActionResult> AssignAppCategory([FromUri] Guid tenantId, string appId, string categoryId)
        {
            var result = await ExecuteIntuneServiceMethodAsync(async () =>
            {
                ApiInputValidation.RequireNonEmpty(appId, "appId");
                ApiInputValidation.RequireNonEmpty(categoryId, "categoryId");

                await _intuneRepository.AssignAppCategoryAsync(appId, categoryId).ConfigureAwait(false);
                return Ok();
            }, "while assigning app categories.").ConfigureAwait(false);

            return result;
        }

        /// <summary>
        /// Takes credentials in the body and never touches the saved tenants. It therefore uses the
        /// plain ExecuteServiceMethodAsync, because the connecting wrapper would reject it for
        /// lacking a tenantId argument.
        /// </summary>
        [HttpPost]
        [Authorize]
        [AuthorizeLocalGroupMember(VelverenRole.LocalAdmin, VelverenRole.IntuneRead, VelverenRole.IntuneWrite)]
        [Route("getroles")]
        [AllowReadOnlyUiSession]
        public async Task<IHttpActionResult> GetRoles([FromBody] TordeNia.Intune.TenantAuth tenantAuth)
        {
            var result = await ExecuteServiceMethodAsync(async () =>
            {
                // Validation runs inside the wrapper lambda, so its failures go through the same
                // error path as repository failures.
                ValidateTenantAuth(tenantAuth, nameof(tenantAuth));
                var rolesResult = await GetRolesForTenantAuthAsync(tenantAuth).ConfigureAwait(false);
                return rolesResult;
            }, "while getting roles for the specified TenantAuth.").ConfigureAwait(false);

            return result;
        }

        /// <summary>
        /// Returns the App Registration's API permissions (roles) for a tenant
        /// using its SAVED credentials — the GET counterpart to the
        /// credentials-in-body <see cref="GetRoles(TordeNia.Intune.TenantAuth)"/>
        /// POST. Returns a 400 when the tenant has no saved credentials.
        /// </summary>
        [HttpGet]
        [Authorize]
        [AuthorizeLocalGroupMember(VelverenRole.LocalAdmin, VelverenRole.IntuneRead, VelverenRole.IntuneWrite)]
        [Route("roles")]
        [AllowReadOnlyUiSession]
        public async Task<IHttpActionResult> GetRoles([FromUri] Guid tenantId)
        {
            var result = await ExecuteServiceMethodAsync(async () =>
            {
                // Uses the tenant's saved AuthenticationSettings rather than connecting the
                // repository, so no connect step runs for this action.
                ApiInputValidation.RequireGuid(tenantId, nameof(tenantId));
                var tenant = _coreSettingsService
                    .GetCoreSettings()
                    .IntuneTenants
                    .Find(t => t.Id == tenantId);
                // The null-conditional covers two cases with one check: no tenant matched, or the
                // tenant has no AuthenticationSettings. Either way the same 400 message is
                // returned.
                var tenantAuth = tenant?.AuthenticationSettings;
                if (tenantAuth == null)
                {
                    throw new ConfigApiException($"Unable to find tenant based on provided TenantId {tenantId}.", (int)HttpStatusCode.BadRequest);
                }

                // Saved credentials skip ValidateTenantAuth, unlike the POST overload. Incomplete
                // saved settings therefore reach the repository, and surface through the
                // ArgumentException branch if it throws one.
                var rolesResult = await GetRolesForTenantAuthAsync(tenantAuth).ConfigureAwait(false);
                return rolesResult;
            }, "while getting roles for the specified TenantAuth.").ConfigureAwait(false);

            return result;
        }

        /// <summary>
        /// Connects the tenant, requires a category body, and returns the repository's result for
        /// the new category in a 200.
        /// </summary>
        [HttpPost]
        [Authorize]
        [AuthorizeLocalGroupMember(VelverenRole.LocalAdmin, VelverenRole.IntuneWrite)]
        [Route("categories")]
        public async Task<IHttpActionResult> CreateAppCategory([FromUri] Guid tenantId, [FromBody] CyraTia.MobileAppCategory category)
        {
            var result = await ExecuteIntuneServiceMethodAsync(async () =>
            {
                ApiInputValidation.RequireBody(category, nameof(category));

                var categoryResult = await _intuneRepository.CreateAppCategoryAsync(category).ConfigureAwait(false);
                return Ok(categoryResult);
            }, "while creating app category.").ConfigureAwait(false);

            return result;
        }

        [HttpDelete]
        [Authorize]
        [AuthorizeLocalGroupMember(VelverenRole.LocalAdmin, VelverenRole.IntuneWrite)]
        [Route("applications/{appId}")]
        public async Task<IHttpActionResult> DeleteApplication([FromUri] Guid tenantId, string appId)
        {
            var result = await ExecuteIntuneServiceMethodAsync(async () =>
            {
                ApiInputValidation.RequireNonEmpty(appId, nameof(appId));
                // Task.Run starts the repository delete on the thread pool. The await holds the
                // response until it finishes, so the 200 is sent only after the delete completes,
                // and any exception it throws reaches the wrapper.
                await System.Threading.Tasks.Task.Run(() => _intuneRepository.DeleteApplication(appId)).ConfigureAwait(false);
                return Ok();
            }, "while deleting application.").ConfigureAwait(false);

            return result;
        }

        [HttpDelete]
        [Authorize]
        [AuthorizeLocalGroupMember(VelverenRole.LocalAdmin, VelverenRole.IntuneWrite)]
        [Route("applications/{appId}/assignments")]
        public async Task<IHttpActionResult> DeleteAssignment([FromUri] Guid tenantId, string appId)
        {
            var result = await ExecuteIntuneServiceMethodAsync(async () =>
            {
                ApiInputValidation.RequireNonEmpty(appId, nameof(appId));
                // Same Task.Run pattern as DeleteApplication. The only input besides the tenant is
                // appId from the route.
                await System.Threading.Tasks.Task.Run(() => _intuneRepository.DeleteAssignment(appId)).ConfigureAwait(false);
                return Ok();
            }, "while deleting assignments.").ConfigureAwait(false);

            return result;
        }

        /// <summary>
        /// The route contains {appId}, but the action declares no appId parameter, so that segment
        /// is matched but not bound. The extraction request body alone drives the repository call.
        /// </summary>
        [HttpPost]
        [Authorize]
        [AuthorizeLocalGroupMember(VelverenRole.LocalAdmin, VelverenRole.IntuneWrite)]
        [Route("applications/{appId}/content/extract")]
        public async Task<IHttpActionResult> ExtractAppContent([FromUri] Guid tenantId, [FromBody] TordeNia.Intune.AppContentExtractionRequest extractionRequest)
        {
            var result = await ExecuteIntuneServiceMethodAsync(async () =>
            {
                ApiInputValidation.RequireBody(extractionRequest, nameof(extractionRequest));

                await _intuneRepository.ExtractAppContentAsync(extractionRequest).ConfigureAwait(false);
                return Ok();
            }, "while extracting app content.").ConfigureAwait(false);

            return result;
        }

        [HttpGet]
        [Authorize]
        [AuthorizeLocalGroupMember(VelverenRole.LocalAdmin, VelverenRole.IntuneWrite)]
        [Route("encryptioninfo")]
        public async Task<IHttpActionResult> GetPackageEncryptionInfos([FromUri] Guid tenantId)
        {
            // Uses the plain wrapper, so no tenant connection is made. The action checks tenantId
            // itself and passes it to the repository.
            var result = await ExecuteServiceMethodAsync(async () =>
            {
                if (tenantId == Guid.Empty)
                {
                    throw new ConfigApiException("Tenant ID parameter is missing, invalid, or empty.", (int)HttpStatusCode.BadRequest);
                }

                // The repository call here is not awaited. Task.FromResult only wraps the finished
                // result so the async lambda can return it.
                var encryptionInfos = _intuneRepository.GetPackageEncryptionInfos(tenantId);
                var encryptionInfosResult = Ok(encryptionInfos);
                return await System.Threading.Tasks.Task.FromResult(encryptionInfosResult).ConfigureAwait(false);
            }, "while getting package encryption info.").ConfigureAwait(false);

            return result;
        }

        /// <summary>
        /// refresh is false when omitted and is passed straight to the repository.
        /// </summary>
        [HttpGet]
        [Authorize]
        [AuthorizeLocalGroupMember(VelverenRole.LocalAdmin, VelverenRole.IntuneRead, VelverenRole.IntuneWrite)]
        [Route("categories")]
        public async Task<IHttpActionResult> GetAppCategories([FromUri] Guid tenantId, [FromUri] bool refresh = false)
        {
            var result = await ExecuteIntuneServiceMethodAsync(async () =>
            {
                var appCategories = await _intuneRepository.GetAppCategoriesAsync(refresh).ConfigureAwait(false);
                return Ok(appCategories);
            }, "while getting app categories.").ConfigureAwait(false);

            return result;
        }

        [HttpGet]
        [Authorize]
        [AuthorizeLocalGroupMember(VelverenRole.LocalAdmin, VelverenRole.IntuneRead, VelverenRole.IntuneWrite)]
        [Route("applications/{appId}/categories")]
        public async Task<IHttpActionResult> GetAppCategoriesByAppId([FromUri] Guid tenantId, string appId)
        {
            // Lists the categories of one application. The route appId is checked after the tenant
            // connection.
            var result = await ExecuteIntuneServiceMethodAsync(async () =>
            {
                ApiInputValidation.RequireNonEmpty(appId, nameof(appId));

                var categories = await _intuneRepository.GetAppCategories(appId).ConfigureAwait(false);
                return Ok(categories);
            }, "while getting app categories by app Id.").ConfigureAwait(false);

            return result;
        }

        /// <summary>
        /// Uses the same job flow as GetAllSupportedAppsWithDetectionStatus: a 400 for an empty
        /// tenant ID, otherwise a job that connects the report repository and then runs the query.
        /// This query takes useCache and tenantName (an empty string when omitted) but not
        /// tenantId, so it depends on the connection made just before.
        /// </summary>
        [HttpGet]
        [Authorize]
        [AuthorizeLocalGroupMember(VelverenRole.LocalAdmin, VelverenRole.IntuneRead, VelverenRole.IntuneWrite)]
        [Route("report/appinstallstatus")]
        [AsyncJobResponse(typeof(AlroRex.ConfigApi.DTOs.JobAcceptedDto))]
        public async Task<IHttpActionResult> GetAppInstallStatus([FromUri] Guid tenantId, [FromUri] bool useCache = false, [FromUri] string tenantName = "")
        {
            if (tenantId == Guid.Empty)
            {
                return BadRequest("The 'tenantId' value must be a valid, non-empty GUID.");
            }

            var jobId = _jobManager.Enqueue(async (ct) =>
            {
                var result = await ExecuteIntuneReportServiceMethodAsync(async () =>
                    Ok(), "while getting app install status.").ConfigureAwait(false);
                if (!(result is System.Web.Http.Results.OkResult))
                {
                    throw new InvalidOperationException($"Unable to connect to tenant {tenantId} while getting app install status.");
                }
                var statusItems = await _intuneReportRepository.GetAppInstallStatus(useCache, tenantName).ConfigureAwait(false);
                return statusItems;
            });

            var httpResponse = Request.CreateResponse(
                HttpStatusCode.Accepted,
                new { jobId });
            httpResponse.Headers.Location = new Uri($"/api/jobs/{jobId}", UriKind.Relative);
            return ResponseMessage(httpResponse);
        }

        [HttpGet]
        [Authorize]
        [AuthorizeLocalGroupMember(VelverenRole.LocalAdmin, VelverenRole.IntuneRead, VelverenRole.IntuneWrite)]
        [Route("report/cachedappinstallstatus")]
        [AsyncJobResponse(typeof(AlroRex.ConfigApi.DTOs.JobAcceptedDto))]
        public async Task<IHttpActionResult> GetCachedAppInstallStatus([FromUri] Guid tenantId, [FromUri] bool useCache = true)
        {
            // An empty tenant ID still gets an immediate 400, before anything is queued.
            if (tenantId == Guid.Empty)
            {
                return BadRequest("The 'tenantId' value must be a valid, non-empty GUID.");
            }

            // No connect step runs. The job calls the report repository directly with useCache,
            // which defaults to true here, and the tenant ID.
            var jobId = _jobManager.Enqueue(async (ct) =>
            {
                return await _intuneReportRepository.GetCachedAppInstallStatus(useCache, tenantId).ConfigureAwait(false);
            });

            var httpResponse = Request.CreateResponse(
                HttpStatusCode.Accepted,
                new { jobId });
            httpResponse.Headers.Location = new Uri($"/api/jobs/{jobId}", UriKind.Relative);
            return ResponseMessage(httpResponse);
        }

        /// <summary>
        /// Follows GetCachedAppInstallStatus: an immediate 400 for an empty ID, then a job that
        /// reads the cached application list for the tenant without connecting first.
        /// </summary>
        [HttpGet]
        [Authorize]
        [AuthorizeLocalGroupMember(VelverenRole.LocalAdmin, VelverenRole.IntuneRead, VelverenRole.IntuneWrite)]
        [Route("report/cachedapplications")]
        [AsyncJobResponse(typeof(AlroRex.ConfigApi.DTOs.JobAcceptedDto))]
        public async Task<IHttpActionResult> GetCachedApplicationList([FromUri] Guid tenantId, [FromUri] bool useCache = true)
        {
            if (tenantId == Guid.Empty)
            {
                return BadRequest("The 'tenantId' value must be a valid, non-empty GUID.");
            }

            var jobId = _jobManager.Enqueue(async (ct) =>
            {
                return await _intuneReportRepository.GetCachedApplicationListAsync(useCache, tenantId).ConfigureAwait(false);
            });

            var httpResponse = Request.CreateResponse(
                HttpStatusCode.Accepted,
                new { jobId });
            httpResponse.Headers.Location = new Uri($"/api/jobs/{jobId}", UriKind.Relative);
            return ResponseMessage(httpResponse);
        }

        /// <summary>
        /// Checks both tenantId and applicationName before queuing, so a blank name such as "  " is
        /// refused with 400 rather than becoming a failed job.
        /// </summary>
        [HttpGet]
        [Authorize]
        [AuthorizeLocalGroupMember(VelverenRole.LocalAdmin, VelverenRole.IntuneRead, VelverenRole.IntuneWrite)]
        [Route("report/deviceinstances")]
        [AsyncJobResponse(typeof(AlroRex.ConfigApi.DTOs.JobAcceptedDto))]
        public async Task<IHttpActionResult> GetDeviceInstances([FromUri] Guid tenantId, [FromUri] string applicationName, [FromUri] ProductType productType = ProductType.Unknown)
        {
            if (tenantId == Guid.Empty)
            {
                return BadRequest("The 'tenantId' value must be a valid, non-empty GUID.");
            }

            if (string.IsNullOrWhiteSpace(applicationName))
            {
                return BadRequest("The 'applicationName' value is required and cannot be empty or whitespace.");
            }

            var jobId = _jobManager.Enqueue(async (ct) =>
            {
                // No connect step. Tenant ID, application name and product type all go to the
                // repository in one call.
                var devices = await _intuneReportRepository.GetDeviceInstancesAsync(tenantId, applicationName, productType).ConfigureAwait(false);
                return devices;
            });

            var httpResponse = Request.CreateResponse(
                HttpStatusCode.Accepted,
                new { jobId });
            httpResponse.Headers.Location = new Uri($"/api/jobs/{jobId}", UriKind.Relative);
            return ResponseMessage(httpResponse);
        }

        [HttpGet]
        [Authorize]
        [AuthorizeLocalGroupMember(VelverenRole.LocalAdmin, VelverenRole.IntuneRead, VelverenRole.IntuneWrite)]
        [Route("applications/{appId}")]
        public async Task<IHttpActionResult> GetApplicationById([FromUri] Guid tenantId, string appId)
        {
            // Reads one application by its route ID after connecting. The repository result goes
            // back unchanged in a 200.
            var result = await ExecuteIntuneServiceMethodAsync(async () =>
            {
                ApiInputValidation.RequireNonEmpty(appId, nameof(appId));

                var winLoBApp = await _intuneRepository.GetApplicationByIdAsync(appId).ConfigureAwait(false);
                return Ok(winLoBApp);
            }, "while getting application by Id.").ConfigureAwait(false);

            return result;
        }

        [HttpGet]
        [Authorize]
        [AuthorizeLocalGroupMember(VelverenRole.LocalAdmin, VelverenRole.IntuneRead, VelverenRole.IntuneWrite)]
        [Route("applications")]
        public async Task<IHttpActionResult> GetApplicationList([FromUri] Guid tenantId, [FromUri] string requestFilter)
        {
            var result = await ExecuteIntuneServiceMethodAsync(async () =>
            {
                // requestFilter comes from the query string and reaches the repository without any
                // check, including when it is null or empty.
                var apps = await _intuneRepository.GetApplicationListAsync(requestFilter).ConfigureAwait(false);
                return Ok(apps);
            }, "while getting application list.").ConfigureAwait(false);

            return result;
        }

        [HttpGet]
        [Authorize]
        [AuthorizeLocalGroupMember(VelverenRole.LocalAdmin, VelverenRole.IntuneRead, VelverenRole.IntuneWrite)]
        [Route("applications/{appId}/assignments")]
        public async Task<IHttpActionResult> GetAssignmentCollection([FromUri] Guid tenantId, string appId)
        {
            var result = await ExecuteIntuneServiceMethodAsync(async () =>
            {
                // The route appId must be non-empty. The assignment collection the repository
                // returns is sent back unchanged.
                ApiInputValidation.RequireNonEmpty(appId, nameof(appId));

                var assignmentResult = await _intuneRepository.GetAssignmentCollection(appId).ConfigureAwait(false);
                return Ok(assignmentResult);
            }, "while getting assignment collection.").ConfigureAwait(false);

            return result;
        }

        /// <summary>
        /// Uses the same connect-then-query job flow as the other live report actions. The query
        /// gets useCache, which defaults to false, plus the tenant ID and product type.
        /// </summary>
        [HttpGet]
        [Authorize]
        [AuthorizeLocalGroupMember(VelverenRole.LocalAdmin, VelverenRole.IntuneRead, VelverenRole.IntuneWrite)]
        [Route("report/detectedapps")]
        [AsyncJobResponse(typeof(AlroRex.ConfigApi.DTOs.JobAcceptedDto))]
        public async Task<IHttpActionResult> GetDetectedApps([FromUri] Guid tenantId, [FromBody] List<TordeNia.ManagedApp> managedApps, [FromUri] bool useCache = false, [FromUri] string tenantName = "", [FromUri] ProductType productType = ProductType.Unknown)
        {
            if (tenantId == Guid.Empty)
            {
                return BadRequest("The 'tenantId' value must be a valid, non-empty GUID.");
            }

            var jobId = _jobManager.Enqueue(async (ct) =>
            {
                var result = await ExecuteIntuneReportServiceMethodAsync(async () =>
                    Ok(), "while getting detected apps.").ConfigureAwait(false);
                if (!(result is System.Web.Http.Results.OkResult))
                {
                    throw new InvalidOperationException($"Unable to connect to tenant {tenantId} while getting detected apps.");
                }
                var detectedApps = await _intuneReportRepository.GetDetectedApps(useCache, tenantId, productType).ConfigureAwait(false);
                return detectedApps;
            });

            var httpResponse = Request.CreateResponse(
                HttpStatusCode.Accepted,
                new { jobId });
            httpResponse.Headers.Location = new Uri($"/api/jobs/{jobId}", UriKind.Relative);
            return ResponseMessage(httpResponse);
        }

        /// <summary>
        /// Two GetEspProfiles overloads share a name but differ in route. This one,
        /// applications/{appId}/esp, lists the profiles tied to one app.
        /// </summary>
        [HttpGet]
        [Authorize]
        [AuthorizeLocalGroupMember(VelverenRole.LocalAdmin, VelverenRole.IntuneRead, VelverenRole.IntuneWrite)]
        [Route("applications/{appId}/esp")]
        public async Task<IHttpActionResult> GetEspProfiles([FromUri] Guid tenantId, string appId)
        {
            var result = await ExecuteIntuneServiceMethodAsync(async () =>
            {
                ApiInputValidation.RequireNonEmpty(appId, nameof(appId));

                var espProfiles = await _intuneRepository.GetEspProfiles(appId).ConfigureAwait(false);
                return Ok(espProfiles);
            }, "while getting ESP profiles for application.").ConfigureAwait(false);

            return result;
        }

        /// <summary>
        /// A GET to applications/esp also fits the applications/{appId} template. Web API attribute
        /// routing ranks literal segments ahead of parameters, so this action is chosen for that
        /// path.
        /// </summary>
        [HttpGet]
        [Authorize]
        [AuthorizeLocalGroupMember(VelverenRole.LocalAdmin, VelverenRole.IntuneRead, VelverenRole.IntuneWrite)]
        [Route("applications/esp")]
        public async Task<IHttpActionResult> GetEspProfiles([FromUri] Guid tenantId, [FromUri] bool refresh = false)
        {
            var result = await ExecuteIntuneServiceMethodAsync(async () =>
            {
                var espProfiles = await _intuneRepository.GetEspProfiles(refresh).ConfigureAwait(false);
                return Ok(espProfiles);
            }, "while getting ESP profiles for application.").ConfigureAwait(false);

            return result;
        }

        [HttpGet]
        [Authorize]
        [AuthorizeLocalGroupMember(VelverenRole.LocalAdmin, VelverenRole.IntuneRead, VelverenRole.IntuneWrite)]
        [Route("securitygroups/{groupId}/members")]
        public async Task<IHttpActionResult> GetGroupMembers([FromUri] Guid tenantId, string groupId)
        {
            // The route groupId must be non-empty. Members come back as the repository returns
            // them.
            var result = await ExecuteIntuneServiceMethodAsync(async () =>
            {
                ApiInputValidation.RequireNonEmpty(groupId, nameof(groupId));

                var members = await _intuneRepository.GetGroupMembers(groupId).ConfigureAwait(false);
                return Ok(members);
            }, "while getting group members.").ConfigureAwait(false);

            return result;
        }

        [HttpGet]
        [Authorize]
        [AuthorizeLocalGroupMember(VelverenRole.LocalAdmin, VelverenRole.IntuneRead, VelverenRole.IntuneWrite)]
        [Route("securitygroups/{groupId}/name")]
        public async Task<IHttpActionResult> GetGroupName([FromUri] Guid tenantId, string groupId, [FromUri] string defaultName)
        {
            // defaultName comes from the query string and is not checked. It goes to the
            // repository together with the validated groupId.
            var result = await ExecuteIntuneServiceMethodAsync(async () =>
            {
                ApiInputValidation.RequireNonEmpty(groupId, nameof(groupId));

                var groupName = await _intuneRepository.GetGroupName(groupId, defaultName).ConfigureAwait(false);
                return Ok(groupName);
            }, "while getting group name.").ConfigureAwait(false);

            return result;
        }

        [HttpGet]
        [Authorize]
        [AuthorizeLocalGroupMember(VelverenRole.LocalAdmin, VelverenRole.IntuneRead, VelverenRole.IntuneWrite)]
        [Route("registeredapplication")]
        public async Task<IHttpActionResult> GetRegisteredApplication([FromUri] Guid tenantId)
        {
            // The repository call takes no arguments, so from this action its only input is the
            // tenant connected by the wrapper.
            var result = await ExecuteIntuneServiceMethodAsync(async () =>
            {
                var registeredApp = await _intuneRepository.GetRegisteredApplication().ConfigureAwait(false);
                return Ok(registeredApp);
            }, "while getting registered application.").ConfigureAwait(false);

            return result;
        }

        [HttpGet]
        [Authorize]
        [AuthorizeLocalGroupMember(VelverenRole.LocalAdmin, VelverenRole.IntuneRead, VelverenRole.IntuneWrite)]
        [Route("registeredapplication/configuredsecretcredential")]
        public async Task<IHttpActionResult> GetConfiguredApplicationSecretCredential([FromUri] Guid tenantId)
        {
            // Like GetRegisteredApplication, this call takes no arguments and relies only on the
            // wrapper's connection. The credential object is returned unchanged.
            var result = await ExecuteIntuneServiceMethodAsync(async () =>
            {
                var passwordCredential = await _intuneRepository.GetConfiguredApplicationSecretCredential().ConfigureAwait(false);
                return Ok(passwordCredential);
            }, "while getting the configured application secret credential.").ConfigureAwait(false);

            return result;
        }

        [HttpGet]
        [Authorize]
        [AuthorizeLocalGroupMember(VelverenRole.LocalAdmin, VelverenRole.IntuneRead, VelverenRole.IntuneWrite)]
        [Route("entratenantid")]
        public async Task<IHttpActionResult> GetEntraTenantId([FromUri] Guid tenantId)
        {
            var result = await ExecuteIntuneServiceMethodAsync(async () =>
            {
                // The repository call is not awaited. It relies on the connection made by the
                // wrapper, and its result is returned rather than the tenantId query value.
                var entraTenantId = _intuneRepository.GetEntraTenantId();
                return Ok(entraTenantId);
            }, "while getting Entra tenant ID.").ConfigureAwait(false);

            return result;
        }

        [HttpGet]
        [Authorize]
        [AuthorizeLocalGroupMember(VelverenRole.LocalAdmin, VelverenRole.IntuneRead, VelverenRole.IntuneWrite)]
        [Route("rolescopetags")]
        public async Task<IHttpActionResult> GetRoleScopeTags([FromUri] Guid tenantId, [FromUri] bool refresh = false)
        {
            // refresh is false when omitted and is passed on unchanged.
            var result = await ExecuteIntuneServiceMethodAsync(async () =>
            {
                var roleScopeTags = await _intuneRepository.GetRoleScopeTagsAsync(refresh).ConfigureAwait(false);
                return Ok(roleScopeTags);
            }, "while getting role scope tags.").ConfigureAwait(false);

            return result;
        }

        [HttpGet]
        [Authorize]
        [AuthorizeLocalGroupMember(VelverenRole.LocalAdmin, VelverenRole.IntuneRead, VelverenRole.IntuneWrite)]
        [Route("securitygroups")]
        public async Task<IHttpActionResult> GetSecurityGroupCollection([FromUri] Guid tenantId, string nextLink = null)
        {
            // nextLink has no FromUri attribute, but as a simple string Web API binds it from the
            // URI by default. It is null when omitted and is passed on as is.
            var result = await ExecuteIntuneServiceMethodAsync(async () =>
            {
                var securityGroupResult = await _intuneRepository.GetSecurityGroupCollection(nextLink).ConfigureAwait(false);
                return Ok(securityGroupResult);
            }, "while getting security groups.").ConfigureAwait(false);

            return result;
        }

        [HttpGet]
        [Authorize]
        [AuthorizeLocalGroupMember(VelverenRole.LocalAdmin, VelverenRole.IntuneRead, VelverenRole.IntuneWrite)]
        [Route("securitygroups/search")]
        public async Task<IHttpActionResult> SearchSecurityGroup([FromUri] Guid tenantId, [FromUri] string partOfTheName, [FromUri] FilterDisplayName.Operator stringOperator)
        {
            // stringOperator binds from the query string as a FilterDisplayName.Operator value, a
            // type reached through the static using of RequestFilter. partOfTheName is not
            // checked.
            var result = await ExecuteIntuneServiceMethodAsync(async () =>
            {
                var groupCollection = await _intuneRepository.SearchSecurityGroup(partOfTheName, stringOperator).ConfigureAwait(false);
                return Ok(groupCollection);
            }, "while searching security group.").ConfigureAwait(false);

            return result;
        }

        [HttpGet]
        [Authorize]
        [AuthorizeLocalGroupMember(VelverenRole.LocalAdmin, VelverenRole.IntuneRead, VelverenRole.IntuneWrite)]
        [Route("filters")]
        public async Task<IHttpActionResult> GetFilterCollection([FromUri] Guid tenantId, string nextLink = null, [FromUri] bool refresh = false)
        {
            var result = await ExecuteIntuneServiceMethodAsync(async () =>
            {
                // An empty or missing nextLink calls the overload that takes refresh; any other
                // value calls the string overload, and refresh is then ignored. For example,
                // nextLink absent with refresh=true calls GetFilterCollectionAsync(true), while
                // nextLink="abc" calls GetFilterCollectionAsync("abc").
                var filters = string.IsNullOrEmpty(nextLink)
                    ? await _intuneRepository.GetFilterCollectionAsync(refresh).ConfigureAwait(false)
                    : await _intuneRepository.GetFilterCollectionAsync(nextLink).ConfigureAwait(false);
                return Ok(filters);
            }, "while getting filters.").ConfigureAwait(false);

            return result;
        }

        [HttpGet]
        [Authorize]
        [AuthorizeLocalGroupMember(VelverenRole.LocalAdmin, VelverenRole.IntuneRead, VelverenRole.IntuneWrite)]
        [Route("filters/{filterId}")]
        public async Task<IHttpActionResult> GetFilterById([FromUri] Guid tenantId, string filterId)
        {
            // The route filterId must be non-empty before the repository lookup runs.
            var result = await ExecuteIntuneServiceMethodAsync(async () =>
            {
                ApiInputValidation.RequireNonEmpty(filterId, nameof(filterId));

                var filter = await _intuneRepository.GetFilterByIdAsync(filterId).ConfigureAwait(false);
                return Ok(filter);
            }, "while getting filter by ID.").ConfigureAwait(false);

            return result;
        }

        [HttpGet]
        [Authorize]
        [AuthorizeLocalGroupMember(VelverenRole.LocalAdmin, VelverenRole.IntuneRead, VelverenRole.IntuneWrite)]
        [Route("filters/search")]
        public async Task<IHttpActionResult> SearchFilterGroup([FromUri] Guid tenantId, [FromUri] string partOfTheName)
        {
            // filters/search also fits filters/{filterId}; the literal segment makes routing pick
            // this action. partOfTheName is passed without a check.
            var result = await ExecuteIntuneServiceMethodAsync(async () =>
            {
                var filterCollection = await _intuneRepository.SearchFilterGroup(partOfTheName).ConfigureAwait(false);
                return Ok(filterCollection);
            }, "while searching filters.").ConfigureAwait(false);

            return result;
        }

        [HttpDelete]
        [Authorize]
        [AuthorizeLocalGroupMember(VelverenRole.LocalAdmin, VelverenRole.IntuneWrite)]
        [Route("applications/{appId}/esp/{espId}")]
        public async Task<IHttpActionResult> RemoveAppFromEsp([FromUri] Guid tenantId, string appId, string espId)
        {
            // Same path as AddAppToEsp but with DELETE. It makes the same two checks after
            // connecting, then removes the app from the profile.
            var result = await ExecuteIntuneServiceMethodAsync(async () =>
            {
                ApiInputValidation.RequireNonEmpty(appId, nameof(appId));
                ApiInputValidation.RequireNonEmpty(espId, nameof(espId));

                await _intuneRepository.RemoveAppFromEsp(appId, espId).ConfigureAwait(false);
                return Ok();
            }, "while removing app from ESP.").ConfigureAwait(false);

            return result;
        }

        [HttpDelete]
        [Authorize]
        [AuthorizeLocalGroupMember(VelverenRole.LocalAdmin, VelverenRole.IntuneWrite)]
        [Route("applications/{appId}/categories")]
        public async Task<IHttpActionResult> UnassignAppCategory([FromUri] Guid tenantId, string appId, [FromBody] CyraTia.MobileAppCategory category)
        {
            // The category to remove comes in the body of a DELETE. The route appId and the body
            // are both required, checked in that order after connecting.
            var result = await ExecuteIntuneServiceMethodAsync(async () =>
            {
                ApiInputValidation.RequireNonEmpty(appId, nameof(appId));
                ApiInputValidation.RequireBody(category, nameof(category));

                await _intuneRepository.UnassignAppCategoryAsync(appId, category).ConfigureAwait(false);
                return Ok();
            }, "while unassigning app categories.").ConfigureAwait(false);

            return result;
        }

        [HttpPut]
        [Authorize]
        [AuthorizeLocalGroupMember(VelverenRole.LocalAdmin, VelverenRole.IntuneWrite)]
        [Route("applications/{appId}/assignments/updateinplace")]
        public async Task<IHttpActionResult> UpdateAssignmentInPlace([FromUri] Guid tenantId, string appId, [FromBody] UpdateAssignmentInPlaceRequest requestBody)
        {
            var result = await ExecuteIntuneServiceMethodAsync(async () =>
            {
                // RequireBody checks only the body object. CurrentAssignment or
                // DesiredAssignmentSettings can still be null when they reach the repository.
                ApiInputValidation.RequireNonEmpty(appId, nameof(appId));
                ApiInputValidation.RequireBody(requestBody, nameof(requestBody));

                // Task.Run starts the update on the thread pool, and the await makes the 200 wait
                // until it finishes.
                await System.Threading.Tasks.Task.Run(() => _intuneRepository.UpdateAssignmentInPlace(
                    appId,
                    requestBody.CurrentAssignment,
                    requestBody.DesiredAssignmentSettings)).ConfigureAwait(false);
                return Ok();
            }, "while updating assignment in place.").ConfigureAwait(false);

            return result;
        }

        [HttpPut]
        [Authorize]
        [AuthorizeLocalGroupMember(VelverenRole.LocalAdmin, VelverenRole.IntuneWrite)]
        [Route("applications/{appId}/assignments")]
        public async Task<IHttpActionResult> UpdateAssignments([FromUri] Guid tenantId, string appId, [FromBody] UpdateAssignmentsRequest requestBody)
        {
            var result = await ExecuteIntuneServiceMethodAsync(async () =>
            {
                // As with the in-place update, only the body object is required. Either list is
                // null if the JSON leaves it out.
                ApiInputValidation.RequireNonEmpty(appId, nameof(appId));
                ApiInputValidation.RequireBody(requestBody, nameof(requestBody));

                await System.Threading.Tasks.Task.Run(() => _intuneRepository.UpdateAssignments(
                    appId,
                    requestBody.CurrentAssignments,
                    requestBody.DesiredAssignments)).ConfigureAwait(false);
                return Ok();
            }, "while updating assignments.").ConfigureAwait(false);

            return result;
        }

        /// <summary>
        /// Body of the in-place assignment update. It holds the assignment as it stands and the
        /// settings it should end up with, both bound from JSON by property name.
        /// </summary>
        public class UpdateAssignmentInPlaceRequest
        {
            public TordeNia.Intune.MobileAppAssignment CurrentAssignment { get; set; }

            public TordeNia.Intune.MobileAppAssignment DesiredAssignmentSettings { get; set; }
        }

        /// <summary>
        /// Body of the bulk assignment update. It holds the current and desired assignment lists,
        /// which go to the repository together in one call.
        /// </summary>
        public class UpdateAssignmentsRequest
        {
            public List<TordeNia.Intune.MobileAppAssignment> CurrentAssignments { get; set; }

            public List<TordeNia.Intune.MobileAppAssignment> DesiredAssignments { get; set; }
        }
    }
}
