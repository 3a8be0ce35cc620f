/*
 * Exposes the staged content folder over HTTP. Each request is first checked for role membership
 * by its attributes and then handed to the injected upload service, whose DTOs are returned as
 * JSON. The three read endpoints run inside the base controller's ExecuteServiceMethodAsync
 * wrapper and turn an ArgumentException from the service into 400 with its message. Upload and
 * delete handle their own exceptions instead. They log warnings or event-log entries and answer
 * with a response DTO whose Success is false. Both also pass the caller's identity name to the
 * service, falling back to "unknown".
 */
using AlroRex.ConfigApi.DTOs;
using AlroRex.Extensions;
using AlroRex.Services.Interfaces;
using System;
using System.Net;
using System.Threading.Tasks;
using System.Web.Http;
using AlroRex.Events;
using AlroRex.Factories;
using velveren.Logger.Extensions;

namespace AlroRex.ConfigApi.Controllers
{
    /// <summary>
    /// Endpoints used by the Staged Content feature of the RallaTix WebUI.
    ///
    /// GET    /api/localcontent/space    - free space on the content folder's volume
    /// GET    /api/localcontent/files    - listing of the managed content folder
    /// GET    /api/localcontent/match    - match a file to products by name and / or digest
    /// POST   /api/localcontent/upload   - write one file (raw body) into the content folder
    /// DELETE /api/localcontent/files    - remove one file from the content folder
    /// </summary>
    public class LocalContentController : VelverenApiController
    {
        /// <summary>
        /// Route prefix joined into every Route attribute below. It must stay a const because
        /// attribute arguments have to be compile-time constants.
        /// </summary>
        private const string _baseRoute = "api/localcontent";

        /// <summary>
        /// Does the file system work for every endpoint. The controller itself only validates query
        /// parameters, maps exceptions to status codes and logs.
        /// </summary>
        private readonly ILocalContentUploadService _localContentUploadService;


        /// <summary>
        /// The cancellation token is read from the injected source once, here, so cancelling that
        /// source later still reaches the token handed to the upload service.
        /// </summary>
        public LocalContentController(
            ILocalContentUploadService localContentUploadService,
            IEventAggregator eventAggregator,
            ILoggerFactory loggerFactory,
            System.Threading.CancellationTokenSource cancellationTokenSource)
            : base(eventAggregator, cancellationTokenSource.Token, loggerFactory.CreateInstance(nameof(LocalContentController)))
        {
            _localContentUploadService = localContentUploadService;
        }


        /// <summary>
        /// Returns a listing of the managed content folder.
        /// </summary>
        [HttpGet]
        [Authorize]
        [AuthorizeLocalGroupMember(VelverenRole.LocalAdmin, VelverenRole.StagedContentRead, VelverenRole.StagedContentReadWrite)]
        [Route(_baseRoute + "/files")]
        public async Task<IHttpActionResult> GetFilesAsync()
        {
            // ListFiles is synchronous, so the async lambda only wraps its result in a task for
            // ExecuteServiceMethodAsync.
            var response = await ExecuteServiceMethodAsync(async () =>
            {
                try
                {
                    LocalContentListResponse listResponse = _localContentUploadService.ListFiles();
                    return Ok(listResponse);
                }
                catch (ArgumentException argumentException)
                {
                    // Only ArgumentException is caught here. Any other exception propagates into
                    // ExecuteServiceMethodAsync, which receives the "while listing" text as its
                    // context.
                    _logger.LogWarning($"Rejected staged content listing: {argumentException.Message}");
                    return BadRequest(argumentException.Message);
                }
            }, "while listing staged content files").ConfigureAwait(false);

            return response;
        }

        /// <summary>
        /// Reports the disk space of the volume that holds the content folder, checked
        /// against <paramref name="requiredBytes"/>.
        /// </summary>
        [HttpGet]
        [Authorize]
        [AuthorizeLocalGroupMember(VelverenRole.LocalAdmin, VelverenRole.StagedContentRead, VelverenRole.StagedContentReadWrite)]
        [Route(_baseRoute + "/space")]
        public async Task<IHttpActionResult> GetSpaceAsync([FromUri] long requiredBytes = 0)
        {
            // requiredBytes is 0 when the query omits it, so a plain GET asks about no particular
            // amount. For example, ?requiredBytes=1048576 asks the service to check the volume
            // against 1 MiB.
            var response = await ExecuteServiceMethodAsync(async () =>
            {
                try
                {
                    LocalContentSpaceResponse spaceResponse = _localContentUploadService.CheckSpace(requiredBytes);
                    return Ok(spaceResponse);
                }
                catch (ArgumentException argumentException)
                {
                    _logger.LogWarning($"Rejected staged content disk space check: {argumentException.Message}");
                    return BadRequest(argumentException.Message);
                }
            }, "while checking staged content disk space").ConfigureAwait(false);

            return response;
        }

