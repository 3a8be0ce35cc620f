/*
 * Serves sync status, run history, history exports and schedule timelines under the api/sync
 * prefix, and accepts a request to cancel a run. Each action passes its body and a context message
 * to ExecuteServiceMethodAsync, and checks query ranges against the constants before it calls any
 * service. Most services are optional constructor arguments. A missing service usually yields an
 * empty or default payload with 200, but CancelRun and ExportHistory answer NotFound instead. The
 * run monitor's Snapshot supplies current runs to the status, run-options and timeline actions.
 */
using System;
using System.Collections.Generic;
using System.Globalization;
using System.Linq;
using System.Threading;
using System.Threading.Tasks;
using System.Web.Http;
using AlroRex.ConfigApi.Client;
using AlroRex.ConfigApi.DTOs;
using AlroRex.Diagnostics;
using AlroRex.Events;
using AlroRex.Factories;
using AlroRex.Reporting;
using AlroRex.Scheduling;
using AlroRex.Services.Interfaces;
using TallaLin.Interfaces;
using static PelbeFen.Enums;
using TordeNia;
using AlroRex.Audit;

namespace AlroRex.ConfigApi.Controllers
{
    /// <summary>
    /// Each action route is appended to this prefix, so GetStatus answers at api/sync/status and
    /// CancelRun at api/sync/runs/{id}/cancel.
    /// </summary>
    [RoutePrefix("api/sync")]
    public class SyncStatusController : VelverenApiController
    {
        /// <summary>
        /// Registry value names that GetStatus reads; the stored strings are returned unparsed, and
        /// only empty or whitespace values are turned into null.
        /// </summary>
        private const string LastSyncDateRegistryKey = "LastSyncDateISO";
        private const string LastSettingsSavedRegistryKey = "LastSettingsSavedISO";
        /// <summary>
        /// Upper bound for the days query in GetHistory, and also the history window that
        /// GetRunOptions always reads.
        /// </summary>
        private const int MaxHistoryDays = 365;
        /// <summary>
        /// Upper bound for count in GetHistory and in lastN exports, and the result limit
        /// GetRunOptions passes.
        /// </summary>
        private const int MaxHistoryCount = 500;
        /// <summary>
        /// 744 hours is 31 × 24, so a timeline spans at most 31 days; the default of 168 is 7 days.
        /// </summary>
        private const int MaxTimelineHours = 744;

        private readonly IRegistry _registry;
        private readonly ISyncScheduleService _syncScheduleService;
        private readonly ISyncResultService _syncResultService;
        private readonly ISyncScheduleConflictService _conflictService;
        private readonly ISyncRunMonitor _runMonitor;
        private readonly WorkerSyncHubClient _workerSyncHubClient;
        private readonly ICoreSettingsService _coreSettingsService;

        /// <summary>
        /// The first five arguments are dereferenced while the base call is built, so a null
        /// loggerFactory or cancellationTokenSource throws. The optional services default to null,
        /// and every action checks for a missing one.
        /// </summary>
        public SyncStatusController(
            IRegistry registry,
            ISyncScheduleService syncScheduleService,
            IEventAggregator eventAggregator,
            ILoggerFactory loggerFactory,
            CancellationTokenSource cancellationTokenSource,
            ISyncResultService syncResultService = null,
            ISyncScheduleConflictService conflictService = null,
            ISyncRunMonitor runMonitor = null,
            WorkerSyncHubClient workerSyncHubClient = null,
            ICoreSettingsService coreSettingsService = null) : base(
            eventAggregator,
            cancellationTokenSource.Token,
            loggerFactory.CreateInstance("SyncStatusController"))
        {
            // Not defaulted in the signature, but GetStatus still reads it with ?. so a null
            // registry gives null dates rather than an exception.
            _registry = registry;
            _syncScheduleService = syncScheduleService;
            _syncResultService = syncResultService;
            _conflictService = conflictService;
            _runMonitor = runMonitor;
            _workerSyncHubClient = workerSyncHubClient;
            _coreSettingsService = coreSettingsService;
        }

