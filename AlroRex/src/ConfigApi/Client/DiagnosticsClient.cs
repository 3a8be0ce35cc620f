using AlroRex.ConfigApi.Client.Interfaces;
using TallaLin.Interfaces;
using AlroRex.Factories;
using velveren.Logger.Extensions;
using System;
using System.Net.Http;
using System.Net.Http.Headers;
using System.Threading.Tasks;

namespace AlroRex.ConfigApi.Client
{
    /// <summary>
    /// Client for service-side diagnostics endpoints.
    /// </summary>
    public class DiagnosticsClient : BaseApiClient, IDiagnosticsClient
    {
        public DiagnosticsClient(
            HttpClient httpClient,
            IRegistry registry,
            ILoggerFactory loggerFactory)
            : base(httpClient, "api/diagnostics", registry, loggerFactory)
        {
        }

        /// <summary>
        /// Downloads the service-side diagnostic log bundle to <paramref name="destinationPath"/>.
        /// Returns false on any failure.
        /// </summary>
        public async Task<bool> DownloadServiceLogsAsync(string destinationPath)
        {
            _logger.LogInformation("Downloading service-side diagnostic logs to " + destinationPath);

            // Headers-only completion lets the bundle be streamed to disk instead of being
            // buffered whole in memory first.
            var success = await ExecuteRequestToFile(
                (uri, ct) => _httpClient.GetAsync(uri, HttpCompletionOption.ResponseHeadersRead, ct),
                _baseRoute + "/logs",
                destinationPath,
                "downloading service-side diagnostic logs").ConfigureAwait(false);
            return success;
        }

        /// <summary>
        /// Retrieves the folder path that the service writes diagnostic logs into.
        /// Returns null on any failure.
        /// </summary>
        public async Task<string> GetLogDirectoryAsync()
        {
            _logger.LogDebug("Requesting the service log directory.");
            // Unlike the network client, this path yields the default, null, on failure rather
            // than letting the error reach the caller.
            var path = await ExecuteRequestOrDefault<string>(
                (uri, ct) => _httpClient.GetAsync(uri, ct),
                _baseRoute + "/logpath",
                "requesting the service log directory").ConfigureAwait(false);
            return path;
        }
    }
}
