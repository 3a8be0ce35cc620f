using System.Diagnostics;
using System.Security.Principal;
using System.Threading.Tasks;
using System.Web.Http;
using AlroRex.ConfigApi.DTOs;
using AlroRex.Events;
using AlroRex.Factories;
using AlroRex.Services.Interfaces;
using velveren.Logger.Extensions;

namespace AlroRex.ConfigApi.Controllers
{
    /// <summary>
    /// Receives management UI activity reports (window opened/closed, and
    /// feature usage), records them as usage telemetry and writes open/close
    /// events to the event log.
    ///
    /// Marked <see cref="AllowReadOnlyUiSessionAttribute"/> because a read-only viewer
    /// of the management UI still legitimately opens, closes and uses the UI.
    /// </summary>
    [AllowReadOnlyUiSession]
    public class UiUsageController : VelverenApiController
    {
        private readonly IUiUsageTelemetryService _uiUsageTelemetryService;

        public UiUsageController(
            IUiUsageTelemetryService uiUsageTelemetryService,
            IEventAggregator eventAggregator,
            ILoggerFactory loggerFactory,
            System.Threading.CancellationTokenSource cancellationTokenSource)
            : base(eventAggregator, cancellationTokenSource.Token, loggerFactory.CreateInstance("UiUsageController"))
        {
            _uiUsageTelemetryService = uiUsageTelemetryService;
        }

        /// <summary>
        /// Records that the management UI window was opened.
        /// </summary>
        [HttpPost]
        [Authorize]
        [Route("api/uiusage/opened")]
        public async Task<IHttpActionResult> OpenedAsync([FromBody] UiUsageOpenedRequest request)
        {
            return await this.ExecuteServiceMethodAsync(async () =>
            {
                ApiInputValidation.RequireBody(request, nameof(request));

                // Only the correlation id goes to telemetry. The user and machine names are
                // written only to the event log.
                _uiUsageTelemetryService.RecordUiOpened(request.CorrelationId);

                // UserName and MachineName come from the request body as the client sent them;
                // they are not bound to the caller's identity.
                _logger.LogEvent(
                    $"RallaTix UI opened by {request.UserName} on {request.MachineName} "
                    + $"(CorrelationId: {request.CorrelationId}).",
                    EventLogEntryType.Information,
                    VelverenEventIds.UiOpened);

                return Ok();
            }, "while recording UI opened").ConfigureAwait(false);
        }

        /// <summary>
        /// Records that the management UI window was closed.
        /// </summary>
        [HttpPost]
        [Authorize]
        [Route("api/uiusage/closed")]
        public async Task<IHttpActionResult> ClosedAsync([FromBody] UiUsageOpenedRequest request)
        {
            // Closed events reuse UiUsageOpenedRequest because the payload is the same.
            return await this.ExecuteServiceMethodAsync(async () =>
            {
                ApiInputValidation.RequireBody(request, nameof(request));

                // Unlike the opened event, a close is only written to the event log and is not
                // recorded as telemetry.
                _logger.LogEvent(
                    $"RallaTix UI closed by {request.UserName} on {request.MachineName} "
                    + $"(CorrelationId: {request.CorrelationId}).",
                    EventLogEntryType.Information,
                    VelverenEventIds.UiClosed);

                return Ok();
            }, "while recording UI closed").ConfigureAwait(false);
        }

        /// <summary>
        /// Records that the management UI engaged a specific feature/button.
        /// </summary>
        [HttpPost]
        [Authorize]
        [Route("api/uiusage/feature")]
        public async Task<IHttpActionResult> FeatureAsync([FromBody] UiUsageFeatureRequest request)
        {
            return await this.ExecuteServiceMethodAsync(async () =>
            {
                ApiInputValidation.RequireBody(request, nameof(request));

                // FeatureKey is passed through unvalidated; only a missing body is rejected.
                _uiUsageTelemetryService.RecordFeatureUsed(request.FeatureKey, request.CorrelationId);
                return Ok();
            }, "while recording UI feature usage").ConfigureAwait(false);
        }
    }
}
