/*
 * Serves the api/sync endpoints, which report the sync status, list and export sync history, build
 * the run options, check proposed schedules for conflicts, draw timelines and cancel runs. Each
 * action runs its work inside ExecuteServiceMethodAsync, together with a short context phrase.
 * Most dependencies are null-checked, so when a service is absent the action returns an empty
 * result or NotFound rather than failing. Both status endpoints share BuildStatusDto, which joins
 * the stored timestamps, the next sync date and one run-monitor snapshot. Both timeline endpoints
 * finish with AttachActiveRuns, which overwrites the runs on the timeline the conflict service
 * built.
 */
using AlroRex.ConfigApi.Controllers;
using AlroRex.ConfigApi.DTOs;
using AlroRex.Events;
using AlroRex.Factories;
using AlroRex.Reporting;
using AlroRex.Scheduling;
using AlroRex.Services.Interfaces;
using TallaLin.Interfaces;
using static PelbeFen.Enums;
using TordeNia;
using TordeNia.Intune;
using System;
using System.Collections.Generic;
using System.Globalization;
using System.Linq;
using System.Threading;
using System.Threading.Tasks;
using System.Web.Http;

namespace AlroRex.ConfigApi.Controllers
{
    [RoutePrefix("api/sync")]
    public class SyncStatusController : VelverenApiController
    {
        /// <summary>
        /// Registry value names for the last sync time and the last settings save. BuildStatusDto
        /// returns their stored strings unchanged, or null when they are blank.
        /// </summary>
        private const string LastSyncDateRegistryKey = "LastSyncDateISO";
        private const string LastSettingsSavedRegistryKey = "LastSettingsSavedISO";
        /// <summary>
        /// GetHistory and the lastN export check their inputs against these limits. GetRunOptions
        /// always asks for this widest window (365 days, 500 results), whatever the caller wants.
        /// </summary>
        private const int MaxHistoryDays = 365;
        private const int MaxHistoryCount = 500;
        /// <summary>
        /// 24 * 31 = 744 hours, which is 31 days, the largest window either timeline endpoint
        /// accepts.
        /// </summary>
        private const int MaxTimelineHours = 24 * 31;
        private readonly IRegistry _registry;
        private readonly ISyncScheduleService _syncScheduleService;
        private readonly ISyncResultService _syncResultService;
        private readonly ISyncScheduleConflictService _conflictService;
        private readonly ISyncRunMonitor _runMonitor;
        private readonly Client.WorkerSyncHubClient _workerSyncHubClient;
        private readonly ICoreSettingsService _coreSettingsService;