        /// <summary>
        /// Matches a staged content file to products by its <paramref name="fileName"/> and,
        /// when supplied, its <paramref name="digest"/>.
        /// </summary>
        [HttpGet]
        [Authorize]
        [AuthorizeLocalGroupMember(VelverenRole.LocalAdmin, VelverenRole.StagedContentRead, VelverenRole.StagedContentReadWrite)]
        [Route(_baseRoute + "/match")]
        public async Task<IHttpActionResult> MatchFileAsync([FromUri] string fileName, [FromUri] string digest = null)
        {
            var response = await ExecuteServiceMethodAsync(async () =>
            {
                // A missing, empty or whitespace-only fileName is rejected before the service is
                // called. The digest may be null and is passed on unchanged.
                if (string.IsNullOrWhiteSpace(fileName))
                {
                    return BadRequest("A fileName query parameter is required.");
                }

                try
                {
                    LocalContentMatchResponse matchResponse = _localContentUploadService.MatchFile(fileName, digest);
                    return Ok(matchResponse);
                }
                catch (ArgumentException argumentException)
                {
                    _logger.LogWarning($"Rejected staged content match for '{fileName}': {argumentException.Message}");
                    return BadRequest(argumentException.Message);
                }
            }, "while matching staged content files").ConfigureAwait(false);

            return response;
        }

        /// <summary>
        /// Writes an uploaded file (raw request body) into the content folder.
        /// Every upload needs "LocalAdmin" or "StagedContentReadWrite".
        ///
        /// Query parameters:
        ///   fileName          - name of the file below the content folder.
        ///   storeInSubfolder  - when true, the file is stored in a subfolder.
        /// </summary>
        [HttpPost]
        [Authorize]
        [AuthorizeLocalGroupMember(VelverenRole.LocalAdmin, VelverenRole.StagedContentReadWrite)]
        [Route(_baseRoute + "/upload")]
        public async Task<IHttpActionResult> UploadFileAsync(
            [FromUri] string fileName,
            [FromUri] bool storeInSubfolder = false)
        {
            // An anonymous or nameless identity is recorded as "unknown". The name goes into the
            // service call and into every log and event entry below.
            string callerName = User?.Identity?.Name ?? "unknown";

            try
            {
                // This check runs before the body stream is opened, so an upload without a name
                // never reaches the service.
                if (string.IsNullOrWhiteSpace(fileName))
                {
                    // Drain the request body so the connection can be reused.
                    await DrainRequestBodyAsync(base.Request).ConfigureAwait(false);
                    return BadRequest("A fileName query parameter is required.");
                }

                // The body is handed to the service as a stream, and the controller never reads
                // the file contents itself.
                System.IO.Stream contentStream = await base.Request.Content.ReadAsStreamAsync().ConfigureAwait(false);

                // A missing Content-Length header is passed on as 0.
                long contentLength = base.Request.Content?.Headers?.ContentLength ?? 0L;

                // storeInSubfolder and the request-wide cancellation token are passed through
                // unchanged. The response describes where the file was stored.
                LocalContentUploadResponse uploadResponse = await _localContentUploadService.UploadFileAsync(
                    fileName, contentStream, callerName, contentLength, storeInSubfolder, _cancellationToken).ConfigureAwait(false);

                // The logged path prefers File.RelativePath and falls back to FileName when File
                // is null, in which case the size reads as 0 bytes.
                _logger.LogEvent(
                    $"Staged content file '{uploadResponse.File?.RelativePath ?? uploadResponse.FileName}' ({uploadResponse.File?.SizeBytes ?? 0} bytes) uploaded by {callerName} at {DateTime.UtcNow:o}.",
                    System.Diagnostics.EventLogEntryType.Information,
                    VelverenEventIds.LocalContentFileUploaded);

                return Ok(uploadResponse);
            }
            catch (InsufficientDiskSpaceException storageException)
            {
                // Not enough free space left - report 507 Insufficient Storage with the message.
                await DrainRequestBodyAsync(base.Request).ConfigureAwait(false);
                // Unlike the ArgumentException path, a disk-space failure is written both as an
                // exception log and as an Error event-log entry with the upload-failed event id.
                _logger.LogException($"insufficient disk space uploading staged content file '{fileName}' for {callerName}", storageException, "");
                _logger.LogEvent(
                    $"Failed to upload staged content file '{fileName}' requested by {callerName} at {DateTime.UtcNow:o}. {storageException.Message}",
                    System.Diagnostics.EventLogEntryType.Error,
                    VelverenEventIds.LocalContentUploadFailed);

                // The status is given as the number 507 cast to HttpStatusCode. The body keeps the
                // same LocalContentUploadResponse shape as a success, with Success false, so the
                // client can read Message either way.
                return Content((HttpStatusCode)507, new LocalContentUploadResponse
                {
                    Success = false,
                    FileName = fileName,
                    Message = storageException.Message
                });
            }
            catch (ArgumentException argumentException)
            {
                // Invalid input - report it as a bad request.
                await DrainRequestBodyAsync(base.Request).ConfigureAwait(false);
                _logger.LogWarning($"Rejected staged content upload '{fileName}' for {callerName}: {argumentException.Message}");
                // This body differs from the plain-string BadRequest returned for a missing
                // fileName, which carries no LocalContentUploadResponse.
                return Content(HttpStatusCode.BadRequest, new LocalContentUploadResponse
                {
                    Success = false,
                    FileName = fileName,
                    Message = argumentException.Message
                });
            }
            catch (Exception exception)
            {
                // This catch must stay last, because C# rejects a catch clause placed after one
                // for its base type. Anything not matched above ends here as 500.
                await DrainRequestBodyAsync(base.Request).ConfigureAwait(false);
                _logger.LogException($"while uploading staged content file '{fileName}' for {callerName}", exception, "");
                _logger.LogEvent(
                    $"Failed to upload staged content file '{fileName}' requested by {callerName} at {DateTime.UtcNow:o}. {exception.Message}",
                    System.Diagnostics.EventLogEntryType.Error,
                    VelverenEventIds.LocalContentUploadFailed);

                // The exception message is returned to the client in the response body as well as
                // being logged.
                return Content(HttpStatusCode.InternalServerError, new LocalContentUploadResponse
                {
                    Success = false,
                    FileName = fileName,
                    Message = exception.Message
                });
            }
        }

