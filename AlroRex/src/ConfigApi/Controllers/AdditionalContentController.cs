/*
 * Serves HTTP endpoints for additional content. Each action checks its query or body input, calls
 * one IAdditionalContentUploadService method and turns the result or exception into an HTTP
 * response. The read endpoints run inside ExecuteServiceMethodAsync with a short context string.
 * Upload, migrate and delete catch their own exceptions so they can choose the status code and
 * write log entries naming the caller, whose name comes from the request principal and falls back
 * to "unknown". Upload passes the request body stream straight to the service, and each of its
 * rejection or failure paths awaits DrainRequestBodyAsync before answering.
 */
using System;
using System.Diagnostics;
using System.IO;
using System.Linq;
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
using velveren.FileSystem;
using velveren.Logger;
using velveren.Logger.Extensions;

namespace AlroRex.ConfigApi.Controllers
{
    /// <summary>
    /// Exposes uploaded additional content over the configuration service: listing, reading,
    /// uploading, migrating and deleting the stored files.
    /// </summary>
    public class AdditionalContentController : VelverenApiController
    {
        /// <summary>
        /// Only the token of the injected CancellationTokenSource goes to the base class, and the
        /// logger is created under this controller's own name.
        /// </summary>
        public AdditionalContentController(
            IAdditionalContentUploadService additionalContentUploadService,
            IEventAggregator eventAggregator,
            ILoggerFactory loggerFactory,
            CancellationTokenSource cancellationTokenSource)
            : base(eventAggregator, cancellationTokenSource.Token, loggerFactory.CreateInstance(nameof(AdditionalContentController)))
        {
            _additionalContentUploadService = additionalContentUploadService;
        }

        /// <summary>
        /// Route prefix for every action. The GET listing and the DELETE action both use the
        /// "/files" suffix and are told apart only by HTTP verb.
        /// </summary>
        private const string _baseRoute = "api/additionalcontent";
        private readonly IAdditionalContentUploadService _additionalContentUploadService;

        /// <summary>
        /// Lists files for one productType and appId pair. A blank value in either returns 400
        /// before the service is called. Callers need LocalAdmin, read or read-write rights.
        /// </summary>
        [HttpGet]
        [Authorize]
        [AuthorizeLocalGroupMember(VelverenRole.LocalAdmin, VelverenRole.AdditionalContentRead, VelverenRole.AdditionalContentReadWrite)]
        [Route(_baseRoute + "/files")]
        public async Task<IHttpActionResult> GetFilesAsync([FromUri] string productType, [FromUri] string appId)
        {
            return await ExecuteServiceMethodAsync(async () =>
            {
                if (string.IsNullOrWhiteSpace(productType) || string.IsNullOrWhiteSpace(appId))
                {
                    return BadRequest("A productType and appId query parameter are required.");
                }

                AdditionalContentListResponse response = _additionalContentUploadService.ListFiles(productType, appId);
                return Ok(response);
            }, "while listing additional content files").ConfigureAwait(false);
        }

        /// <summary>
        /// Reports disk space from the service. When requiredBytes is left out of the query it
        /// binds as 0, so the service is asked about zero required bytes.
        /// </summary>
        [HttpGet]
        [Authorize]
        [AuthorizeLocalGroupMember(VelverenRole.LocalAdmin, VelverenRole.AdditionalContentRead, VelverenRole.AdditionalContentReadWrite)]
        [Route(_baseRoute + "/space")]
        public async Task<IHttpActionResult> GetSpaceAsync([FromUri] long requiredBytes = 0)
        {
            return await ExecuteServiceMethodAsync(async () =>
            {
                AdditionalContentSpaceResponse response = _additionalContentUploadService.CheckSpace(requiredBytes);
                return Ok(response);
            }, "while checking additional content disk space").ConfigureAwait(false);
        }

