/*
 * Serves three read-only diagnostic downloads over GET: a ZIP of the service's log files, the log
 * directory path as JSON, and the wsyncmgr.log file read straight from disk. Each action first
 * asks the injected diagnostics service for bytes or a path, then turns a missing result into an
 * error response. A missing archive or path gives a 500, and a missing log file gives a 404. Only
 * then does it build the HttpResponseMessage by hand, setting the content type and, for the two
 * file downloads, an attachment file name. The actions share no state beyond the service and the
 * logger from the base class.
 */
using AlroRex.Events;
using AlroRex.Factories;
using AlroRex.Services.Interfaces;
using Newtonsoft.Json;
using System;
using System.IO;
using System.Net.Http;
using System.Net.Http.Headers;
using System.Net;
using System.Text;
using System.Threading;
using System.Web.Http;

namespace AlroRex.ConfigApi.Controllers
{
    /// <summary>
    /// Read-only diagnostics endpoints. Each one admits local administrators, VELVEREN
    /// administrators, VelverenReader holders and CoreSettingsRead holders.
    /// </summary>
    public class DiagnosticsController : VelverenApiController
    {
        /// <summary>
        /// Set once in the constructor and then only read; each of the three actions depends on it.
        /// </summary>
        private readonly IDiagnosticsService _diagnosticsService;

        /// <summary>
        /// The base class receives only the token taken from the injected CancellationTokenSource,
        /// along with a logger named after this controller.
        /// </summary>
        public DiagnosticsController(
            IDiagnosticsService diagnosticsService,
            IEventAggregator eventAggregator,
            ILoggerFactory loggerFactory,
            CancellationTokenSource cancellationTokenSource)
            : base(eventAggregator, cancellationTokenSource.Token, loggerFactory.CreateInstance(nameof(DiagnosticsController)))
        {
            _diagnosticsService = diagnosticsService;
        }

        /// <summary>Downloads a ZIP of the service's own log files for troubleshooting.</summary>
        [HttpGet]
        [Authorize]
        [AuthorizeLocalGroupMember(VelverenRole.LocalAdmin, VelverenRole.VelverenAdministrator, VelverenRole.VelverenReader, VelverenRole.CoreSettingsRead)]
        [Route("api/diagnostics/logs")]
        public HttpResponseMessage GetServiceLogs()
        {
            Logger.LogDebug("Received request to collect service-side diagnostic logs.");

            var zipBytes = _diagnosticsService.CollectServiceLogsZip();
            // A null result and a zero-length array both count as failure, so an empty archive is
            // never offered as a download.
            if (zipBytes == null || zipBytes.Length == 0)
            {
                Logger.LogWarning("Service-side diagnostic log collection produced no archive; returning 500.");
                // This 500 carries only a reason phrase and no body.
                return new HttpResponseMessage(HttpStatusCode.InternalServerError)
                {
                    ReasonPhrase = "Service-side diagnostic log collection failed",
                };
            }

            var response = new HttpResponseMessage(HttpStatusCode.OK);
            // The stream starts at position 0 over the whole array, so StreamContent sends every
            // byte of the archive.
            var zipStream = new MemoryStream(zipBytes);
            response.Content = new StreamContent(zipStream);
            // A generic binary type with an attachment disposition tells the client to save the
            // ZIP as a file rather than try to display it.
            response.Content.Headers.ContentType = new MediaTypeHeaderValue("application/octet-stream");
            response.Content.Headers.ContentDisposition = new ContentDispositionHeaderValue("attachment")
            {
                FileName = "RallaTix-Service-Logs.zip",
            };
            return response;
        }

        /// <summary>Returns the absolute directory path the service writes its logs to.</summary>
        [HttpGet]
        [Authorize]
        [AuthorizeLocalGroupMember(VelverenRole.LocalAdmin, VelverenRole.VelverenAdministrator, VelverenRole.VelverenReader, VelverenRole.CoreSettingsRead)]
        [Route("api/diagnostics/logpath")]
        public HttpResponseMessage GetLogDirectory()
        {
            Logger.LogDebug("Received request for the service log directory.");

            var logDirectory = _diagnosticsService.GetLogDirectory();
            // A whitespace-only path is treated the same as null or empty.
            if (string.IsNullOrWhiteSpace(logDirectory))
            {
                Logger.LogWarning("The service log directory could not be resolved; returning 500.");
                return new HttpResponseMessage(HttpStatusCode.InternalServerError)
                {
                    ReasonPhrase = "The service log directory could not be resolved",
                };
            }

            var response = new HttpResponseMessage(HttpStatusCode.OK);
            // Serializing a string produces a quoted, escaped JSON string literal, so C:\Logs is
            // sent as "C:\\Logs" and the client parses a JSON string rather than raw text.
            var json = JsonConvert.SerializeObject(logDirectory);
            response.Content = new StringContent(json, Encoding.UTF8, "application/json");
            return response;
        }

        /// <summary>Streams ConfigMgr's <c>wsyncmgr.log</c> for diagnostics.</summary>
        [HttpGet]
        [Authorize]
        [AuthorizeLocalGroupMember(VelverenRole.LocalAdmin, VelverenRole.VelverenAdministrator, VelverenRole.VelverenReader, VelverenRole.CoreSettingsRead)]
        [Route("api/diagnostics/wsyncmgr")]
        public HttpResponseMessage GetWsyncmgrLog()
        {
            Logger.LogDebug("Received request for the ConfigMgr wsyncmgr.log.");

            var logPath = _diagnosticsService.GetWsyncmgrLogPath();
            // A blank path and a path with no file behind it are both reported as 404 rather than
            // as a server fault, and are logged only at debug level.
            if (string.IsNullOrWhiteSpace(logPath) || !File.Exists(logPath))
            {
                Logger.LogDebug("The ConfigMgr wsyncmgr.log is unavailable.");
                return new HttpResponseMessage(HttpStatusCode.NotFound)
                {
                    ReasonPhrase = "The ConfigMgr wsyncmgr.log is unavailable.",
                };
            }

            try
            {
                // FileShare.ReadWrite lets the open succeed while another process still has the
                // log open for writing; a narrower share mode would throw IOException in that
                // case. The stream stays open after return and is owned by the response content.
                var fileStream = new FileStream(
                    logPath,
                    FileMode.Open,
                    FileAccess.Read,
                    FileShare.ReadWrite);
                var response = new HttpResponseMessage(HttpStatusCode.OK)
                {
                    Content = new StreamContent(fileStream),
                };
                // Plain text, but with an attachment disposition, so the log is saved under a
                // fixed name rather than shown inline.
                response.Content.Headers.ContentType = new MediaTypeHeaderValue("text/plain");
                response.Content.Headers.ContentDisposition = new ContentDispositionHeaderValue("attachment")
                {
                    FileName = "wsyncmgr.log",
                };
                return response;
            }
            catch (Exception ex)
            {
                // This catches any failure to open the file, such as denied access or the file
                // disappearing after the existence check, and answers 500 instead of letting the
                // exception escape.
                Logger.LogException("while opening the ConfigMgr wsyncmgr.log", ex);
                return new HttpResponseMessage(HttpStatusCode.InternalServerError)
                {
                    ReasonPhrase = "The ConfigMgr wsyncmgr.log could not be opened.",
                };
            }
        }
    }
}