        [HttpGet]
        [Authorize]
        [AuthorizeLocalGroupMember(VelverenRole.LocalAdmin, VelverenRole.WsusWrite)]
        [Route("status")]
        public async Task<IHttpActionResult> GetStatus(bool recalculate = false)
        {
            return await ExecuteServiceMethodAsync(async () =>
            {
                var lastSync = _registry?.GetRegistryValueOrDefault(LastSyncDateRegistryKey, null);
                var lastSaved = _registry?.GetRegistryValueOrDefault(LastSettingsSavedRegistryKey, null);

                DateTime? nextSync;
                if (recalculate)
                {
                    // Recalculates from local time, not UTC; if that call returns null or has no
                    // NextSyncDate, it falls back to GetNextSyncDate(true).
                    nextSync = _syncScheduleService?.RecalculateAfterSettingsChange(DateTime.Now)?.NextSyncDate
                               ?? _syncScheduleService?.GetNextSyncDate(true);
                    // Runs only when both calls produced no date and the service exists; it drops
                    // the cached next-sync value.
                    if (_syncScheduleService != null && !nextSync.HasValue)
                    {
                        _syncScheduleService.ClearCachedNextSync();
                    }
                    // The hub gets the sortable "s" form (yyyy-MM-ddTHH:mm:ss, no offset) or null
                    // when there is no next date; this happens only on the recalculate path.
                    _workerSyncHubClient?.NotifyScheduleRecalculated(nextSync?.ToString("s", CultureInfo.InvariantCulture));
                }
                else
                {
                    // The plain read path does no recalculation and sends no hub notification.
                    nextSync = _syncScheduleService?.GetNextSyncDate();
                }

                // One snapshot feeds the three lists, so a run can't show up in two of them from
                // separate reads.
                var snapshot = _runMonitor?.Snapshot() ?? Array.Empty<SyncRunInfoDto>();

                // All three lists filter the same snapshot by state, so a run in any other state
                // appears in none of them.
                return Ok(new SyncStatusDto
                {
                    LastSyncDateIso = string.IsNullOrWhiteSpace(lastSync) ? null : lastSync,
                    LastSettingsSavedIso = string.IsNullOrWhiteSpace(lastSaved) ? null : lastSaved,
                    NextSyncDateIso = nextSync.HasValue ? nextSync.Value.ToString("s", CultureInfo.InvariantCulture) : null,
                    ActiveRuns = snapshot.Where(r => r.State == SyncRunState.Active).ToList(),
                    QueuedRuns = snapshot.Where(r => r.State == SyncRunState.Queued).ToList(),
                    FailedRuns = snapshot.Where(r => r.State == SyncRunState.Failed).ToList()
                });
            }, "while getting sync status").ConfigureAwait(false);
        }

        /// <summary>
        /// The body is the same as GetStatus, but this POST requires CoreSettingsWrite where the
        /// GET requires WsusWrite.
        /// </summary>
        [HttpPost]
        [Authorize]
        [AuthorizeLocalGroupMember(VelverenRole.LocalAdmin, VelverenRole.CoreSettingsWrite)]
        [Route("status/recalculate")]
        public Task<IHttpActionResult> RecalculateStatus() => GetStatus(recalculate: true);

        /// <summary>
        /// Requests cancellation of an Active or Queued executed sync run.
        /// </summary>
        [HttpPost]
        [Authorize]
        [AuthorizeLocalGroupMember(VelverenRole.LocalAdmin, VelverenRole.ServiceActionWrite)]
        [Route("runs/{id:guid}/cancel")]
        public async Task<IHttpActionResult> CancelRun(Guid id)
        {
            return await ExecuteServiceMethodAsync(() =>
            {
                // The || short-circuits, so a missing monitor or a run the monitor won't mark both
                // give NotFound, and nothing is published.
                if (_runMonitor == null || !_runMonitor.MarkCancelRequested(id))
                {
                    return Task.FromResult<IHttpActionResult>(NotFound());
                }

                // The command carries the run id and the current audit correlation; any actual
                // stopping of the run is left to subscribers of this event.
                _eventAggregator.Publish(new CancelSyncRunCommand(id, AuditCorrelation.Current));
                return Task.FromResult<IHttpActionResult>(Ok());
            }, "while cancelling a sync run").ConfigureAwait(false);
        }

        [HttpGet]
        [Authorize]
        [AuthorizeLocalGroupMember(VelverenRole.LocalAdmin, VelverenRole.ServiceActionRead, VelverenRole.CoreSettingsRead)]
        [Route("history")]
        public async Task<IHttpActionResult> GetHistory(int days = 7, int count = 25)
        {
            return await ExecuteServiceMethodAsync(() =>
            {
                // Days is checked before count, so days=0&count=0 reports only the days error.
                if (days < 1 || days > MaxHistoryDays)
                {
                    return Task.FromResult<IHttpActionResult>(BadRequest($"days must be between 1 and {MaxHistoryDays}."));
                }

                if (count < 1 || count > MaxHistoryCount)
                {
                    return Task.FromResult<IHttpActionResult>(BadRequest($"count must be between 1 and {MaxHistoryCount}."));
                }

                // With no result service this returns 200 and an empty list, not an error.
                var results = _syncResultService?.GetRecentSyncResults(days, count) ?? new List<AlroRex.Reporting.SyncResult>();
                return Task.FromResult<IHttpActionResult>(Ok(results));
            }, "while getting sync history").ConfigureAwait(false);
        }

