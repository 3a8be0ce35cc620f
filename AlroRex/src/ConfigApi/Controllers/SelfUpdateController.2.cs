/*
 * Exposes the background service's self-update operations over HTTP, all through the injected
 * self-update service. Status and apply-update run inside ExecuteServiceMethodAsync with a context
 * phrase. Apply-update also requires a body and one of two admin roles, while status and the
 * installer download need only an authenticated caller. The installer endpoint has the service
 * download the MSI to a temporary file and streams that file back. The file is opened with
 * DeleteOnClose, so it is removed when the response stream is disposed. If a step before the
 * return throws, the method tries to delete the file itself and answers 500.
 */
using AlroRex.ConfigApi.Controllers;
using System;
using System.ComponentModel.DataAnnotations;
using System.IO;
using System.Net;
using System.Net.Http;
using System.Net.Http.Headers;
using System.Threading.Tasks;
using System.Web;
using System.Web.Http;
using AlroRex.ConfigApi.DTOs;
using AlroRex.Events;
using AlroRex.Factories;
using AlroRex.Services.Interfaces;
using static PelbeFen.Enums;
using velveren.Logger.Extensions;

namespace AlroRex.ConfigApi.Controllers
{
    /// <summary>
    /// Controller exposing the background service's self-update management endpoints.
    /// </summary>
    public class SelfUpdateController : VelverenApiController
    {
        /// <summary>
        /// Set once in the constructor and used by all three endpoints.
        /// </summary>
        private readonly ISelfUpdateService _selfUpdateService;

        public SelfUpdateController(ISelfUpdateService selfUpdateService, IEventAggregator eventAggregator, ILoggerFactory loggerFactory, System.Threading.CancellationTokenSource cancellationTokenSource)
            : base(eventAggregator, cancellationTokenSource.Token, loggerFactory.CreateInstance("SelfUpdateController"))
        {
            _selfUpdateService = selfUpdateService;
        }

        /// <summary>
        /// Returns the current self-update status.
        /// </summary>
        /// <returns>The current self-update status.</returns>
        [HttpGet]
        [Authorize]
        [Route("api/selfupdate/status")]
        public async Task<IHttpActionResult> GetStatusAsync()
        {
            // The string after the lambda is the context phrase that ExecuteServiceMethodAsync
            // receives together with the call.
            return await this.ExecuteServiceMethodAsync(async () =>
            {
                SelfUpdateStatusResponse response = _selfUpdateService.GetStatus();
                return Ok(response);
            }, "while getting self-update status").ConfigureAwait(false);
        }

        /// <summary>
        /// Downloads the service installer to a temporary file and streams the
        /// MSI bytes back; the file is deleted once the stream is closed.
        /// </summary>
        [HttpGet]
        [Authorize]
        [Route("api/selfupdate/installer")]
        public async Task<HttpResponseMessage> GetInstallerAsync([FromUri] ReleaseType releaseType = ReleaseType.Production)
        {
            // Declared outside the try so the catch can remove the downloaded file. It stays null
            // when the download itself throws, and then there is nothing to delete.
            string tempPath = null;
            try
            {
                tempPath = await _selfUpdateService.DownloadInstallerToTempFileAsync(releaseType)
                    .ConfigureAwait(false);

                // The length is read before the file is opened so Content-Length can be set later.
                // This call throws if the file is missing, which the catch handles.
                long fileLength = new FileInfo(tempPath).Length;

                // 81920 bytes is 80 × 1024, the read buffer size of the file stream.
                const int DownloadStreamBufferSizeBytes = 81920; // 80 KB

                // With DeleteOnClose the operating system removes the temporary file when this
                // handle closes. That happens when StreamContent disposes the stream after the
                // response is sent, so no separate cleanup runs on success.
                FileStream fileStream = new FileStream(
                    path: tempPath,
                    mode: FileMode.Open,
                    access: FileAccess.Read,
                    share: FileShare.Read,
                    bufferSize: DownloadStreamBufferSizeBytes,
                    options: FileOptions.Asynchronous      // async I/O
                           | FileOptions.DeleteOnClose   // delete after stream closes the handle
                           | FileOptions.SequentialScan); // hint the OS for sequential read caching

                HttpResponseMessage response = new HttpResponseMessage(HttpStatusCode.OK)
                {
                    Content = new StreamContent(fileStream)
                };
                response.Content.Headers.ContentType = new MediaTypeHeaderValue("application/octet-stream");
                // The length comes from the FileInfo read above rather than from the stream.
                response.Content.Headers.ContentLength = fileLength;
                response.Content.Headers.ContentDisposition = new ContentDispositionHeaderValue("attachment")
                {
                    FileName = "RallaTix-Publishing-Service.msi"
                };
                return response;
            }
            catch (Exception ex)
            {
                _logger?.LogError($"Failed to serve the {releaseType} installer through the ConfigApi proxy: {ex.Message}", ex);

                // Cleanup is attempted only when a temporary path was obtained, and any exception
                // from the delete is swallowed so the 500 is still returned.
                if (tempPath != null)
                {
                    try { File.Delete(tempPath); } catch { /* best effort */ }
                }

                // The exception message goes only to the log; the client receives this fixed text
                // in the error body.
                return Request.CreateErrorResponse(HttpStatusCode.InternalServerError,
                    "Failed to download the installer.");
            }
        }

        /// <summary>
        /// Requests a service update as described by <paramref name="request"/>.
        /// </summary>
        [HttpPost]
        [Authorize]
        [AuthorizeLocalGroupMember(VelverenRole.LocalAdmin, VelverenRole.VelverenAdministrator)]
        [Route("api/selfupdate/apply")]
        public async Task<IHttpActionResult> ApplyUpdateAsync([FromBody] ServiceUpdateRequest request)
        {
            return await this.ExecuteServiceMethodAsync(async () =>
            {
                // The request is confirmed present before the service is called, so the service
                // never receives a null request from this endpoint.
                ApiInputValidation.RequireBody(request, nameof(request));

                ServiceUpdateResponse response = _selfUpdateService.RequestServiceUpdate(request);
                return Ok(response);
            }, "while applying service update").ConfigureAwait(false);
        }
    }
}
