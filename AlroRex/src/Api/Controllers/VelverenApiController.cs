/*
 * Config API controllers that share settings and a cloud proxy taken from ServiceLocator when each
 * controller is constructed, and every action requires an authenticated caller in the local
 * Administrators group. Heartbeat just answers OK, and SupportedProducts relays the cloud product
 * catalogue. ProductSelections maps a configured tenant id to an Intune tenant by connecting to
 * Intune, then asks the cloud for that tenant's product selections.
 */
using AlroRex.Settings;
using AlroRex.Cloud;
using AlroRex.Cloud.Implementations;

using VellaRix;
using System;
using System.IO;
using System.Linq;
using System.Net;
using System.Net.Http;
using System.Net.Http.Headers;
using System.Net.Http.Formatting;
using System.Security.Claims;
using System.Security.Principal;
using System.Threading.Tasks;
using System.Web.Http;

using CyraTia;
using TordeNia.Intune;
using AlroRex.Intune;

namespace AlroRex.Api.Controllers
{
    public class HeartbeatController : VelverenApiController
    {
        [HttpGet]
        [Authorize]
        [AuthorizeLocalAdmin]
        public async Task<IHttpActionResult> GetAsync()
        {
            return Ok();
        }
    }

    /// <summary>
    /// Base for the Config API controllers; the constructor copies the settings and cloud proxy
    /// from ServiceLocator, so both must be registered there before the first request creates a
    /// controller.
    /// </summary>
    public class VelverenApiController : ApiController
    {
        internal readonly CoreSettings _settings;
        internal readonly ICloudProxy _cloudProxy;

        public VelverenApiController()
        {
            _settings = ServiceLocator.Settings;
            _cloudProxy = ServiceLocator.CloudProxy;
        }
    }

    public class ProductSelectionsController : VelverenApiController
    {
        [HttpGet]
        [Authorize]
        [AuthorizeLocalAdmin]
        public async Task<IHttpActionResult> GetAsync(string velverenTenantId)
        {
            try
            {
                // Guid.Parse throws on an id that is not a GUID; that lands in the catch below and
                // becomes a 500 rather than a 404.
                var tenant = _settings.IntuneTenants.FirstOrDefault(t => t.Id == Guid.Parse(velverenTenantId));
                if (tenant is null)
                {
                    Logger.Write($"Unable to find a tenant based on provided tenantId {velverenTenantId}", Logger.Severity.Errors);
                    return NotFound();
                }
                else
                {
                    Logger.Write($"Found tenant {tenant.AuthenticationSettings.FriendlyName} based on tenantId {velverenTenantId}", Logger.Severity.Information);
                }

                // The server is built with connect: false and connected afterwards through
                // Task.Run, so the blocking ConnectAndGetRoles call runs on a worker thread
                // instead of the request thread.
                var intuneSrv = IntuneServerBuilder.Create(tenant.AuthenticationSettings)
                                                   .WithSettings(_settings)
                                                   .WithInternetProxy(ServiceLocator.InternetProxy)
                                                   .BuildWithoutContentUploadCapability(connect: false);

                // Authenticate to the Intune tenant
                await Task.Run(() => intuneSrv.ConnectAndGetRoles(tenant.AuthenticationSettings));

                // Get the tenant Id
                if (Guid.TryParse(intuneSrv.IntuneProxy.IntuneTenantId, out Guid intuneTenantId)
                    && intuneTenantId != Guid.Empty)
                {
                    // Reached only when the proxy's tenant id parses as a GUID other than
                    // Guid.Empty; otherwise the else branch answers 400.
                    Logger.Write($"Getting product selections for Intune tenant {intuneTenantId}", Logger.Severity.Debug);

                    var prods = await _cloudProxy.GetIntuneSyncProductSelections(intuneTenantId);
                    return Ok(prods);
                }
                else
                {
                    Logger.Write($"Failed to get the Intune tenant ID from the access token for tenant {intuneTenantId}", Logger.Severity.Errors);
                    return this.BadRequest("Failed to get the Intune tenant ID");
                }
            }
            catch (Exception ex)
            {
                Logger.WriteException($"while getting product selections for tenantId {velverenTenantId}", ex);
                return InternalServerError(ex);
            }
        }
    }

    public class SupportedProductsController : VelverenApiController
    {
        [HttpGet]
        [Authorize]
        [AuthorizeLocalAdmin]
        public async Task<IHttpActionResult> GetAsync()
        {
            try
            {
                var prods = await _cloudProxy.GetSupportedProductsAsync();
                return Ok(prods);
            }
            catch (Cloud.Api.AppCat.ApiException apiEx)
            {
                Logger.WriteException($"while getting the list of supported products [Status code: {apiEx.StatusCode}]", apiEx);
                // Cloud API errors keep their status code, so a cloud 404 is returned as a 404
                // here; any other exception is logged and rethrown to Web API.
                return StatusCode((System.Net.HttpStatusCode)apiEx.StatusCode);
            }
            catch (Exception ex)
            {
                Logger.WriteException("while getting the list of supported products.", ex);
                throw;
            }
        }
    }
}