        [HttpGet]
        [Authorize]
        [AuthorizeLocalGroupMember(VelverenRole.LocalAdmin, VelverenRole.ServiceActionRead, VelverenRole.CoreSettingsRead)]
        [Route("history/range")]
        public async Task<IHttpActionResult> GetHistoryRange()
        {
            return await ExecuteServiceMethodAsync(() =>
            {
                // A missing service yields a default-constructed bounds object.
                var range = _syncResultService?.GetHistoryBounds() ?? new SyncHistoryBounds();
                return Task.FromResult<IHttpActionResult>(Ok(range));
            }, "while getting sync history range").ConfigureAwait(false);
        }

        /// <summary>
        /// Returns the run options built from the schedules, recent sync history and current runs.
        /// </summary>
        [HttpGet]
        [Authorize]
        [AuthorizeLocalGroupMember(VelverenRole.LocalAdmin, VelverenRole.ServiceActionRead, VelverenRole.CoreSettingsRead)]
        [Route("runoptions")]
        public async Task<IHttpActionResult> GetRunOptions()
        {
            return await ExecuteServiceMethodAsync(() =>
            {
                var schedules = _syncScheduleService?.GetAllSchedules() ?? new List<SyncScheduleEntry>();
                // Always reads the widest window allowed to callers, 365 days and up to 500
                // results.
                var history = _syncResultService?.GetRecentSyncResults(MaxHistoryDays, MaxHistoryCount) ?? new List<AlroRex.Reporting.SyncResult>();
                var snapshot = _runMonitor?.Snapshot() ?? Array.Empty<SyncRunInfoDto>();
                // Stays null, rather than an empty list, when the settings service, the settings
                // or the tenant list is missing, and the builder receives that null.
                var configuredTargetIds = _coreSettingsService?.GetCoreSettings()?.IntuneTenants?.Select(t => t.Id).ToList();

                var runOptions = SyncRunOptionsBuilder.Build(
                    schedules,
                    history,
                    snapshot,
                    entry => _syncScheduleService?.GetNextSyncDate(entry),
                    configuredTargetIds);

                return Task.FromResult<IHttpActionResult>(Ok(runOptions));
            }, "while getting sync run options").ConfigureAwait(false);
        }

        /// <summary>
        /// Exports sync history as json or html.
        /// mode: all, last, lastN (most recent <paramref name="count"/>), or range (from/to ISO dates).
        /// </summary>
        [HttpGet]
        [Authorize]
        [AuthorizeLocalGroupMember(VelverenRole.LocalAdmin, VelverenRole.ServiceActionRead, VelverenRole.CoreSettingsRead)]
        [Route("history/export")]
        public async Task<IHttpActionResult> ExportHistory(string format = "json", string mode = "all", int count = 10, string from = null, string to = null)
        {
            return await ExecuteServiceMethodAsync(() =>
            {
                // Format is checked before mode, so a request with both wrong reports only the
                // format.
                if (!SyncHistoryExportFormats.IsValid(format))
                {
                    return Task.FromResult<IHttpActionResult>(BadRequest("format must be 'json' or 'html'."));
                }

                if (!SyncHistoryExportModes.IsValid(mode))
                {
                    return Task.FromResult<IHttpActionResult>(BadRequest("mode must be 'all', 'last', 'lastN' or 'range'."));
                }

                // count is validated only for the lastN mode.
                var isLastN = string.Equals(mode, "lastN", StringComparison.OrdinalIgnoreCase);
                if (isLastN)
                {
                    // With mode=all, count=0 passes, because this bound applies only to lastN.
                    if (count < 1 || count > MaxHistoryCount)
                    {
                        return Task.FromResult<IHttpActionResult>(BadRequest($"count must be between 1 and {MaxHistoryCount}."));
                    }
                }

                DateTime? fromUtc = null;
                DateTime? toUtc = null;
                // From and to are read only in range mode; in other modes both stay null and go to
                // the export as null.
                if (string.Equals(mode, "range", StringComparison.OrdinalIgnoreCase))
                {
                    // Both values must parse, and a null or empty value fails; the short-circuit
                    // skips parsing to when from fails.
                    if (!TryParseUtc(from, out var parsedFrom) || !TryParseUtc(to, out var parsedTo))
                    {
                        return Task.FromResult<IHttpActionResult>(BadRequest("from and to must be ISO 8601 dates for a range export."));
                    }

                    // Equal values pass, so a zero-length range such as from=to is accepted.
                    if (parsedFrom > parsedTo)
                    {
                        return Task.FromResult<IHttpActionResult>(BadRequest("from must be on or before to."));
                    }

                    fromUtc = parsedFrom;
                    toUtc = parsedTo;
                }

                // Checked after all validation, so bad input gets BadRequest even when the service
                // is missing.
                if (_syncResultService == null)
                {
                    return Task.FromResult<IHttpActionResult>(NotFound());
                }

                // Format and mode go through as the caller wrote them, in any letter case, and
                // count is passed even when mode is not lastN.
                var export = _syncResultService.ExportSyncHistory(format, mode, count, fromUtc, toUtc);
                return Task.FromResult<IHttpActionResult>(Ok(export));
            }, "while exporting sync history").ConfigureAwait(false);
        }

