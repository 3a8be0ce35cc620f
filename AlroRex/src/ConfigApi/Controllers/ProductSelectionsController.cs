using AlroRex.Events;
using AlroRex.Factories;
using AlroRex.Factories.Interfaces;
using AlroRex.OpenAPIs.Exceptions;
using AlroRex.Repositories.Interfaces;
using AlroRex.Services.Interfaces;
using velveren.Logger.Extensions;
using System;
using System.Linq;
using System.Threading;
using System.Web.Http;

namespace AlroRex.ConfigApi.Controllers
{
    /// <summary>
    /// Provides API endpoints for managing product selections in Intune environments.
    /// </summary>
    public class ProductSelectionsController : VelverenApiController
    {
        private readonly ICoreSettingsService _coreSettingsService;
        private readonly IVelverenPublisherAuthSettingsService _cloudSettingsService;
        private readonly IIntuneRepository _intuneRepository;

        public ProductSelectionsController(ICoreSettingsService coreSettingsService, IVelverenPublisherAuthSettingsService cloudSettingsService, IEventAggregator eventAggregator, ILoggerFactory loggerFactory, IFactory<IIntuneRepository> intuneRepositoryFactory, CancellationTokenSource cancellationTokenSource) :
            base(eventAggregator, cancellationTokenSource.Token, loggerFactory.CreateInstance(nameof(ProductSelectionsController)))
        {
            _coreSettingsService = coreSettingsService;
            _cloudSettingsService = cloudSettingsService;
            // Created once in the constructor. Connect below acts on this same instance.
            _intuneRepository = intuneRepositoryFactory.CreateInstance();
        }

        /// <summary>
        /// This action handles its own errors rather than going through ExecuteServiceMethodAsync.
        /// So there is no body drain, and a cancellation ends up as a 500 from the general catch
        /// rather than a 408.
        /// </summary>
        [HttpGet]
        [Authorize]
        [AuthorizeLocalGroupMember(VelverenRole.LocalAdmin, VelverenRole.ProductSelectionsRead)]
        /// <summary>
        /// Asynchronously retrieves the set of product selections for the Intune tenant associated with the specified
        /// cloud tenant.
        /// </summary>
        /// <remarks>The method resolves the target Intune tenant from the provided cloud tenant ID,
        /// connects to Intune if necessary, and requests the product selection summary from the cloud settings service.
        /// Caller must have appropriate permissions for both cloud and Intune resources.</remarks>
        /// <param name="velverenTenantId">The unique identifier of the cloud tenant for which to obtain Intune product selections. Must be
        /// a valid GUID.</param>
        /// <returns>An IHttpActionResult containing a dictionary that maps each Intune product selection to its enabled or
        /// disabled status. Returns BadRequest if the tenant ID is invalid, NotFound if the tenant is not found, the
        /// upstream status code if the cloud service fails, or InternalServerError if an error occurs during retrieval.</returns>
        public async System.Threading.Tasks.Task<IHttpActionResult> GetProductSelectionsAsync(string velverenTenantId)
        {
            // velverenTenantId is a route parameter, so the framework does not enforce the
            // type - reject anything that is not a well-formed GUID up front rather than
            // letting the parse (and the tenant lookup below) throw deeper in.
            if (!Guid.TryParse(velverenTenantId, out Guid velverenTenantGuid))
            {
                _logger?.LogWarning($"Rejected product selections request - '{velverenTenantId}' is not a valid tenant id (GUID).");
                // Returns before the try, so malformed ids never touch settings or Intune.
                return BadRequest("A valid velverenTenantId (GUID) is required.");
            }

            try
            {
                var settings = _coreSettingsService.GetCoreSettings();
                // Null IntuneTenants gives null and a 404. If Ids repeat, the first match wins.
                var selectedTenant = settings.IntuneTenants?.FirstOrDefault(t => t.Id == velverenTenantGuid);
                if (selectedTenant == null)
                {
                    _logger?.LogError($"Unable to find a tenant based on provided tenantId {velverenTenantId}");
                    return NotFound();
                }

                _logger?.LogDebug($"Found tenant {selectedTenant.AuthenticationSettings?.FriendlyName} based on tenantId {velverenTenantId}");
                
                // Use the stored Entra tenant id when available; otherwise connect to Intune to resolve it.
                Guid intuneTenantGuid = selectedTenant.EntraTenantId;
                // An empty stored id means Intune must be queried. The resolved id is not saved
                // here, so this runs on every such request.
                if (intuneTenantGuid == Guid.Empty)
                {
                    _logger?.LogDebug($"No stored Entra tenant id for velveren tenant {selectedTenant.Id}; connecting to Intune to resolve it.");
                    await _intuneRepository.Connect(selectedTenant.Id).ConfigureAwait(false);
                    var intuneProxy = await _intuneRepository.GetIntuneProxyAsync().ConfigureAwait(false);
                    string intuneTenantId = intuneProxy?.IntuneTenantId;
                    _logger?.LogDebug($"Resolved Entra tenant id '{intuneTenantId}' for velveren tenant {velverenTenantId}.");
                    // A null proxy, a null id or an unparsable id leaves intuneTenantGuid as
                    // Guid.Empty, which the 400 branch below handles.
                    Guid.TryParse(intuneTenantId, out intuneTenantGuid);
                }
                else
                {
                    _logger?.LogDebug($"Using stored Entra tenant id '{intuneTenantGuid}' for velveren tenant {velverenTenantId}.");
                }

                if (intuneTenantGuid != Guid.Empty)
                {
                    _logger?.LogInformation($"Getting product selections for Intune tenant {intuneTenantGuid}");
                    // Uses the token from the injected CancellationTokenSource, not a per-request
                    // token.
                    var productSelections = await _cloudSettingsService.GetIntuneProductSelectionSummaryAsync(intuneTenantGuid, null, _cancellationToken).ConfigureAwait(false);
                    return Ok(productSelections);
                }
                else
                {
                    _logger?.LogError($"Failed to get the Intune tenant ID from the access token for velveren tenant {velverenTenantId}");
                    return BadRequest("Failed to get the Intune tenant ID");
                }
            }
            catch (ApiException apiEx) when (apiEx.StatusCode == 404)
            {
                // No product selections for this tenant - surface as a 404 instead of
                // mapping the cloud's not-found into a 500.
                _logger?.LogDebug($"No product selections found for tenantId {velverenTenantId}: {apiEx.Message}");
                return NotFound();
            }
            catch (ApiException apiEx)
            {
                // Preserve the upstream cloud service status code (e.g. 429 rate limiting, 5xx)
                // rather than masking every failure as a generic 500.
                _logger?.LogException($"Cloud settings service returned {apiEx.StatusCode} while getting product selections for tenantId {velverenTenantId}", apiEx);
                // The 404 catch above must stay before this one, or not-found would land here.
                // Examples: 429 stays 429, while 302 or 0 becomes 500.
                var statusCode = apiEx.StatusCode >= 400 && apiEx.StatusCode <= 599
                    ? (System.Net.HttpStatusCode)apiEx.StatusCode
                    : System.Net.HttpStatusCode.InternalServerError;
                return Content(statusCode, new
                {
                    Message = apiEx.Message,
                    ErrorCode = apiEx.StatusCode
                });
            }
            catch (Exception ex)
            {
                _logger?.LogException($"while getting product selections for tenantId {velverenTenantId}", ex);
                // How much exception detail reaches the client follows the configured
                // IncludeErrorDetailPolicy.
                return InternalServerError(ex);
            }
        }
    }
}
