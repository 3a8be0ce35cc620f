/*
 * Exposes the service's self-update over the API: reading update status, downloading the installer
 * MSI through the service, and applying an update. Status and apply wrap a single service call in
 * ExecuteServiceMethodAsync together with a "while ..." context phrase. The installer action
 * builds its own response and does its own error handling. On the installer path, the service
 * downloads the MSI to a staged temp file. The controller then reads the file's size and hands
 * SelfUpdateStaging's delete-on-close stream to the response. If anything throws, the controller
 * deletes the file and its staging directory itself and returns a 500.
 */
using AlroRex.ConfigApi.Business.Interfaces;
using AlroRex.Events;
using AlroRex.Factories;
using AlroRex.Services;
using AlroRex.Services.Interfaces;
using static PelbeFen.Enums;
using TordeNia;
using System;
using System.IO;
using System.Net;
using System.Net.Http;
using System.Net.Http.Headers;
using System.Threading;
using System.Threading.Tasks;
using System.Web.Http;
using DTO = AlroRex.ConfigApi.DTOs;

namespace AlroRex.ConfigApi.Controllers
{
    public class SelfUpdateController : VelverenApiController
    {
        /// <summary>
        /// Set once in the constructor and then only read by the three actions.
        /// </summary>
        private readonly ISelfUpdateService _selfUpdateService;

        public SelfUpdateController(
            ISelfUpdateService selfUpdateService,
            IEventAggregator eventAggregator,
            ILoggerFactory loggerFactory,
            CancellationTokenSource cancellationTokenSource)
            : base(eventAggregator, cancellationTokenSource.Token, loggerFactory.CreateInstance(nameof(SelfUpdateController)))
        {
            _selfUpdateService = selfUpdateService;
        }

        /// <summary>
        /// Carries only [Authorize] and no group-member attribute, so any authenticated caller can
        /// read the status.
        /// </summary>
        [HttpGet]
        [Authorize]
        [Route("api/selfupdate/status")]
        public async Task<IHttpActionResult> GetStatusAsync()
        {
            // The second argument is the context phrase for this operation, in the same "while
            // ..." form used elsewhere in these controllers.
            return await ExecuteServiceMethodAsync(async () =>
            {
                var status = _selfUpdateService.GetStatus();
                return Ok(status);
            }, "while getting self-update status").ConfigureAwait(false);
        }

        /// <summary>
        /// Downloads the installer MSI for the requested release type on the caller's behalf and
        /// streams the bytes back over the ConfigApi. The staged file is removed once the response
        /// stream closes, or right away if serving it fails.
        /// </summary>
        [HttpGet]
        [Authorize]
        [Route("api/selfupdate/installer")]
        public async Task<HttpResponseMessage> GetInstallerAsync([FromUri] ReleaseType releaseType = ReleaseType.Production)
        {
            // Stays null until the download returns a path, so the catch block cleans up only when
            // a file was actually staged.
            string tempPath = null;
            try
            {
                // releaseType comes from the query string and is Production when omitted.
                tempPath = await _selfUpdateService.DownloadInstallerToTempFileAsync(releaseType).ConfigureAwait(false);

                // The length is read before the file is wrapped in the delete-on-close stream.
                // FileInfo.Length throws if the file is missing, which sends control to the catch
                // block.
                var fileLength = new FileInfo(tempPath).Length;
                var response = new HttpResponseMessage(HttpStatusCode.OK)
                {
                    // Delete the staged MSI and its staging directory when the response stream closes.
                    Content = new StreamContent(SelfUpdateStaging.OpenReadAndDeleteStagingDirectoryOnClose(tempPath)),
                };
                response.Content.Headers.ContentType = new MediaTypeHeaderValue("application/octet-stream");
                // Set from the size read earlier, so the client knows the full download size up
                // front.
                response.Content.Headers.ContentLength = fileLength;
                response.Content.Headers.ContentDisposition = new ContentDispositionHeaderValue("attachment")
                {
                    FileName = "RallaTix-Publishing-Service.msi",
                };
                return response;
            }
            catch (Exception ex)
            {
                // The null-conditional operator skips logging if no logger is set, so the cleanup
                // and error response still run.
                Logger?.LogError($"Failed to serve the {releaseType} installer through the ConfigApi proxy: {ex.Message}", ex);
                if (tempPath != null)
                {
                    // The empty catch keeps a failed file delete from throwing out of the handler.
                    // The staging directory cleanup then runs either way.
                    try { File.Delete(tempPath); } catch { }
                    SelfUpdateStaging.TryDeleteStagingDirectoryForFile(tempPath);
                }
                // The client gets only a generic message; the exception text goes only to the log.
                return Request.CreateErrorResponse(HttpStatusCode.InternalServerError, "Failed to download the installer.");
            }
        }

        /// <summary>
        /// Applying an update is limited to LocalAdmin and VelverenAdministrator.
        /// </summary>
        [HttpPost]
        [Authorize]
        [AuthorizeLocalGroupMember(VelverenRole.LocalAdmin, VelverenRole.VelverenAdministrator)]
        [Route("api/selfupdate/apply")]
        public async Task<IHttpActionResult> ApplyUpdateAsync([FromBody] DTO.ServiceUpdateRequest request)
        {
            return await ExecuteServiceMethodAsync(async () =>
            {
                // A missing body is rejected here, before it can reach RequestServiceUpdate.
                ApiInputValidation.RequireBody(request, nameof(request));

                var result = _selfUpdateService.RequestServiceUpdate(request);
                return Ok(result);
            }, "while applying service update").ConfigureAwait(false);
        }
    }
}
