using AlroRex.ConfigApi.DTOs;
using AlroRex.Events;
using AlroRex.Factories;
using AlroRex.Services.Interfaces;
using PelbeFen;
using System;
using System.IO;
using System.Net;
using System.Net.Http;
using System.Threading;
using System.Threading.Tasks;
using System.Web.Http;
using velveren.Logger.Extensions;

namespace AlroRex.ConfigApi.Controllers
{
    /// <summary>
    /// API endpoints for the staged content files delivered with a product configuration.
    ///
    /// Files are sent as raw request bodies, with the name carried in the query string.
    /// Read access allows any local role that can use the content folder; uploads and deletions
    /// are restricted to the local administrator or the staged content write group.
    /// </summary>
    public class LocalContentController : VelverenApiController
    {
        /// <summary>
        /// The route attributes on each action repeat this prefix as a literal, so changing it here
        /// moves no endpoint.
        /// </summary>
        private const string _baseRoute = "api/localcontent";

        /// <summary>
        /// The staged content file service.
        /// </summary>
        private readonly ILocalContentUploadService _localContentUploadService;

        /// <summary>
        /// The token comes from a shared source, so cancelling that source cancels in-flight
        /// uploads started through this controller.
        /// </summary>
        public LocalContentController(ILocalContentUploadService localContentUploadService, IEventAggregator eventAggregator, ILoggerFactory loggerFactory, 
            CancellationTokenSource cancellationTokenSource) : base(eventAggregator, cancellationTokenSource.Token, loggerFactory.CreateInstance(nameof(LocalContentController)))
        {

            _localContentUploadService = localContentUploadService;
        }

        /// <summary>
        /// Lists the staged content files in storage.
        /// </summary>
        /// <returns>The matching staged content files.</returns>
        [HttpGet]
        [Route("api/localcontent/files")]
        [Authorize]
        [AuthorizeLocalGroupMember(VelverenRole.LocalAdmin, VelverenRole.StagedContentRead, VelverenRole.StagedContentReadWrite)]
        public async Task<IHttpActionResult> GetFilesAsync()
        {
            // The listing call is synchronous; the async lambda exists only to fit the shared
            // wrapper, which logs failures under the given context text.
            var result = await ExecuteServiceMethodAsync(async () =>
            {
                var response = _localContentUploadService.ListFiles();
                return Ok(response);
            }, "while listing staged content files").ConfigureAwait(false);

            return result;
        }

        /// <summary>
        /// Checks the free space available on the staged content volume.
        /// </summary>
        /// <param name="requiredBytes">Optional. The number of bytes an upload will need.</param>
        [HttpGet]
        [Route("api/localcontent/space")]
        [Authorize]
        [AuthorizeLocalGroupMember(VelverenRole.LocalAdmin, VelverenRole.StagedContentRead, VelverenRole.StagedContentReadWrite)]
        public async Task<IHttpActionResult> GetSpaceAsync([FromUri] long requiredBytes = 0)
        {
            var result = await ExecuteServiceMethodAsync(async () =>
            {
                // A requiredBytes of zero, the default when the query omits it, asks only for the
                // current free space.
                var response = _localContentUploadService.CheckSpace(requiredBytes);
                return Ok(response);
            }, "while checking staged content disk space").ConfigureAwait(false);

            return result;
        }

        /// <summary>
        /// Matches a file name (and optional digest) against the staged content files.
        /// </summary>
        /// <param name="fileName">The name of the file to match.</param>
        /// <param name="digest">Optional. The digest of the file.</param>
        [HttpGet]
        [Route("api/localcontent/match")]
        [Authorize]
        [AuthorizeLocalGroupMember(VelverenRole.LocalAdmin, VelverenRole.StagedContentRead, VelverenRole.StagedContentReadWrite)]
        public async Task<IHttpActionResult> MatchFileAsync([FromUri] string fileName, [FromUri] string digest = null)
        {
            var result = await ExecuteServiceMethodAsync(async () =>
            {
                // Empty or whitespace names are rejected here so the service never sees them; a
                // null digest is passed on as meaning no digest check.
                if (string.IsNullOrWhiteSpace(fileName))
                {
                    return BadRequest("A fileName query parameter is required.");
                }
                try
                {
                    var response = _localContentUploadService.MatchFile(fileName, digest);
                    return Ok(response);
                }
                catch (ArgumentException ex)
                {
                    _logger.LogWarning($"Rejected staged content match for '{fileName}': {ex.Message}");
                    return BadRequest(ex.Message);
                }
            }, "while matching staged content files").ConfigureAwait(false);

            return result;
        }

