/*
 * HTTP endpoints for a tenant-icon library: they check query input and hand reading, uploading and
 * deleting to the injected ITenantIconService. Reading returns the icon's bytes as a stream, or
 * 404 when the service has nothing. Upload passes the raw request body stream to the service; a
 * failure the service reports, and argument or path-length exceptions, map to 400, and anything
 * else maps to 500. Outcomes go only to the application logger through null-conditional calls,
 * with no Event Log entries.
 */
using System;
using System.Net;
using System.Security.Principal;
using System.Threading;
using System.Web.Http;
using velveren.Logger.Extensions;
using AlroRex.ConfigApi.DTOs;
using AlroRex.Events;
using AlroRex.Factories;
using AlroRex.Services;
using AlroRex.Services.Interfaces;

namespace AlroRex.ConfigApi.Controllers
{
    /// <summary>
    /// Controller owning the <c>api/tenanticon</c> routes used to manage the
    /// Intune tenant-icon library.
    ///
    /// Reading is gated on <see cref="VelverenRole.IntuneRead"/> or <see cref="VelverenRole.IntuneWrite"/>;
    /// upload and delete are gated on <see cref="VelverenRole.IntuneWrite"/> (a local admin also
    /// always qualifies via the <see cref="AuthorizeLocalGroupMemberAttribute"/>).
    /// </summary>
    public class TenantIconController : VelverenApiController
    {
        /// <summary>
        /// Const so it can be concatenated into the Route attribute templates.
        /// </summary>
        private const string _baseRoute = "api/tenanticon";

        private readonly ITenantIconService _tenantIconService;

        /// <summary>
        /// Wired as in AdditionalContentController: the base receives the injected source's token
        /// and a logger named after this controller.
        /// </summary>
        public TenantIconController(ITenantIconService tenantIconService,
            IEventAggregator eventAggregator,
            ILoggerFactory loggerFactory,
            CancellationTokenSource cancellationTokenSource)
            : base(eventAggregator, cancellationTokenSource.Token, loggerFactory.CreateInstance(nameof(TenantIconController)))
        {
            _tenantIconService = tenantIconService;
        }

        /// <summary>
        /// Reads the raw bytes of a single stored tenant icon identified by its
        /// library-root-relative path.
        /// Gated on <see cref="VelverenRole.IntuneRead"/> or <see cref="VelverenRole.IntuneWrite"/>
        /// (a local admin also always qualifies).
        /// </summary>
        [HttpGet]
        [Authorize]
        [AuthorizeLocalGroupMember(VelverenRole.LocalAdmin, VelverenRole.IntuneRead, VelverenRole.IntuneWrite)]
        [Route(template: _baseRoute + "/imagecontent")]
        public async System.Threading.Tasks.Task<IHttpActionResult> GetImageContentAsync([FromUri] string relativePath)
        {
            return await ExecuteServiceMethodAsync(async () =>
            {
                // A blank path gets a 400 before the service is touched.
                if (string.IsNullOrWhiteSpace(relativePath))
                {
                    return BadRequest("A relativePath query parameter is required.");
                }

                TenantIconImageContentResponse response = _tenantIconService.ReadIconContent(relativePath);
                // A failed read and a success with null Content both become a 404; the service's
                // message is logged only at debug level.
                if (!response.Success || response.Content == null)
                {
                    _logger?.LogDebug($"Tenant icon request for '{relativePath}' returned no content: {response.Message}");
                    return NotFound();
                }

                // The bytes are wrapped in a MemoryStream and sent with the content type the
                // service supplied.
                return new StreamResult(new System.IO.MemoryStream(response.Content), response.ContentType);
            }, "while reading tenant icon image content").ConfigureAwait(false);
        }

