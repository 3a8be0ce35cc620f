/*
 * Serves HTTP endpoints that read, upload and delete tenant icon files by handing each request to
 * ITenantIconService. Reading runs inside ExecuteServiceMethodAsync and returns raw image bytes or
 * 404. Upload and delete catch their own exceptions, log through djs only when it is not null, and
 * reply with a typed response object. Reading accepts either Intune role, while upload and delete
 * need IntuneWrite or LocalAdmin.
 */
using System;
using System.IO;
using System.Net;
using System.Net.Http;
using System.Security.Principal;
using System.Threading;
using System.Threading.Tasks;
using System.Web.Http;
using AlroRex.ConfigApi.DTOs;
using AlroRex.Configuration;
using AlroRex.Events;
using AlroRex.Factories;
using AlroRex.Models;
using AlroRex.Services.Interfaces;
using velveren.Logger;
using velveren.Logger.Extensions;

namespace AlroRex.ConfigApi.Controllers
{
    /// <summary>
    /// Exposes and accepts tenant sync status icons over the configuration service.
    /// </summary>
    public class TenantIconController : VelverenApiController
    {
        /// <summary>
        /// As in the additional content controller, only the token of the cancellation source
        /// reaches the base class.
        /// </summary>
        public TenantIconController(
            ITenantIconService tenantIconService,
            IEventAggregator eventAggregator,
            ILoggerFactory loggerFactory,
            CancellationTokenSource cancellationTokenSource)
            : base(eventAggregator, cancellationTokenSource.Token, loggerFactory.CreateInstance(nameof(TenantIconController)))
        {
            _tenantIconService = tenantIconService;
        }

        /// <summary>
        /// Prefix for all three routes. The DELETE action uses the "/files" suffix.
        /// </summary>
        private const string _baseRoute = "api/tenanticon";
        private readonly ITenantIconService _tenantIconService;

        /// <summary>
        /// Looks up an icon by relative path and streams its bytes with the content type the
        /// service supplies. A blank path returns 400. An unsuccessful result or null content
        /// returns 404, and the service message goes only to the debug log.
        /// </summary>
        [HttpGet]
        [Authorize]
        [AuthorizeLocalGroupMember(VelverenRole.LocalAdmin, VelverenRole.IntuneRead, VelverenRole.IntuneWrite)]
        [Route(_baseRoute + "/imagecontent")]
        public async Task<IHttpActionResult> GetImageContentAsync([FromUri] string relativePath)
        {
            return await ExecuteServiceMethodAsync(async () =>
            {
                if (string.IsNullOrWhiteSpace(relativePath))
                {
                    return BadRequest("A relativePath query parameter is required.");
                }

                TenantIconImageContentResponse response = _tenantIconService.ReadIconContent(relativePath);
                if (!response.Success || response.Content == null)
                {
                    _ = djs?.LogDebug($"Tenant icon request for '{relativePath}' returned no content: {response.Message}");
                    return NotFound();
                }

                return new StreamResult(new MemoryStream(response.Content), response.ContentType);
            }, "while reading tenant icon image content").ConfigureAwait(false);
        }