        /// <summary>
        /// Only the first five parameters are required; the other services default to null and are
        /// checked at each use. The logger factory and the token source are used directly here, so
        /// both must be non-null.
        /// </summary>
        public SyncStatusController(IRegistry registry, ISyncScheduleService syncScheduleService, IEventAggregator eventAggregator, ILoggerFactory loggerFactory, CancellationTokenSource cancellationTokenSource, ISyncResultService syncResultService = null, ISyncScheduleConflictService conflictService = null, ISyncRunMonitor runMonitor = null, Client.WorkerSyncHubClient workerSyncHubClient = null, ICoreSettingsService coreSettingsService = null)
            : base(eventAggregator, cancellationTokenSource.Token, loggerFactory.CreateInstance(nameof(SyncStatusController)))
        {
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
        [AuthorizeLocalGroupMember(VelverenRole.LocalAdmin, VelverenRole.ServiceActionRead, VelverenRole.CoreSettingsRead)]
        [Route("status")]
        public async Task<IHttpActionResult> GetStatus()
        {
            return await ExecuteServiceMethodAsync(() =>
            {
                // Gives null when there is no schedule service, and the DTO then carries a null
                // NextSyncDateIso.
                DateTime? nextSync = _syncScheduleService?.PeekNextSyncDate();
                return Task.FromResult<IHttpActionResult>(Ok(BuildStatusDto(nextSync)));
            }, "while getting sync status").ConfigureAwait(continueOnCapturedContext: false);
        }

        [HttpPost]
        [Authorize]
        [AuthorizeLocalGroupMember(VelverenRole.LocalAdmin, VelverenRole.CoreSettingsWrite)]
        [Route("status/recalculate")]
        public async Task<IHttpActionResult> RecalculateStatus()
        {
            return await ExecuteServiceMethodAsync(() =>
            {
                // Tries a recalculation at local time first. If that gives null, or a result
                // without NextSyncDate, it falls back to a refreshed GetNextSyncDate.
                DateTime? nextSync = _syncScheduleService?.RecalculateAfterSettingsChange(DateTime.Now)?.NextSyncDate
                    ?? _syncScheduleService?.GetNextSyncDate(refresh: true);
                // The cached next sync is cleared only when a schedule service exists and both
                // attempts found no date.
                if (_syncScheduleService != null && !nextSync.HasValue)
                    _syncScheduleService.ClearCachedNextSync();
                // The worker hub gets the same invariant "s" string as the DTO, or null when there
                // is no next sync. The hub client is optional, so this may do nothing.
                _workerSyncHubClient?.NotifyScheduleRecalculated(nextSync?.ToString("s", CultureInfo.InvariantCulture));
                return Task.FromResult<IHttpActionResult>(Ok(BuildStatusDto(nextSync)));
            }, "while recalculating sync status").ConfigureAwait(continueOnCapturedContext: false);
        }

        private SyncStatusDto BuildStatusDto(DateTime? nextSync)
        {
            // Both values are read from the Local base key with a null default, so an absent
            // registry or a missing value both end up as null.
            string lastSync = _registry?.GetRegistryValueOrDefault(LastSyncDateRegistryKey, null, RegistryBaseKey.Local);
            string lastSettings = _registry?.GetRegistryValueOrDefault(LastSettingsSavedRegistryKey, null, RegistryBaseKey.Local);
            // One snapshot feeds all three lists, so the lists agree with each other. A run whose
            // state is not Active, Queued or Failed appears in none of them.
            IReadOnlyList<SyncRunInfoDto> runs = _runMonitor?.Snapshot() ?? Array.Empty<SyncRunInfoDto>();
            return new SyncStatusDto
            {
                LastSyncDateIso = string.IsNullOrWhiteSpace(lastSync) ? null : lastSync,
                LastSettingsSavedIso = string.IsNullOrWhiteSpace(lastSettings) ? null : lastSettings,
                NextSyncDateIso = nextSync.HasValue ? nextSync.Value.ToString("s", CultureInfo.InvariantCulture) : null,
                ActiveRuns = runs.Where(r => r.State == SyncRunState.Active).ToList(),
                QueuedRuns = runs.Where(r => r.State == SyncRunState.Queued).ToList(),
                FailedRuns = runs.Where(r => r.State == SyncRunState.Failed).ToList()
            };
        }

        [HttpPost]
        [Authorize]
        [AuthorizeLocalGroupMember(VelverenRole.LocalAdmin, VelverenRole.ServiceActionWrite)]
        [Route("runs/{id:guid}/cancel")]
        public async Task<IHttpActionResult> CancelRun(Guid id)
        {
            return await ExecuteServiceMethodAsync(() =>
            {
                // The response is NotFound both when no monitor exists and when
                // MarkCancelRequested refuses the id. The cancel command is published only after
                // the mark succeeds.
                if (_runMonitor == null || !_runMonitor.MarkCancelRequested(id))
                    return Task.FromResult<IHttpActionResult>(NotFound());

                // The command carries the current audit correlation. The action returns Ok
                // straight after publishing, so the response does not say whether the run has
                // stopped.
                _eventAggregator.Publish(new CancelSyncRunCommand(id, AlroRex.Audit.AuditCorrelation.Current));
                return Task.FromResult<IHttpActionResult>(Ok());
            }, "while cancelling a sync run").ConfigureAwait(continueOnCapturedContext: false);
        }

        [HttpGet]
        [Authorize]
        [AuthorizeLocalGroupMember(VelverenRole.LocalAdmin, VelverenRole.ServiceActionRead, VelverenRole.CoreSettingsRead)]
        [Route("history")]
        public async Task<IHttpActionResult> GetHistory(int days = 7, int count = 25)
        {
            return await ExecuteServiceMethodAsync(() =>
            {
                // Both limits are inclusive. For example, days=365 passes, while days=0 or
                // days=366 gives a 400 before any service is called.
                if (days < 1 || days > MaxHistoryDays)
                    return Task.FromResult<IHttpActionResult>(BadRequest($"days must be between 1 and {MaxHistoryDays}."));
                if (count < 1 || count > MaxHistoryCount)
                    return Task.FromResult<IHttpActionResult>(BadRequest($"count must be between 1 and {MaxHistoryCount}."));

                // A missing result service gives an empty list, not an error.
                var history = _syncResultService?.GetRecentSyncResults(days, count) ?? new List<SyncResult>();
                return Task.FromResult<IHttpActionResult>(Ok(history));
            }, "while getting sync history").ConfigureAwait(continueOnCapturedContext: false);
        }

        [HttpGet]
        [Authorize]
        [AuthorizeLocalGroupMember(VelverenRole.LocalAdmin, VelverenRole.ServiceActionRead, VelverenRole.CoreSettingsRead)]
        [Route("history/range")]
        public async Task<IHttpActionResult> GetHistoryRange()
        {
            return await ExecuteServiceMethodAsync(() =>
            {
                // A missing service gives a default-constructed bounds object.
                SyncHistoryBounds bounds = _syncResultService?.GetHistoryBounds() ?? new SyncHistoryBounds();
                return Task.FromResult<IHttpActionResult>(Ok(bounds));
            }, "while getting sync history range").ConfigureAwait(continueOnCapturedContext: false);
        }

        [HttpGet]
        [Authorize]
        [AuthorizeLocalGroupMember(VelverenRole.LocalAdmin, VelverenRole.ServiceActionRead, VelverenRole.CoreSettingsRead)]
        [Route("runoptions")]
        public async Task<IHttpActionResult> GetRunOptions()
        {
            return await ExecuteServiceMethodAsync(() =>
            {
                IReadOnlyList<SyncScheduleEntry> schedules = _syncScheduleService?.GetAllSchedules()
                    ?? new List<SyncScheduleEntry>();
                List<SyncResult> history = _syncResultService?.GetRecentSyncResults(MaxHistoryDays, MaxHistoryCount)
                    ?? new List<SyncResult>();
                IReadOnlyList<SyncRunInfoDto> runs = _runMonitor?.Snapshot() ?? Array.Empty<SyncRunInfoDto>();
                // Stays null, not empty, when the settings service, its settings or the tenant
                // list is missing, and is passed on to the builder as null.
                List<Guid> tenantIds = _coreSettingsService?.GetCoreSettings()?.IntuneTenants?.Select(t => t.Id).ToList();

                SyncRunOptionsDto options = SyncRunOptionsBuilder.Build(
                    schedules,
                    history,
                    runs,
                    entry => _syncScheduleService?.GetNextSyncDate(entry, refresh: false),
                    tenantIds);

                return Task.FromResult<IHttpActionResult>(Ok(options));
            }, "while getting sync run options").ConfigureAwait(continueOnCapturedContext: false);
        }

        [HttpGet]
        [Authorize]
        [AuthorizeLocalGroupMember(VelverenRole.LocalAdmin, VelverenRole.ServiceActionRead, VelverenRole.CoreSettingsRead)]
        [Route("history/export")]
        public async Task<IHttpActionResult> ExportHistory(string format = "json", string mode = "all", int count = 10, string from = null, string to = null)
        {
            return await ExecuteServiceMethodAsync(() =>
            {
                // Checks run in order: format, then mode, then count, then dates. The service
                // check comes last, so bad input gets a 400 even when no result service exists.
                if (!SyncHistoryExportFormats.IsValid(format))
                    return Task.FromResult<IHttpActionResult>(BadRequest("format must be 'json' or 'html'."));

                if (!SyncHistoryExportModes.IsValid(mode))
                    return Task.FromResult<IHttpActionResult>(BadRequest("mode must be 'all', 'last', 'lastN' or 'range'."));

                // Count is checked only for lastN. For the other modes it is passed to the export
                // unchecked.
                bool nModeActive = string.Equals(mode, "lastN", StringComparison.OrdinalIgnoreCase);
                if (nModeActive && (count < 1 || count > MaxHistoryCount))
                    return Task.FromResult<IHttpActionResult>(BadRequest($"count must be between 1 and {MaxHistoryCount}."));
                DateTime? rangeFrom = null;
                DateTime? rangeTo = null;
                if (string.Equals(mode, "range", StringComparison.OrdinalIgnoreCase))
                {
                    // Both bounds must parse, and this is checked only in range mode. In the other
                    // modes, from and to are ignored and the range stays null.
                    if (!TryParseUtc(from, out DateTime fromUtc) || !TryParseUtc(to, out DateTime toUtc))
                        return Task.FromResult<IHttpActionResult>(BadRequest("from and to must be ISO 8601 dates for a range export."));
                    // Equal bounds pass, so a zero-length range is accepted.
                    if (fromUtc > toUtc)
                        return Task.FromResult<IHttpActionResult>(BadRequest("from must be on or before to."));

                    rangeFrom = fromUtc;
                    rangeTo = toUtc;
                }

                if (_syncResultService == null)
                    return Task.FromResult<IHttpActionResult>(NotFound());

                SyncHistoryExport export = _syncResultService.ExportSyncHistory(format, mode, count, rangeFrom, rangeTo);
                return Task.FromResult<IHttpActionResult>(Ok(export));
            }, "while exporting sync history").ConfigureAwait(continueOnCapturedContext: false);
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
                // A null body counts as an empty list of schedules. A missing conflict service
                // means no conflicts are reported.
                List<SyncScheduleConflict> conflicts = _conflictService?.Validate(schedules ?? new List<SyncScheduleEntry>()) ?? new List<SyncScheduleConflict>();
                return Task.FromResult<IHttpActionResult>(Ok(conflicts));
            }, "while validating sync schedules").ConfigureAwait(continueOnCapturedContext: false);
        }