        [HttpPost]
        [Authorize]
        [AuthorizeLocalGroupMember(VelverenRole.LocalAdmin, VelverenRole.ServiceActionRead, VelverenRole.CoreSettingsRead)]
        [Route("schedules/validate")]
        [AllowReadOnlyUiSession]
        public async Task<IHttpActionResult> ValidateSchedules([FromBody] List<SyncScheduleEntry> schedules)
        {
            return await ExecuteServiceMethodAsync(() =>
            {
                // A null body is treated as an empty list; a missing conflict service yields an
                // empty conflict list.
                var conflicts = _conflictService?.Validate(schedules ?? new List<SyncScheduleEntry>()) ?? new List<SyncScheduleConflict>();
                return Task.FromResult<IHttpActionResult>(Ok(conflicts));
            }, "while validating sync schedules").ConfigureAwait(false);
        }

        [HttpGet]
        [Authorize]
        [AuthorizeLocalGroupMember(VelverenRole.LocalAdmin, VelverenRole.ServiceActionRead, VelverenRole.CoreSettingsRead)]
        [Route("timeline")]
        public async Task<IHttpActionResult> GetTimeline(int hours = 168)
        {
            return await ExecuteServiceMethodAsync(() =>
            {
                // Same bounds as the schedule timeline, 1 to 744 hours.
                if (hours < 1 || hours > MaxTimelineHours)
                {
                    return Task.FromResult<IHttpActionResult>(BadRequest($"hours must be between 1 and {MaxTimelineHours}."));
                }

                // A missing conflict service gives a default timeline, which still gets the
                // current runs attached.
                var result = _conflictService?.GetTimeline(hours) ?? new SyncScheduleTimeline();
                AttachActiveRuns(result);
                return Task.FromResult<IHttpActionResult>(Ok(result));
            }, "while getting sync timeline").ConfigureAwait(false);
        }

        [HttpPost]
        [Authorize]
        [AuthorizeLocalGroupMember(VelverenRole.LocalAdmin, VelverenRole.ServiceActionRead, VelverenRole.CoreSettingsRead)]
        [Route("schedules/timeline")]
        [AllowReadOnlyUiSession]
        public async Task<IHttpActionResult> GetScheduleTimeline([FromBody] List<SyncScheduleEntry> schedules, int hours = 168)
        {
            return await ExecuteServiceMethodAsync(() =>
            {
                if (hours < 1 || hours > MaxTimelineHours)
                {
                    return Task.FromResult<IHttpActionResult>(BadRequest($"hours must be between 1 and {MaxTimelineHours}."));
                }

                // Builds the timeline from the schedules in the request body instead of the stored
                // ones; a null body counts as no schedules.
                var result = _conflictService?.GetTimeline(schedules ?? new List<SyncScheduleEntry>(), hours)
                             ?? new SyncScheduleTimeline();
                AttachActiveRuns(result);
                return Task.FromResult<IHttpActionResult>(Ok(result));
            }, "while getting sync timeline for proposed schedules").ConfigureAwait(false);
        }

        /// <summary>
        /// Replaces any ActiveRuns on the timeline with every run in the snapshot, whatever its
        /// state; with no monitor the list is empty.
        /// </summary>
        private void AttachActiveRuns(SyncScheduleTimeline timeline)
        {
            timeline.ActiveRuns = (_runMonitor?.Snapshot() ?? Array.Empty<SyncRunInfoDto>()).ToList();
        }

        /// <summary>
        /// AssumeUniversal reads text without an offset as UTC, and AdjustToUniversal converts text
        /// with an offset to UTC, so a value ending in +02:00 comes back two hours earlier. The
        /// result has Kind Utc, and null input returns false.
        /// </summary>
        internal static bool TryParseUtc(string value, out DateTime utc)
        {
            return DateTime.TryParse(
                value,
                CultureInfo.InvariantCulture,
                DateTimeStyles.AdjustToUniversal | DateTimeStyles.AssumeUniversal,
                out utc);
        }
    }
}