        /// <summary>
        /// Uploads a single tenant-icon source file for the given tenant. The raw file bytes
        /// are the request body; validation happens in the tenant icon service.
        /// </summary>
        [HttpPost]
        [Authorize]
        [AuthorizeLocalGroupMember(VelverenRole.LocalAdmin, VelverenRole.IntuneWrite)]
        [Route(template: _baseRoute + "/upload")]
        public async System.Threading.Tasks.Task<IHttpActionResult> UploadIconAsync(
            [FromUri] string fileName,
            [FromUri] string tenantId)
        {
            // Falls back to "unknown" when no user, identity or name is present; here it appears
            // only in log text and is not passed to the service.
            string callerName = User?.Identity?.Name ?? "unknown";

            try
            {
                // For a blank fileName or tenantId, the body is drained first and then 400 is
                // returned.
                if (string.IsNullOrWhiteSpace(fileName) || string.IsNullOrWhiteSpace(tenantId))
                {
                    await DrainRequestBodyAsync(Request).ConfigureAwait(false);
                    return BadRequest("A fileName and tenantId query parameter are required.");
                }

                System.IO.Stream contentStream = await Request.Content.ReadAsStreamAsync().ConfigureAwait(false);
                // A missing Content-Length header becomes 0 before it goes to the service with the
                // stream.
                long contentLength = Request.Content?.Headers?.ContentLength ?? 0L;

                TenantIconUploadResponse response = await _tenantIconService.UploadIconAsync(
                    tenantId, fileName, contentStream, contentLength, _cancellationToken).ConfigureAwait(false);

                // The service can report a rejection through Success being false instead of
                // throwing; that is answered with 400 and the service's own response, without a
                // drain call.
                if (!response.Success)
                {
                    _logger?.LogWarning($"Rejected tenant icon upload '{fileName}' for tenant '{tenantId}' by {callerName}: {response.Message}");
                    return Content(HttpStatusCode.BadRequest, response);
                }

                // Logged at information level only; a success returns the service response as 200.
                _logger?.LogInformation($"Tenant icon '{response.FileName}' stored for tenant '{tenantId}' by {callerName} at {DateTime.UtcNow:o}.");
                return Ok(response);
            }
            catch (ArgumentException ex)
            {
                // An argument error thrown during upload, including its subclasses, maps to 400
                // after the body is drained.
                await DrainRequestBodyAsync(Request).ConfigureAwait(false);
                _logger?.LogWarning($"Rejected tenant icon upload '{fileName}' for {callerName}: {ex.Message}");
                return Content(HttpStatusCode.BadRequest, new TenantIconUploadResponse
                {
                    Success = false,
                    FileName = fileName,
                    Message = ex.Message
                });
            }
            catch (System.IO.PathTooLongException ex)
            {
                // PathTooLongException sits outside the ArgumentException hierarchy, so it has its
                // own 400 handler.
                await DrainRequestBodyAsync(Request).ConfigureAwait(false);
                _logger?.LogWarning($"Rejected tenant icon upload '{fileName}' for {callerName}: {ex.Message}");
                return Content(HttpStatusCode.BadRequest, new TenantIconUploadResponse
                {
                    Success = false,
                    FileName = fileName,
                    Message = ex.Message
                });
            }
            catch (Exception ex)
            {
                // Everything else, including other I/O failures, becomes a 500 with the exception
                // message.
                await DrainRequestBodyAsync(Request).ConfigureAwait(false);
                _logger?.LogException($"while uploading tenant icon '{fileName}' for {callerName}", ex);
                return Content(HttpStatusCode.InternalServerError, new TenantIconUploadResponse
                {
                    Success = false,
                    FileName = fileName,
                    Message = ex.Message
                });
            }
        }

        /// <summary>
        /// Deletes a single stored tenant icon identified by its library-root-relative
        /// path. Gated on <see cref="VelverenRole.IntuneWrite"/> (a local admin also always
        /// qualifies).
        /// </summary>
        [HttpDelete]
        [Authorize]
        [AuthorizeLocalGroupMember(VelverenRole.LocalAdmin, VelverenRole.IntuneWrite)]
        [Route(template: _baseRoute + "/files")]
        public async System.Threading.Tasks.Task<IHttpActionResult> DeleteIconAsync([FromUri] string relativePath)
        {
            string callerName = User?.Identity?.Name ?? "unknown";

            try
            {
                if (string.IsNullOrWhiteSpace(relativePath))
                {
                    return BadRequest("A relativePath query parameter is required.");
                }

                // DeleteIcon receives only the path; the caller name is used just for logging.
                TenantIconDeleteResponse response = _tenantIconService.DeleteIcon(relativePath);

                // Logged only when the service reports success.
                if (response.Success)
                {
                    _logger?.LogInformation($"Tenant icon '{response.RelativePath}' deleted by {callerName} at {DateTime.UtcNow:o}.");
                }

                // Returned as 200 even when Success is false, so the flag in the body carries the
                // result.
                return Ok(response);
            }
            catch (Exception ex)
            {
                // An exception becomes a 500 with the requested path echoed back.
                _logger?.LogException($"while deleting tenant icon '{relativePath}' for {callerName}", ex);
                return Content(HttpStatusCode.InternalServerError, new TenantIconDeleteResponse
                {
                    Success = false,
                    RelativePath = relativePath,
                    Message = ex.Message
                });
            }
        }
    }
}