        /// <summary>
        /// Removes a single file identified by its relative path below the managed content folder.
        /// Deleting a file needs "LocalAdmin" or "StagedContentReadWrite".
        /// Returns 200 OK with Success=false (and a Message) when the file cannot be removed.
        /// </summary>
        [HttpDelete]
        [Authorize]
        [AuthorizeLocalGroupMember(VelverenRole.LocalAdmin, VelverenRole.StagedContentReadWrite)]
        [Route(_baseRoute + "/files")]
        public async Task<IHttpActionResult> DeleteFileAsync([FromUri] string relativePath)
        {
            // Same fallback as for uploads: without an identity name the caller is recorded as
            // "unknown".
            string callerName = User?.Identity?.Name ?? "unknown";

            try
            {
                // This check is inside the try, yet it returns BadRequest with a plain string
                // rather than a LocalContentDeleteResponse.
                if (string.IsNullOrWhiteSpace(relativePath))
                {
                    return BadRequest("A relativePath query parameter is required.");
                }

                // The service can report a failure through Success=false instead of throwing. Both
                // outcomes are answered with 200 below.
                LocalContentDeleteResponse deleteResponse = _localContentUploadService.DeleteFile(relativePath, callerName);

                // Only a successful delete writes the deleted-file event. A Success=false result
                // is returned without any log entry.
                if (deleteResponse.Success)
                {
                    _logger.LogEvent(
                        $"Staged content file '{deleteResponse.RelativePath}' deleted by {callerName} at {DateTime.UtcNow:o}.",
                        System.Diagnostics.EventLogEntryType.Information,
                        VelverenEventIds.LocalContentFileDeleted);
                    return Ok(deleteResponse);
                }

                return Ok(deleteResponse);
            }
            catch (ArgumentException argumentException)
            {
                _logger.LogWarning($"Rejected staged content delete '{relativePath}' for {callerName}: {argumentException.Message}");
                // Rejected input is answered with 400 and a LocalContentDeleteResponse that echoes
                // the requested path and the message.
                return Content(HttpStatusCode.BadRequest, new LocalContentDeleteResponse
                {
                    Success = false,
                    RelativePath = relativePath,
                    Message = argumentException.Message
                });
            }
            catch (Exception exception)
            {
                _logger.LogException($"while deleting staged content file '{relativePath}' for {callerName}", exception, "");
                _logger.LogEvent(
                    $"Failed to delete staged content file '{relativePath}' requested by {callerName} at {DateTime.UtcNow:o}. {exception.Message}",
                    System.Diagnostics.EventLogEntryType.Error,
                    VelverenEventIds.LocalContentDeleteFailed);

                // Unexpected failures are logged as an exception and as an Error event with the
                // delete-failed id, then answered with 500 carrying the exception message.
                return Content(HttpStatusCode.InternalServerError, new LocalContentDeleteResponse
                {
                    Success = false,
                    RelativePath = relativePath,
                    Message = exception.Message
                });
            }
        }
    }
}
