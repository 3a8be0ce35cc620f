/*
 * HTTP endpoints over an additional-content file library: each checks its query or body input and
 * hands the work to the injected IAdditionalContentUploadService. The read-style actions (listing,
 * space, path check, text content, inventory and image bytes) are wrapped in the base class's
 * ExecuteServiceMethodAsync together with a context string. Upload, migrate and delete carry their
 * own try/catch instead, so each failure type maps to its own status code and response body.
 * Successful changes are written to the Event Log with a caller name and a UTC timestamp. Upload
 * reads the raw request body as a stream and passes it on with the Content-Length header value.
 */
using System;
using System.Diagnostics;
using System.Net;
using System.Security.Principal;
using System.Threading;
using System.Threading.Tasks;
using System.Web.Http;
using velveren.Logger.Extensions;
using AlroRex.ConfigApi.DTOs;
using AlroRex.Events;
using AlroRex.Factories;
using AlroRex.Services.Interfaces;

namespace AlroRex.ConfigApi.Controllers
{
    /// <summary>
    /// Controller owning the <c>api/additionalcontent</c> routes used to
    /// browse/manage the shared additional-content library (files attached to deployment JSONs).
    ///
    /// Listing and reading are gated on <see cref="VelverenRole.AdditionalContentRead"/> OR
    /// <see cref="VelverenRole.AdditionalContentReadWrite"/> (a LocalAdmin also always
    /// qualifies via the <see cref="AuthorizeLocalGroupMemberAttribute"/>).
    /// Upload and delete keep the write/LocalAdmin gate and additionally record a
    /// central Event Log entry.
    /// </summary>
    public class AdditionalContentController : VelverenApiController
    {
        /// <summary>
        /// Kept const so it can be concatenated inside the Route attribute arguments, which must be
        /// compile-time constants; every action in this controller hangs off this prefix.
        /// </summary>
        private const string _baseRoute = "api/additionalcontent";

        /// <summary>
        /// HTTP 507 Insufficient Storage, built by casting the number to HttpStatusCode; only the
        /// upload action returns it, when InsufficientDiskSpaceException is caught.
        /// </summary>
        private const HttpStatusCode InsufficientStorageStatusCode = (HttpStatusCode)507;

        /// <summary>
        /// Does all the library work; the controller only checks inputs, maps outcomes to HTTP
        /// results and writes log entries.
        /// </summary>
        private readonly IAdditionalContentUploadService _additionalContentUploadService;

        /// <summary>
        /// The base class receives the token of the injected CancellationTokenSource and a logger
        /// named after this controller.
        /// </summary>
        public AdditionalContentController(IAdditionalContentUploadService additionalContentUploadService,
            IEventAggregator eventAggregator,
            ILoggerFactory loggerFactory,
            CancellationTokenSource cancellationTokenSource)
            : base(eventAggregator, cancellationTokenSource.Token, loggerFactory.CreateInstance(nameof(AdditionalContentController)))
        {
            _additionalContentUploadService = additionalContentUploadService;
        }

        /// <summary>
        /// Lists the files attached under <c>&lt;Root&gt;\&lt;productType&gt;\&lt;appId&gt;</c>.
        /// </summary>
        [HttpGet]
        [Authorize]
        [AuthorizeLocalGroupMember(VelverenRole.LocalAdmin, VelverenRole.AdditionalContentRead, VelverenRole.AdditionalContentReadWrite)]
        [Route(template: _baseRoute + "/files")]
        public async Task<IHttpActionResult> GetFilesAsync([FromUri] string productType, [FromUri] string appId)
        {
            // The lambda's result becomes the action's result; the trailing string is the context
            // text handed to the base helper alongside the work.
            return await ExecuteServiceMethodAsync(async () =>
            {
                // Whitespace-only values count as missing, so "?productType=%20&appId=x" gets a
                // 400 before the service is called.
                if (string.IsNullOrWhiteSpace(productType) || string.IsNullOrWhiteSpace(appId))
                {
                    return BadRequest("A productType and appId query parameter are required.");
                }

                AdditionalContentListResponse response = _additionalContentUploadService.ListFiles(productType, appId);
                return Ok(response);
            }, "while listing additional content files").ConfigureAwait(false);
        }