        /// <summary>
        /// Asks the service whether a path is readable. This action rejects only a blank path and
        /// passes any other value through unchanged.
        /// </summary>
        [HttpGet]
        [Authorize]
        [AuthorizeLocalGroupMember(VelverenRole.LocalAdmin, VelverenRole.AdditionalContentRead, VelverenRole.AdditionalContentReadWrite)]
        [Route(_baseRoute + "/pathreadable")]
        public async Task<IHttpActionResult> GetPathReadableAsync([FromUri] string path)
        {
            return await ExecuteServiceMethodAsync(async () =>
            {
                if (string.IsNullOrWhiteSpace(path))
                {
                    return BadRequest("A path query parameter is required.");
                }

                AdditionalContentPathReadableResponse response = _additionalContentUploadService.CheckPathReadable(path);
                return Ok(response);
            }, "while checking additional content path readability").ConfigureAwait(false);
        }

        /// <summary>
        /// Returns file content inside the service's response object, serialized by Ok. The image
        /// action below sends raw bytes instead.
        /// </summary>
        [HttpGet]
        [Authorize]
        [AuthorizeLocalGroupMember(VelverenRole.LocalAdmin, VelverenRole.AdditionalContentRead, VelverenRole.AdditionalContentReadWrite)]
        [Route(_baseRoute + "/filecontent")]
        public async Task<IHttpActionResult> GetFileContentAsync([FromUri] string path)
        {
            return await ExecuteServiceMethodAsync(async () =>
            {
                if (string.IsNullOrWhiteSpace(path))
                {
                    return BadRequest("A path query parameter is required.");
                }

                AdditionalContentFileContentResponse response = _additionalContentUploadService.ReadFileContent(path);
                return Ok(response);
            }, "while reading additional content file content").ConfigureAwait(false);
        }

        /// <summary>
        /// Sends image bytes as the raw response body with the content type the service supplies.
        /// Unlike the other GET actions, the AdditionalContentRead role alone does not grant access
        /// here.
        /// </summary>
        [HttpGet]
        [Authorize]
        [AuthorizeLocalGroupMember(VelverenRole.LocalAdmin, VelverenRole.AdditionalContentReadWrite)]
        [Route(_baseRoute + "/imagecontent")]
        public async Task<IHttpActionResult> GetImageContentAsync([FromUri] string path)
        {
            return await ExecuteServiceMethodAsync(async () =>
            {
                if (string.IsNullOrWhiteSpace(path))
                {
                    return BadRequest("A path query parameter is required.");
                }

                AdditionalContentImageContentResponse response = _additionalContentUploadService.ReadImageContent(path);
                // A failed lookup and a successful one with null Content both become a bare 404.
                // The service message goes only to the debug log, and only when djs is not null.
                if (!response.Success || response.Content == null)
                {
                    _ = djs?.LogDebug($"Additional content image request for '{path}' returned no content: {response.Message}");
                    return NotFound();
                }

                // The byte array is wrapped in a MemoryStream so that StreamResult can write it as
                // the body.
                return new StreamResult(new MemoryStream(response.Content), response.ContentType);
            }, "while reading additional content image content").ConfigureAwait(false);
        }

        /// <summary>
        /// Takes no input and returns whatever ListAllContent reports, using the same role set as
        /// the per-product listing.
        /// </summary>
        [HttpGet]
        [Authorize]
        [AuthorizeLocalGroupMember(VelverenRole.LocalAdmin, VelverenRole.AdditionalContentRead, VelverenRole.AdditionalContentReadWrite)]
        [Route(_baseRoute + "/inventory")]
        public async Task<IHttpActionResult> GetInventoryAsync()
        {
            return await ExecuteServiceMethodAsync(async () =>
            {
                AdditionalContentInventoryResponse response = _additionalContentUploadService.ListAllContent();
                return Ok(response);
            }, "while listing additional content inventory").ConfigureAwait(false);
        }

