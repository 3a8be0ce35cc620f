/*
 * Takes three UI usage notifications (opened, closed and feature used), each with a body that is
 * validated first. "Opened" both records telemetry and writes an Information event log entry.
 * "Closed" only writes an event log entry and makes no telemetry call. "Feature used" only records
 * telemetry. The controller holds just the telemetry service and the base class's logger.
 */
using AlroRex.ConfigApi.Security;
using AlroRex.Events;
using AlroRex.Factories;
using AlroRex.Services.Interfaces;
using System.Diagnostics;
using System.Threading;
using System.Threading.Tasks;
using System.Web.Http;
using DTO = AlroRex.ConfigApi.DTOs;

namespace AlroRex.ConfigApi.Controllers
{
	/// <summary>
	/// Records UI usage (UI opened, UI closed, feature used). Stays reachable from a
	/// read-only UI session.
	/// </summary>
	[AllowReadOnlyUiSession]
	public class UiUsageController : VelverenApiController
	{
		/// <summary>
		/// Set once in the constructor; used by the opened and feature actions only.
		/// </summary>
		private readonly IUiUsageTelemetryService _uiUsageTelemetryService;

		public UiUsageController(
			IUiUsageTelemetryService uiUsageTelemetryService,
			IEventAggregator eventAggregator,
			ILoggerFactory loggerFactory,
			CancellationTokenSource cancellationTokenSource)
			: base(eventAggregator, cancellationTokenSource.Token, loggerFactory.CreateInstance(nameof(UiUsageController)))
		{
			_uiUsageTelemetryService = uiUsageTelemetryService;
		}

		[HttpPost]
		[Authorize]
		[Route("api/uiusage/opened")]
		public async Task<IHttpActionResult> OpenedAsync([FromBody] DTO.UiUsageOpenedRequest request)
		{
			return await ExecuteServiceMethodAsync(async () =>
			{
				ApiInputValidation.RequireBody(request, nameof(request));
				// Only the correlation id reaches the telemetry service; the user and machine
				// names go only into the event log text.
				_uiUsageTelemetryService.RecordUiOpened(request.CorrelationId);
				// The entry is written with its own event id, VelverenEventIds.UiOpened, so opened
				// entries can be told apart from closed ones.
				Logger.LogEvent(
					$"RallaTix UI opened by {request.UserName} on {request.MachineName} (CorrelationId: {request.CorrelationId}).",
					EventLogEntryType.Information,
					VelverenEventIds.UiOpened);
				return Ok();
			}, "while recording UI opened").ConfigureAwait(false);
		}

		[HttpPost]
		[Authorize]
		[Route("api/uiusage/closed")]
		public async Task<IHttpActionResult> ClosedAsync([FromBody] DTO.UiUsageOpenedRequest request)
		{
			return await ExecuteServiceMethodAsync(async () =>
			{
				ApiInputValidation.RequireBody(request, nameof(request));
				// Closing reuses the opened request type and writes only an event log entry, under
				// the UiClosed id.
				Logger.LogEvent(
					$"RallaTix UI closed by {request.UserName} on {request.MachineName} (CorrelationId: {request.CorrelationId}).",
					EventLogEntryType.Information,
					VelverenEventIds.UiClosed);
				return Ok();
			}, "while recording UI closed").ConfigureAwait(false);
		}

		[HttpPost]
		[Authorize]
		[Route("api/uiusage/feature")]
		public async Task<IHttpActionResult> FeatureAsync([FromBody] DTO.UiUsageFeatureRequest request)
		{
			return await ExecuteServiceMethodAsync(async () =>
			{
				ApiInputValidation.RequireBody(request, nameof(request));
				// The feature key and correlation id are passed to the service unchecked; only the
				// body itself is required.
				_uiUsageTelemetryService.RecordFeatureUsed(request.FeatureKey, request.CorrelationId);
				return Ok();
			}, "while recording UI feature usage").ConfigureAwait(false);
		}
	}
}