        /// <summary>
        /// Reports disk space for the additional-content library root, with
        /// @c requiredBytes checked against free space (e.g. an incoming upload's content-length).
        /// </summary>
        [HttpGet]
        [Authorize]
        [AuthorizeLocalGroupMember(VelverenRole.LocalAdmin, VelverenRole.AdditionalContentRead, VelverenRole.AdditionalContentReadWrite)]
        [Route(template: _baseRoute + "/space")]
        public async Task<IHttpActionResult> GetSpaceAsync([FromUri] long requiredBytes = 0)
        {
            // requiredBytes defaults to 0 when the query omits it, so a bare GET of /space passes
            // 0 to CheckSpace.
            return await ExecuteServiceMethodAsync(async () =>
            {
                AdditionalContentSpaceResponse response = _additionalContentUploadService.CheckSpace(requiredBytes);
                return Ok(response);
            }, "while checking additional content disk space").ConfigureAwait(false);
        }

        /// <summary>
        /// Checks whether a library root the caller typed is readable, before
        /// the migrate action commits to it.
        /// </summary>
        [HttpGet]
        [Authorize]
        [AuthorizeLocalGroupMember(VelverenRole.LocalAdmin, VelverenRole.AdditionalContentRead, VelverenRole.AdditionalContentReadWrite)]
        [Route(template: _baseRoute + "/pathreadable")]
        public async Task<IHttpActionResult> GetPathReadableAsync([FromUri] string path)
        {
            return await ExecuteServiceMethodAsync(async () =>
            {
                // No shape checks are made on the path here; any non-blank string goes to
                // CheckPathReadable, which decides readability.
                if (string.IsNullOrWhiteSpace(path))
                {
                    return BadRequest("A path query parameter is required.");
                }

                AdditionalContentPathReadableResponse response = _additionalContentUploadService.CheckPathReadable(path);
                return Ok(response);
            }, "while checking additional content path readability").ConfigureAwait(false);
        }

        /// <summary>
        /// Reads the text content of a single attached additional content file.
        /// </summary>
        [HttpGet]
        [Authorize]
        [AuthorizeLocalGroupMember(VelverenRole.LocalAdmin, VelverenRole.AdditionalContentRead, VelverenRole.AdditionalContentReadWrite)]
        [Route(template: _baseRoute + "/filecontent")]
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
        /// Streams the raw bytes of a single attached additional content file.
        /// Gated on write/LocalAdmin, like upload and delete.
        /// </summary>
        [HttpGet]
        [Authorize]
        [AuthorizeLocalGroupMember(VelverenRole.LocalAdmin, VelverenRole.AdditionalContentReadWrite)]
        [Route(template: _baseRoute + "/imagecontent")]
        public async Task<IHttpActionResult> GetImageContentAsync([FromUri] string path)
        {
            return await ExecuteServiceMethodAsync(async () =>
            {
                if (string.IsNullOrWhiteSpace(path))
                {
                    return BadRequest("A path query parameter is required.");
                }

                AdditionalContentImageContentResponse response = _additionalContentUploadService.ReadImageContent(path);
                // A failed lookup and a success with null bytes both become a bare 404; the
                // service's Message goes only to the debug log and is never sent to the caller.
                if (!response.Success || response.Content == null)
                {
                    _logger?.LogDebug($"Additional content image request for '{path}' returned no content: {response.Message}");
                    return NotFound();
                }

                // The byte array is wrapped in a MemoryStream and streamed back with the content
                // type the service chose, rather than serialized into a response body like the
                // other actions.
                return new StreamResult(new System.IO.MemoryStream(response.Content), response.ContentType);
            }, "while reading additional content image content").ConfigureAwait(false);
        }

        /// <summary>
        /// Lists the entire library tree.
        /// </summary>
        [HttpGet]
        [Authorize]
        [AuthorizeLocalGroupMember(VelverenRole.LocalAdmin, VelverenRole.AdditionalContentRead, VelverenRole.AdditionalContentReadWrite)]
        [Route(template: _baseRoute + "/inventory")]
        public async Task<IHttpActionResult> GetInventoryAsync()
        {
            return await ExecuteServiceMethodAsync(async () =>
            {
                // Takes no parameters and returns the whole ListAllContent result as the 200 body.
                AdditionalContentInventoryResponse response = _additionalContentUploadService.ListAllContent();
                return Ok(response);
            }, "while listing additional content inventory").ConfigureAwait(false);
        }

