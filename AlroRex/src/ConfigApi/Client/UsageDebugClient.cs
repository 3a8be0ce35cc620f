/*
 * Triggers one-off telemetry sends on the service through api/usagedebug. Five public methods
 * differ only in the route segment and log text they pass to PostDebugSendAsync. That helper posts
 * an empty JSON body and reads back a UsageDebugSendResult. Any exception becomes a result with
 * Success false and the exception message, so callers get a result object rather than an
 * exception.
 */
using AlroRex.ConfigApi.Client.Interfaces;
using AlroRex.ConfigApi.DTOs;
using TallaLin.Interfaces;
using AlroRex.Factories;
using velveren.Logger.Extensions;
using System;
using System.Net.Http;
using System.Text;
using System.Threading;
using System.Threading.Tasks;

namespace AlroRex.ConfigApi.Client
{
    /// <summary>
    /// <c>api/usagedebug</c> client. Triggers diagnostic telemetry sends from the service.
    /// </summary>
    public class UsageDebugClient : BaseApiClient, IUsageDebugClient
    {
        public UsageDebugClient(
            HttpClient httpClient,
            IRegistry registry,
            ILoggerFactory loggerFactory)
            : base(httpClient, "api/usagedebug", registry, loggerFactory)
        {
        }

        /// <inheritdoc/>
        public Task<UsageDebugSendResult> SendUsageDataAsync()
            => PostDebugSendAsync("usage-data", "sending debug usage data");

        /// <inheritdoc/>
        public Task<UsageDebugSendResult> SendPostSyncTelemetryAsync()
            => PostDebugSendAsync("post-sync", "sending debug post-sync telemetry");

        /// <inheritdoc/>
        public Task<UsageDebugSendResult> SendEnvironmentTelemetryAsync()
            => PostDebugSendAsync("environment", "sending debug environment telemetry");

        /// <inheritdoc/>
        public Task<UsageDebugSendResult> SendRemoteUiTelemetryAsync()
            => PostDebugSendAsync("remote-ui", "sending debug remote UI telemetry");

        /// <inheritdoc/>
        public Task<UsageDebugSendResult> SendHeartbeatAsync()
            => PostDebugSendAsync("heartbeat", "sending debug heartbeat");

        /// <summary>
        /// The segment is appended after a slash, e.g. "heartbeat" gives api/usagedebug/heartbeat.
        /// actionDescription is used only in the exception log.
        /// </summary>
        private async Task<UsageDebugSendResult> PostDebugSendAsync(string segment, string actionDescription)
        {
            var route = _baseRoute + "/" + segment;
            try
            {
                // The body is an empty string labelled as JSON; the route alone selects which
                // telemetry the service sends.
                var content = new StringContent(string.Empty, Encoding.UTF8, "application/json");
                // CancellationToken.None means this call adds no caller-side cancellation or
                // timeout of its own.
                return await ExecuteRequest<UsageDebugSendResult>(
                    (uri, ct) => _httpClient.PostAsync(uri, content, ct),
                    route,
                    CancellationToken.None).ConfigureAwait(false);
            }
            catch (Exception ex)
            {
                _logger.LogException("while " + actionDescription, ex);
                return new UsageDebugSendResult { Success = false, ErrorMessage = ex.Message };
            }
        }
    }
}