        /// <summary>
        /// Stores one icon for a tenant, taking the file content from the raw request body. Unlike
        /// additional content uploads, it writes no event log entry and passes no caller name to
        /// the service.
        /// </summary>
        [HttpPost]
        [Authorize]
        [AuthorizeLocalGroupMember(VelverenRole.LocalAdmin, VelverenRole.IntuneWrite)]
        [Route(_baseRoute + "/upload")]
        public async Task<IHttpActionResult> UploadIconAsync([FromUri] string fileName, [FromUri] string tenantId)
        {
            IPrincipal user = User;
            string callerName = user?.Identity?.Name ?? "unknown";

            try
            {
                if (string.IsNullOrWhiteSpace(fileName) || string.IsNullOrWhiteSpace(tenantId))
                {
                    await DrainRequestBodyAsync(Request).ConfigureAwait(false);
                    return BadRequest("A fileName and tenantId query parameter are required.");
                }

                Stream fileStream = await Request.Content.ReadAsStreamAsync().ConfigureAwait(false);
                // Content-Length falls back to 0 when the header is absent.
                long contentLength = Request.Content?.Headers?.ContentLength ?? 0;

                TenantIconUploadResponse result = await _tenantIconService.UploadIconAsync(
                    tenantId,
                    fileName,
                    fileStream,
                    contentLength,
                    _cancellationToken).ConfigureAwait(false);

                // Here a rejection comes back as a result rather than an exception. Success false
                // returns 400 with the service's own response object as the body.
                if (!result.Success)
                {
                    _ = djs?.LogWarning($"Rejected tenant icon upload '{fileName}' for tenant '{tenantId}' by {callerName}: {result.Message}");
                    return Content(HttpStatusCode.BadRequest, result);
                }

                _ = djs?.LogInformation($"Tenant icon '{result.FileName}' stored for tenant '{tenantId}' by {callerName} at {DateTime.UtcNow:o}.");

                return Ok(result);
            }
            catch (ArgumentException argumentException)
            {
                // Argument errors and path-length errors both map to 400 with a warning.
                // PathTooLongException needs its own catch because it is an IOException, not an
                // ArgumentException.
                await DrainRequestBodyAsync(Request).ConfigureAwait(false);
                _ = djs?.LogWarning($"Rejected tenant icon upload '{fileName}' for {callerName}: {argumentException.Message}");
                return Content(HttpStatusCode.BadRequest, new TenantIconUploadResponse
                {
                    Success = false,
                    FileName = fileName,
                    Message = argumentException.Message
                });
            }
            catch (PathTooLongException pathTooLongException)
            {
                await DrainRequestBodyAsync(Request).ConfigureAwait(false);
                _ = djs?.LogWarning($"Rejected tenant icon upload '{fileName}' for {callerName}: {pathTooLongException.Message}");
                return Content(HttpStatusCode.BadRequest, new TenantIconUploadResponse
                {
                    Success = false,
                    FileName = fileName,
                    Message = pathTooLongException.Message
                });
            }
            catch (Exception exception)
            {
                // Any other exception returns 500 with its message in the body.
                await DrainRequestBodyAsync(Request).ConfigureAwait(false);
                _ = djs?.LogException($"while uploading tenant icon '{fileName}' for {callerName}", exception);
                return Content(HttpStatusCode.InternalServerError, new TenantIconUploadResponse
                {
                    Success = false,
                    FileName = fileName,
                    Message = exception.Message
                });
            }
        }

        /// <summary>
        /// Deletes one icon by relative path. No caller name reaches the service; the name appears
        /// only in the log.
        /// </summary>
        [HttpDelete]
        [Authorize]
        [AuthorizeLocalGroupMember(VelverenRole.LocalAdmin, VelverenRole.IntuneWrite)]
        [Route(_baseRoute + "/files")]
        public async Task<IHttpActionResult> DeleteIconAsync([FromUri] string relativePath)
        {
            string callerName = User?.Identity?.Name ?? "unknown";

            try
            {
                if (string.IsNullOrWhiteSpace(relativePath))
                {
                    return BadRequest("A relativePath query parameter is required.");
                }

                TenantIconDeleteResponse response = _tenantIconService.DeleteIcon(relativePath);

                // An unsuccessful delete still returns 200 with Success false, and only a
                // successful one is logged.
                if (response.Success)
                {
                    _ = djs?.LogInformation($"Tenant icon '{response.RelativePath}' deleted by {callerName} at {DateTime.UtcNow:o}.");
                }

                return Ok(response);
            }
            catch (Exception exception)
            {
                // Exceptions during the delete become 500, with the path and message echoed back.
                _ = djs?.LogException($"while deleting tenant icon '{relativePath}' for {callerName}", exception);
                return Content(HttpStatusCode.InternalServerError, new TenantIconDeleteResponse
                {
                    Success = false,
                    RelativePath = relativePath,
                    Message = exception.Message
                });
            }
        }
    }
}