        /// <summary>
        /// Uploads one file whose content is the request body stream, passed to the service without
        /// any parsing here. fileName, productType and appId are required. sourcePath and
        /// relativePath are optional and reach the service as null when absent. Every outcome other
        /// than success returns an AdditionalContentUploadResponse with Success false.
        /// </summary>
        [HttpPost]
        [Authorize]
        [AuthorizeLocalGroupMember(VelverenRole.LocalAdmin, VelverenRole.AdditionalContentReadWrite)]
        [Route(_baseRoute + "/upload")]
        public async Task<IHttpActionResult> UploadFileAsync(
            [FromUri] string fileName,
            [FromUri] string productType,
            [FromUri] string appId,
            [FromUri] string sourcePath = null,
            [FromUri] string relativePath = null)
        {
            IPrincipal user = User;
            // The name is used in logs and also passed to the service. It falls back to "unknown"
            // when the principal, its identity or its name is null.
            string callerName = user?.Identity?.Name ?? "unknown";

            try
            {
                if (string.IsNullOrWhiteSpace(fileName) || string.IsNullOrWhiteSpace(productType) || string.IsNullOrWhiteSpace(appId))
                {
                    await DrainRequestBodyAsync(Request).ConfigureAwait(false);
                    return BadRequest("A fileName, productType, and appId query parameter are required.");
                }

                Stream fileStream = await Request.Content.ReadAsStreamAsync().ConfigureAwait(false);
                // A missing Content-Length header gives 0, for example on a chunked request, so
                // the service can receive 0 even for a non-empty body.
                long contentLength = Request.Content?.Headers?.ContentLength ?? 0;

                AdditionalContentUploadResponse result = await _additionalContentUploadService.UploadFileAsync(
                    productType,
                    appId,
                    fileName,
                    fileStream,
                    callerName,
                    contentLength,
                    sourcePath,
                    relativePath,
                    _cancellationToken).ConfigureAwait(false);

                // The success event reports 0 bytes when result.File is null.
                _ = djs.LogEvent(
                    $"Additional content file '{result.FileName}' ({result.File?.SizeBytes ?? 0} bytes) uploaded to '{productType}\\{appId}' by {callerName} at {DateTime.UtcNow:o}.",
                    EventLogEntryType.Information,
                    VelverenEventIds.AdditionalContentFileUploaded);

                return Ok(result);
            }
            catch (InsufficientDiskSpaceException diskException)
            {
                // A disk space shortage is answered with status 507 by casting the integer to
                // HttpStatusCode. It is logged both as an exception and as a failure event.
                await DrainRequestBodyAsync(Request).ConfigureAwait(false);
                _ = djs.LogException($"insufficient disk space uploading additional content file '{fileName}' for {callerName}", diskException);
                _ = djs.LogEvent(
                    $"Failed to upload additional content file '{fileName}' requested by {callerName} at {DateTime.UtcNow:o}. {diskException.Message}",
                    EventLogEntryType.Error,
                    VelverenEventIds.AdditionalContentUploadFailed);

                return Content((HttpStatusCode)507, new AdditionalContentUploadResponse
                {
                    Success = false,
                    FileName = fileName,
                    Message = diskException.Message
                });
            }
            catch (ArgumentException argumentException)
            {
                // Argument errors become 400 and are logged only as a warning. Unlike the other
                // failures, no event log entry is written.
                await DrainRequestBodyAsync(Request).ConfigureAwait(false);
                _ = djs.LogWarning($"Rejected additional content upload '{fileName}' for {callerName}: {argumentException.Message}");
                return Content(HttpStatusCode.BadRequest, new AdditionalContentUploadResponse
                {
                    Success = false,
                    FileName = fileName,
                    Message = argumentException.Message
                });
            }
            catch (PathTooLongException pathTooLongException)
            {
                // PathTooLongException derives from IOException, not ArgumentException, so it
                // needs its own catch to get 400 instead of reaching the general 500 handler. It
                // also writes a failure event.
                await DrainRequestBodyAsync(Request).ConfigureAwait(false);
                _ = djs.LogWarning($"Rejected additional content upload '{fileName}' for {callerName}: {pathTooLongException.Message}");
                _ = djs.LogEvent(
                    $"Failed to upload additional content file '{fileName}' requested by {callerName} at {DateTime.UtcNow:o}. {pathTooLongException.Message}",
                    EventLogEntryType.Error,
                    VelverenEventIds.AdditionalContentUploadFailed);

                return Content(HttpStatusCode.BadRequest, new AdditionalContentUploadResponse
                {
                    Success = false,
                    FileName = fileName,
                    Message = pathTooLongException.Message
                });
            }
            catch (Exception exception)
            {
                // Any other exception returns 500 with the exception message in the body, after
                // both an exception log and a failure event.
                await DrainRequestBodyAsync(Request).ConfigureAwait(false);
                _ = djs.LogException($"while uploading additional content file '{fileName}' for {callerName}", exception);
                _ = djs.LogEvent(
                    $"Failed to upload additional content file '{fileName}' requested by {callerName} at {DateTime.UtcNow:o}. {exception.Message}",
                    EventLogEntryType.Error,
                    VelverenEventIds.AdditionalContentUploadFailed);

                return Content(HttpStatusCode.InternalServerError, new AdditionalContentUploadResponse
                {
                    Success = false,
                    FileName = fileName,
                    Message = exception.Message
                });
            }
        }