        /// <summary>
        /// Uploads a single staged content file. The raw body is the file itself; the file name is
        /// carried in the query string.
        /// </summary>
        /// <param name="fileName">The file name to store it as.</param>
        /// <param name="storeInSubfolder">Optional. <c>true</c> to store the file in a content subfolder.</param>
        [HttpPost]
        [Route("api/localcontent/upload")]
        [Authorize]
        [AuthorizeLocalGroupMember(VelverenRole.LocalAdmin, VelverenRole.StagedContentReadWrite)]
        public async Task<IHttpActionResult> UploadFileAsync([FromUri] string fileName, [FromUri] bool storeInSubfolder = false)
        {
            // An anonymous or nameless identity is still logged and passed on as "unknown" rather
            // than failing the upload.
            var callerName = this.User?.Identity?.Name ?? "unknown";

            // This action does not use the shared wrapper, because each failure kind needs its own
            // status code and the body must be drained first.
            try
            {
                if (string.IsNullOrWhiteSpace(fileName))
                {
                    // The unread body is consumed before replying so the client can finish sending
                    // and receive the error instead of a dropped connection.
                    await DrainRequestBodyAsync(Request).ConfigureAwait(false);
                    return BadRequest("A fileName query parameter is required.");
                }

                var content = await Request.Content.ReadAsStreamAsync().ConfigureAwait(false);
                // A missing Content-Length header becomes 0; the service decides what a zero
                // length means for its space check.
                var contentLength = Request.Content?.Headers?.ContentLength ?? 0;

                var result = await _localContentUploadService.UploadFileAsync(fileName, content, callerName, contentLength, storeInSubfolder, _cancellationToken).ConfigureAwait(false);

                _logger.LogEvent($"Staged content file '{result.File?.RelativePath ?? result.FileName}' ({result.File?.SizeBytes ?? 0} bytes) uploaded by {callerName} at {DateTime.UtcNow:o}.",
                    System.Diagnostics.EventLogEntryType.Information, VelverenEventIds.LocalContentFileUploaded);

                return Ok(result);
            }
            catch (InsufficientDiskSpaceException ex)
            {
                await DrainRequestBodyAsync(Request).ConfigureAwait(false);
                _logger.LogException($"insufficient disk space uploading staged content file '{fileName}' for {callerName}", ex);
                _logger.LogEvent($"Failed to upload staged content file '{fileName}' requested by {callerName} at {DateTime.UtcNow:o}. {ex.Message}",
                    System.Diagnostics.EventLogEntryType.Error, VelverenEventIds.LocalContentUploadFailed);
                // 507 Insufficient Storage has no HttpStatusCode member in this framework, so the
                // number is cast directly.
                return Content((HttpStatusCode)507, new LocalContentUploadResponse { Success = false, FileName = fileName, Message = ex.Message });
            }
            catch (ArgumentException ex)
            {
                await DrainRequestBodyAsync(Request).ConfigureAwait(false);
                _logger.LogWarning($"Rejected staged content upload '{fileName}' for {callerName}: {ex.Message}");
                return Content(HttpStatusCode.BadRequest, new LocalContentUploadResponse { Success = false, FileName = fileName, Message = ex.Message });
            }
            catch (Exception ex)
            {
                // Any other failure still drains the body and is written to the event log, then
                // returns 500 with the message in the standard response shape.
                await DrainRequestBodyAsync(Request).ConfigureAwait(false);
                _logger.LogException($"while uploading staged content file '{fileName}' for {callerName}", ex);
                _logger.LogEvent($"Failed to upload staged content file '{fileName}' requested by {callerName} at {DateTime.UtcNow:o}. {ex.Message}",
                    System.Diagnostics.EventLogEntryType.Error, VelverenEventIds.LocalContentUploadFailed);
                return Content(HttpStatusCode.InternalServerError, new LocalContentUploadResponse { Success = false, FileName = fileName, Message = ex.Message });
            }
        }

        /// <summary>
        /// Deletes a single staged content file out of storage.
        /// </summary>
        /// <param name="relativePath">The relative path of the file to delete.</param>
        [HttpDelete]
        [Route("api/localcontent/files")]
        [Authorize]
        [AuthorizeLocalGroupMember(VelverenRole.LocalAdmin, VelverenRole.StagedContentReadWrite)]
        public async Task<IHttpActionResult> DeleteFileAsync([FromUri] string relativePath)
        {
            var callerName = this.User?.Identity?.Name ?? "unknown";

            try
            {
                if (string.IsNullOrWhiteSpace(relativePath))
                {
                    return BadRequest("A relativePath query parameter is required.");
                }

                // Deletion can report Success false without throwing; that result is returned as
                // 200, and only successes are written to the event log.
                var result = _localContentUploadService.DeleteFile(relativePath, callerName);

                if (result.Success)
                {
                    _logger.LogEvent($"Staged content file '{result.RelativePath}' deleted by {callerName} at {DateTime.UtcNow:o}.",
                        System.Diagnostics.EventLogEntryType.Information, VelverenEventIds.LocalContentFileDeleted);
				}

				return Ok(result);
            }
            catch (Exception ex)
            {
                _logger.LogException($"while deleting staged content file '{relativePath}' for {callerName}", ex);
                _logger.LogEvent($"Failed to delete staged content file '{relativePath}' requested by {callerName} at {DateTime.UtcNow:o}. {ex.Message}",
                    System.Diagnostics.EventLogEntryType.Error, VelverenEventIds.LocalContentDeleteFailed);
                return Content(HttpStatusCode.InternalServerError, new LocalContentDeleteResponse { Success = false, RelativePath = relativePath, Message = ex.Message });
            }
        }
    }
}