        /// <summary>
        /// Uploads a single additional content file, streamed to
        /// <c>&lt;Root&gt;\&lt;productType&gt;\&lt;appId&gt;\&lt;fileName&gt;</c>.
        ///
        /// The raw file bytes are the request body, and the Content-Length header
        /// is passed on to the upload service.
        /// </summary>
        [HttpPost]
        [Authorize]
        [AuthorizeLocalGroupMember(VelverenRole.LocalAdmin, VelverenRole.AdditionalContentReadWrite)]
        [Route(template: _baseRoute + "/upload")]
        public async Task<IHttpActionResult> UploadFileAsync(
            [FromUri] string fileName,
            [FromUri] string productType,
            [FromUri] string appId,
            [FromUri] string sourcePath = null,
            [FromUri] string relativePath = null)
        {
            // Used in log lines and Event Log entries and passed to the service; falls back to
            // "unknown" when there is no user, identity or name.
            string callerName = User?.Identity?.Name ?? "unknown";

            try
            {
                // All three identifiers are required and are checked here only for blankness; an
                // ArgumentException raised later during the upload lands in the 400 handler below.
                if (string.IsNullOrWhiteSpace(fileName) || string.IsNullOrWhiteSpace(productType) || string.IsNullOrWhiteSpace(appId))
                {
                    // Every exit that does not hand the body to the service, this one and each
                    // catch block, awaits DrainRequestBodyAsync before building its response.
                    await DrainRequestBodyAsync(Request).ConfigureAwait(false);
                    return BadRequest("A fileName, productType, and appId query parameter are required.");
                }

                // The body is not buffered here; the stream is passed straight to the service
                // together with the declared length.
                System.IO.Stream contentStream = await Request.Content.ReadAsStreamAsync().ConfigureAwait(false);
                // A missing Content-Length header, for example on a chunked body, gives 0, so the
                // service receives 0 rather than null.
                long contentLength = Request.Content?.Headers?.ContentLength ?? 0L;

                // sourcePath and relativePath are optional and are forwarded as given, which is
                // null when absent; the base's _cancellationToken goes along with them.
                AdditionalContentUploadResponse response = await _additionalContentUploadService.UploadFileAsync(
                    productType, appId, fileName, contentStream, callerName, contentLength, sourcePath, relativePath, _cancellationToken).ConfigureAwait(false);

                // Written once the service returns without throwing; the size comes from
                // response.File and reads 0 when File is null, and the timestamp uses the
                // round-trip "o" format in UTC.
                _logger.LogEvent(
                    $"Additional content file '{response.FileName}' ({response.File?.SizeBytes ?? 0} bytes) uploaded to '{productType}\\{appId}' by {callerName} at {DateTime.UtcNow:o}.",
                    EventLogEntryType.Information,
                    VelverenEventIds.AdditionalContentFileUploaded);

                return Ok(response);
            }
            catch (InsufficientDiskSpaceException ex)
            {
                // This handler sits before the broad Exception handler, so a disk-full failure is
                // answered with 507 instead of 500.
                await DrainRequestBodyAsync(Request).ConfigureAwait(false);
                _logger.LogException($"insufficient disk space uploading additional content file '{fileName}' for {callerName}", ex);
                _logger.LogEvent(
                    $"Failed to upload additional content file '{fileName}' requested by {callerName} at {DateTime.UtcNow:o}. {ex.Message}",
                    EventLogEntryType.Error,
                    VelverenEventIds.AdditionalContentUploadFailed);

                // The failure body uses the same response type as a success, carrying the
                // requested fileName and the exception message so the caller sees why the write
                // was refused.
                return Content(InsufficientStorageStatusCode, new AdditionalContentUploadResponse
                {
                    Success = false,
                    FileName = fileName,
                    Message = ex.Message
                });
            }
            catch (ArgumentException ex)
            {
                // Covers ArgumentException and its subclasses such as ArgumentNullException; this
                // path writes only a warning and no Event Log entry.
                await DrainRequestBodyAsync(Request).ConfigureAwait(false);
                _logger.LogWarning($"Rejected additional content upload '{fileName}' for {callerName}: {ex.Message}");
                return Content(HttpStatusCode.BadRequest, new AdditionalContentUploadResponse
                {
                    Success = false,
                    FileName = fileName,
                    Message = ex.Message
                });
            }
            catch (System.IO.PathTooLongException ex)
            {
                // PathTooLongException is not an ArgumentException, so it needs its own handler to
                // return 400; unlike the argument case, it also records an upload-failed Event Log
                // entry.
                await DrainRequestBodyAsync(Request).ConfigureAwait(false);
                _logger.LogWarning($"Rejected additional content upload '{fileName}' for {callerName}: {ex.Message}");
                _logger.LogEvent(
                    $"Failed to upload additional content file '{fileName}' requested by {callerName} at {DateTime.UtcNow:o}. {ex.Message}",
                    EventLogEntryType.Error,
                    VelverenEventIds.AdditionalContentUploadFailed);
                return Content(HttpStatusCode.BadRequest, new AdditionalContentUploadResponse
                {
                    Success = false,
                    FileName = fileName,
                    Message = ex.Message
                });
            }
            catch (Exception ex)
            {
                // Any other exception becomes a 500 with the raw exception message in the body,
                // plus an exception log and an Event Log entry.
                await DrainRequestBodyAsync(Request).ConfigureAwait(false);
                _logger.LogException($"while uploading additional content file '{fileName}' for {callerName}", ex);
                _logger.LogEvent(
                    $"Failed to upload additional content file '{fileName}' requested by {callerName} at {DateTime.UtcNow:o}. {ex.Message}",
                    EventLogEntryType.Error,
                    VelverenEventIds.AdditionalContentUploadFailed);
                return Content(HttpStatusCode.InternalServerError, new AdditionalContentUploadResponse
                {
                    Success = false,
                    FileName = fileName,
                    Message = ex.Message
                });
            }
        }