        [HttpGet]
        [Authorize]
        [AuthorizeLocalGroupMember(VelverenRole.LocalAdmin, VelverenRole.ServiceActionRead, VelverenRole.CoreSettingsRead)]
        [Route("timeline")]
        public async Task<IHttpActionResult> GetTimeline(int hours = 168)
        {
            return await ExecuteServiceMethodAsync(() =>
            {
                // The default of 168 hours is one week. Any value outside 1 to 744 gives a 400
                // before the timeline is built.
                if (hours < 1 || hours > MaxTimelineHours)
                    return Task.FromResult<IHttpActionResult>(BadRequest($"hours must be between 1 and {MaxTimelineHours}."));

                SyncScheduleTimeline timeline = _conflictService?.GetTimeline(hours) ?? new SyncScheduleTimeline();
                AttachActiveRuns(timeline);
                return Task.FromResult<IHttpActionResult>(Ok(timeline));
            }, "while getting sync timeline").ConfigureAwait(continueOnCapturedContext: false);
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
                    return Task.FromResult<IHttpActionResult>(BadRequest($"hours must be between 1 and {MaxTimelineHours}."));

                // Builds the timeline from the schedules in the request body rather than the
                // stored ones; a null body counts as empty.
                SyncScheduleTimeline timeline = _conflictService?.GetTimeline(schedules ?? new List<SyncScheduleEntry>(), hours) ?? new SyncScheduleTimeline();
                AttachActiveRuns(timeline);
                return Task.FromResult<IHttpActionResult>(Ok(timeline));
            }, "while getting sync timeline for proposed schedules").ConfigureAwait(continueOnCapturedContext: false);
        }

        private void AttachActiveRuns(SyncScheduleTimeline timeline)
        {
            // Replaces whatever ActiveRuns the timeline held. It takes every run in the snapshot,
            // whatever its state, unlike BuildStatusDto, which filters by state.
            timeline.ActiveRuns = (_runMonitor?.Snapshot() ?? Array.Empty<SyncRunInfoDto>()).ToList();
        }

        internal static bool TryParseUtc(string value, out DateTime utc)
        {
            // AssumeUniversal treats a string without an offset as UTC, and AdjustToUniversal
            // converts an offset time to UTC. For example, 10:00 with +02:00 becomes 08:00 UTC. A
            // null or unparsable value returns false.
            return DateTime.TryParse(value, CultureInfo.InvariantCulture, DateTimeStyles.AdjustToUniversal | DateTimeStyles.AssumeUniversal, out utc);
        }
    }
}