        /// <summary>
        /// Moves stored content to request.NewPath, and only LocalAdmin may call it. The service
        /// call is synchronous. A successful result is logged as an event with the old root, the
        /// new root and the file count.
        /// </summary>
        [HttpPost]
        [Authorize]
        [AuthorizeLocalGroupMember(VelverenRole.LocalAdmin)]
        [Route(_baseRoute + "/migrate")]
        public async Task<IHttpActionResult> MigrateAsync([FromBody] AdditionalContentMigrateRequest request)
        {
            IPrincipal user = User;
            string callerName = user?.Identity?.Name ?? "unknown";

            try
            {
                // A missing body binds to null and gets 400 before the service is called.
                if (request == null)
                {
                    return BadRequest("A migration request body is required.");
                }

                AdditionalContentMigrateResponse response = _additionalContentUploadService.MigrateContent(request.NewPath, callerName);

                _ = djs.LogEvent(
                    $"Additional content migrated from '{response.OldRoot}' to '{response.NewRoot}' ({response.FileCount} file(s)) by {callerName} at {DateTime.UtcNow:o}.",
                    EventLogEntryType.Information,
                    VelverenEventIds.AdditionalContentMigrated);

                return Ok(response);
            }
            catch (Exception exception) when (exception is ArgumentException || exception is InvalidOperationException || exception is IOException || exception is UnauthorizedAccessException)
            {
                // The filter sends argument, invalid-operation, access-denied and I/O errors
                // (including subclasses such as PathTooLongException) to 400 with a warning. Every
                // other exception reaches the catch below and returns 500. Neither failure path
                // writes an event log entry.
                _ = djs.LogWarning($"Rejected additional content migration requested by {callerName}: {exception.Message}");
                return Content(HttpStatusCode.BadRequest, new AdditionalContentMigrateResponse
                {
                    Success = false,
                    Message = exception.Message
                });
            }
            catch (Exception exception)
            {
                _ = djs.LogException($"while migrating additional content requested by {callerName}", exception);
                return Content(HttpStatusCode.InternalServerError, new AdditionalContentMigrateResponse
                {
                    Success = false,
                    Message = exception.Message
                });
            }
        }

        /// <summary>
        /// Deletes one file by its relative path. It shares the "/files" route with the listing
        /// GET.
        /// </summary>
        [HttpDelete]
        [Authorize]
        [AuthorizeLocalGroupMember(VelverenRole.LocalAdmin, VelverenRole.AdditionalContentReadWrite)]
        [Route(_baseRoute + "/files")]
        public async Task<IHttpActionResult> DeleteFileAsync([FromUri] string relativePath)
        {
            string callerName = User?.Identity?.Name ?? "unknown";

            try
            {
                if (string.IsNullOrWhiteSpace(relativePath))
                {
                    return BadRequest("A relativePath query parameter is required.");
                }

                AdditionalContentDeleteResponse response = _additionalContentUploadService.DeleteFile(relativePath, callerName);

                // A service result with Success false is still returned with 200, so callers must
                // read Success. The delete event is written only on success.
                if (response.Success)
                {
                    _ = djs.LogEvent(
                        $"Additional content file '{response.RelativePath}' deleted by {callerName} at {DateTime.UtcNow:o}.",
                        EventLogEntryType.Information,
                        VelverenEventIds.AdditionalContentFileDeleted);
                }

                return Ok(response);
            }
            catch (Exception exception)
            {
                // Only exceptions thrown during the delete produce 500, with the path and
                // exception message echoed in the body.
                _ = djs.LogException($"while deleting additional content file '{relativePath}' for {callerName}", exception);
                return Content(HttpStatusCode.InternalServerError, new AdditionalContentDeleteResponse
                {
                    Success = false,
                    RelativePath = relativePath,
                    Message = exception.Message
                });
            }
        }
    }
}