        /// <summary>
        /// Migrates every additional-content subfolder file from the currently configured
        /// library root to a new admin-chosen path.
        /// </summary>
        [HttpPost]
        [Authorize]
        [AuthorizeLocalGroupMember(VelverenRole.LocalAdmin)]
        [Route(template: _baseRoute + "/migrate")]
        public async Task<IHttpActionResult> MigrateAsync([FromBody] AdditionalContentMigrateRequest request)
        {
            string callerName = User?.Identity?.Name ?? "unknown";

            try
            {
                // A missing body binds request to null and gets a 400 before the service is
                // called.
                if (request == null)
                {
                    return BadRequest("A migration request body is required.");
                }

                // NewPath is passed on without checks here, together with the caller name.
                AdditionalContentMigrateResponse response = _additionalContentUploadService.MigrateContent(request.NewPath, callerName);
                // Written only on success, with the old root, new root and file count as the
                // service reports them.
                _logger.LogEvent(
                    $"Additional content migrated from '{response.OldRoot}' to '{response.NewRoot}' ({response.FileCount} file(s)) by {callerName} at {DateTime.UtcNow:o}.",
                    EventLogEntryType.Information,
                    VelverenEventIds.AdditionalContentMigrated);
                return Ok(response);
            }
            catch (Exception ex) when (ex is ArgumentException || ex is InvalidOperationException || ex is System.IO.IOException || ex is UnauthorizedAccessException)
            {
                // Argument, invalid-operation, I/O (including PathTooLongException and
                // missing-directory errors) and access-denied failures are all answered with 400,
                // and no Event Log entry is written for them.
                _logger.LogWarning($"Rejected additional content migration requested by {callerName}: {ex.Message}");
                return Content(HttpStatusCode.BadRequest, new AdditionalContentMigrateResponse
                {
                    Success = false,
                    Message = ex.Message
                });
            }
            catch (Exception ex)
            {
                // Any other exception gives a 500 with the exception message.
                _logger.LogException($"while migrating additional content requested by {callerName}", ex);
                return Content(HttpStatusCode.InternalServerError, new AdditionalContentMigrateResponse
                {
                    Success = false,
                    Message = ex.Message
                });
            }
        }

        /// <summary>
        /// Deletes a single attached additional content file identified by its
        /// library-root-relative path.
        /// </summary>
        [HttpDelete]
        [Authorize]
        [AuthorizeLocalGroupMember(VelverenRole.LocalAdmin, VelverenRole.AdditionalContentReadWrite)]
        [Route(template: _baseRoute + "/files")]
        public async Task<IHttpActionResult> DeleteFileAsync([FromUri] string relativePath)
        {
            string callerName = User?.Identity?.Name ?? "unknown";

            try
            {
                // A blank path is rejected with 400 before the service is called.
                if (string.IsNullOrWhiteSpace(relativePath))
                {
                    return BadRequest("A relativePath query parameter is required.");
                }

                AdditionalContentDeleteResponse response = _additionalContentUploadService.DeleteFile(relativePath, callerName);

                // Whether the Event Log entry is written depends on the service's Success flag,
                // not just on whether an exception occurred.
                if (response.Success)
                {
                    _logger.LogEvent(
                        $"Additional content file '{response.RelativePath}' deleted by {callerName} at {DateTime.UtcNow:o}.",
                        EventLogEntryType.Information,
                        VelverenEventIds.AdditionalContentFileDeleted);
                }

                // Returned as 200 whether or not Success is true, so callers must read the flag in
                // the body to learn whether the delete happened.
                return Ok(response);
            }
            catch (Exception ex)
            {
                // No Event Log entry is written for a failed delete; the exception is logged and
                // returned as a 500 with the given relativePath echoed back.
                _logger.LogException($"while deleting additional content file '{relativePath}' for {callerName}", ex);
                return Content(HttpStatusCode.InternalServerError, new AdditionalContentDeleteResponse
                {
                    Success = false,
                    RelativePath = relativePath,
                    Message = ex.Message
                });
            }
        }
    }
}
