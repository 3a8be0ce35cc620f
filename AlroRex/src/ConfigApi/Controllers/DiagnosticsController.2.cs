/*
 * Serves three diagnostics downloads, each by asking the injected diagnostics service for data and
 * turning a missing result into an error response before building the reply. The logs endpoint
 * wraps the service's zip bytes in a memory stream and sends them as a file attachment. The
 * log-path endpoint returns the directory as a JSON string literal. The wsyncmgr endpoint opens
 * the log file at the path the service reports and streams it to the client. It answers 404 when
 * that path is blank or the file is absent, and 500 when opening the file throws.
 */
using System;
using System.IO;
using System.Net;
using System.Net.Http;
using System.Net.Http.Headers;
using System.Text;
using System.Web.Http;
using Newtonsoft.Json;
using AlroRex.Events;
using AlroRex.Factories;
using AlroRex.Services.Interfaces;
using static PelbeFen.Enums;
using velveren.Logger.Extensions;

namespace AlroRex.ConfigApi.Controllers
{
    /// <summary>
    /// Diagnostics endpoints: collecting the service logs into a zip, and locating the
    /// log directory.
    /// </summary>
    public class DiagnosticsController : VelverenApiController
    {
        /// <summary>
        /// Set once in the constructor; every endpoint in the controller reads through it.
        /// </summary>
        private readonly IDiagnosticsService _diagnosticsService;

        /// <summary>
        /// The base class receives the cancellation source's token and a logger created under the
        /// controller's name.
        /// </summary>
        public DiagnosticsController(IDiagnosticsService diagnosticsService, IEventAggregator eventAggregator, ILoggerFactory loggerFactory, System.Threading.CancellationTokenSource cancellationTokenSource)
            : base(eventAggregator, cancellationTokenSource.Token, loggerFactory.CreateInstance("DiagnosticsController"))
        {
            _diagnosticsService = diagnosticsService;
        }

        /// <summary>
        /// Bundles the service log files into a zip and streams it back.
        /// </summary>
        [HttpGet]
        [Authorize]
        [AuthorizeLocalGroupMember(
            VelverenRole.LocalAdmin,
            VelverenRole.VelverenAdministrator,
            VelverenRole.VelverenReader,
            VelverenRole.CoreSettingsRead)]
        [Route("api/diagnostics/logs")]
        public HttpResponseMessage GetServiceLogs()
        {
            _logger.LogDebug("Received request to collect service-side diagnostic logs.");
            byte[] zipBytes = _diagnosticsService.CollectServiceLogsZip();
            // A null array and a zero-length array both count as failure, giving a 500 with only a
            // reason phrase and no body.
            if (zipBytes == null || zipBytes.Length == 0)
            {
                _logger.LogWarning("Service-side diagnostic log collection produced no archive; returning 500.");
                return new HttpResponseMessage(HttpStatusCode.InternalServerError)
                {
                    ReasonPhrase = "Service-side diagnostic log collection failed"
                };
            }

            HttpResponseMessage response = new HttpResponseMessage(HttpStatusCode.OK);
            // The memory stream is wrapped around the existing byte array; StreamContent reads it
            // after this method returns and disposes it along with the response.
            System.IO.MemoryStream memoryStream = new System.IO.MemoryStream(zipBytes);
            response.Content = new StreamContent(memoryStream);
            // The octet-stream type plus the attachment disposition lead clients to save the bytes
            // under the given file name rather than display them.
            response.Content.Headers.ContentType = new MediaTypeHeaderValue("application/octet-stream");
            response.Content.Headers.ContentDisposition = new ContentDispositionHeaderValue("attachment")
            {
                FileName = "RallaTix-Service-Logs.zip"
            };
            return response;
        }

        /// <summary>
        /// Returns the service log directory as a plain JSON string.
        /// </summary>
        [HttpGet]
        [Authorize]
        [AuthorizeLocalGroupMember(
            VelverenRole.LocalAdmin,
            VelverenRole.VelverenAdministrator,
            VelverenRole.VelverenReader,
            VelverenRole.CoreSettingsRead)]
        [Route("api/diagnostics/logpath")]
        public HttpResponseMessage GetLogDirectory()
        {
            _logger.LogDebug("Received request for the service log directory.");
            string data = _diagnosticsService.GetLogDirectory();
            // A blank or whitespace-only path gives a 500 here, whereas an unavailable
            // wsyncmgr.log gives a 404.
            if (string.IsNullOrWhiteSpace(data))
            {
                _logger.LogWarning("The service log directory could not be resolved; returning 500.");
                return new HttpResponseMessage(HttpStatusCode.InternalServerError)
                {
                    ReasonPhrase = "The service log directory could not be resolved"
                };
            }

            // Serializing a plain string yields a quoted, escaped JSON literal; for example,
            // C:\Logs becomes "C:\\Logs".
            string serialized = JsonConvert.SerializeObject(data);
            return new HttpResponseMessage(HttpStatusCode.OK)
            {
                Content = new StringContent(serialized, Encoding.UTF8, "application/json")
            };
        }

        /// <summary>Streams ConfigMgr's <c>wsyncmgr.log</c> for diagnostics.</summary>
        [HttpGet]
        [Authorize]
        [AuthorizeLocalGroupMember(VelverenRole.LocalAdmin, VelverenRole.VelverenAdministrator, VelverenRole.VelverenReader, VelverenRole.CoreSettingsRead)]
        [Route("api/diagnostics/wsyncmgr")]
        public HttpResponseMessage GetWsyncmgrLog()
        {
            _logger.LogDebug("Received request for the ConfigMgr wsyncmgr.log.");

            var logPath = _diagnosticsService.GetWsyncmgrLogPath();
            // When this check passes but opening still fails, the catch below answers with a 500
            // instead of a 404.
            if (string.IsNullOrWhiteSpace(logPath) || !File.Exists(logPath))
            {
                _logger.LogDebug("The ConfigMgr wsyncmgr.log is unavailable.");
                return new HttpResponseMessage(HttpStatusCode.NotFound)
                {
                    ReasonPhrase = "The ConfigMgr wsyncmgr.log is unavailable.",
                };
            }

            try
            {
                // FileShare.ReadWrite lets the file open while another process keeps it open for
                // writing. The stream is not disposed here because StreamContent reads it after
                // the return.
                var fileStream = new FileStream(
                    logPath,
                    FileMode.Open,
                    FileAccess.Read,
                    FileShare.ReadWrite);
                var response = new HttpResponseMessage(HttpStatusCode.OK)
                {
                    Content = new StreamContent(fileStream),
                };
                response.Content.Headers.ContentType = new MediaTypeHeaderValue("text/plain");
                response.Content.Headers.ContentDisposition = new ContentDispositionHeaderValue("attachment")
                {
                    FileName = "wsyncmgr.log",
                };
                return response;
            }
            catch (Exception ex)
            {
                // The exception is logged with a context phrase, and the client receives only a
                // generic reason phrase.
                _logger.LogException("while opening the ConfigMgr wsyncmgr.log", ex);
                return new HttpResponseMessage(HttpStatusCode.InternalServerError)
                {
                    ReasonPhrase = "The ConfigMgr wsyncmgr.log could not be opened.",
                };
            }
        }
    }
}
