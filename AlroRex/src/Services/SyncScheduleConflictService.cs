/*
 * Supplies the schedule conflict detector with the active schedules, a clock, the Intune tenant
 * ids from core settings, and sync durations estimated from recent history (up to 500 results from
 * the last 60 days). Validate checks given entries over the detector's default horizon.
 * GetTimeline clamps the requested range, builds the forward timeline, then adds a lookback window
 * of past runs and typical durations. The history is loaded again on every call, with no caching.
 */
using AlroRex.Reporting;
using AlroRex.Scheduling;
using AlroRex.Services.Interfaces;
using TordeNia;
using TordeNia.Intune;
using System;
using System.Collections.Generic;
using System.Linq;

namespace AlroRex.Services
{
    /// <summary>
    /// Calculates sync schedule conflicts using the active sync schedules and the
    /// actual duration of recent syncs from the history database.
    /// </summary>
    public class SyncScheduleConflictService : ISyncScheduleConflictService
    {
        /// <summary>
        /// HistoryDays and HistoryCount bound the history read, and the timeline limits keep a
        /// requested range between 1 hour and 31 days.
        /// </summary>
        internal const int HistoryDays = 60;
        internal const int HistoryCount = 500;
        internal const int MinTimelineHours = 1;
        internal const int MaxTimelineHours = 24 * 31;

        private readonly ISyncScheduleService _syncScheduleService;
        private readonly ISyncResultService _syncResultService;
        private readonly ICoreSettingsService _coreSettingsService;
        /// <summary>
        /// The clock is injected so the internal constructor can fix "now" and make the output
        /// repeatable.
        /// </summary>
        private readonly Func<DateTime> _now;

        public SyncScheduleConflictService(ISyncScheduleService syncScheduleService, ISyncResultService syncResultService, ICoreSettingsService coreSettingsService = null)
            : this(syncScheduleService, syncResultService, () => DateTime.Now, coreSettingsService)
        {
        }

        internal SyncScheduleConflictService(ISyncScheduleService syncScheduleService, ISyncResultService syncResultService, Func<DateTime> now, ICoreSettingsService coreSettingsService = null)
        {
            // Only the schedule service is required. A null result service gives an empty history,
            // and a null settings service gives a null tenant list.
            _syncScheduleService = syncScheduleService ?? throw new ArgumentNullException(nameof(syncScheduleService));
            _syncResultService = syncResultService;
            _coreSettingsService = coreSettingsService;
            _now = now ?? (() => DateTime.Now);
        }

        public List<SyncScheduleConflict> Validate(IEnumerable<SyncScheduleEntry> entries)
        {
            return SyncScheduleConflictDetector.Detect(entries, _syncScheduleService, LoadDurations(), _now(), SyncScheduleConflictDetector.DefaultHorizon, GetConfiguredIntuneTenantIds());
        }

        public SyncScheduleTimeline GetTimeline(int hours)
        {
            return GetTimeline(_syncScheduleService.GetActiveSchedules(), hours);
        }

        public SyncScheduleTimeline GetTimeline(IEnumerable<SyncScheduleEntry> entries, int hours)
        {
            // For example, hours 0 becomes 1 and hours 1000 becomes 744.
            var rangeHours = Math.Max(MinTimelineHours, Math.Min(MaxTimelineHours, hours));
            // The clock is read once so the forward timeline, the lookback start and the past runs
            // all use the same instant.
            var now = _now();
            // The history is loaded once here and reused for the duration estimates, the past runs
            // and the typical durations.
            var history = LoadHistory();
            var timeline = SyncScheduleConflictDetector.BuildTimeline(entries ?? new List<SyncScheduleEntry>(), _syncScheduleService, SyncScheduleConflictDetector.EstimateDurations(history), now, TimeSpan.FromHours(rangeHours), GetConfiguredIntuneTenantIds());

            timeline.NowLocal = now;
            timeline.FromLocal = now - GetLookback(rangeHours);
            timeline.PastRuns = SyncScheduleConflictDetector.BuildPastRuns(history, timeline.FromLocal, now);
            timeline.TypicalDurationMinutes = SyncScheduleConflictDetector.EstimateTypicalDurations(history, 10);
            return timeline;
        }

        /// <summary>
        /// Span of recorded run history shown before "now": a quarter of the chart
        /// range, at most one day.
        /// </summary>
        internal static TimeSpan GetLookback(int hours)
        {
            // Integer math: hours 1 gives 15 minutes, hours 24 gives 360 minutes, and hours 744
            // gives 11160, which is capped to 1440.
            return TimeSpan.FromMinutes(Math.Min(24 * 60, hours * 60 / 4));
        }

        private Dictionary<Guid, TimeSpan> LoadDurations()
        {
            return SyncScheduleConflictDetector.EstimateDurations(LoadHistory());
        }

        /// <summary>
        /// Tenant ids currently configured for Intune sync.
        /// </summary>
        private IReadOnlyCollection<Guid> GetConfiguredIntuneTenantIds()
        {
            var settings = _coreSettingsService?.GetCoreSettings();
            var tenants = settings?.IntuneTenants;
            // Returns null, not an empty list, when there are no settings or the tenant list is
            // null.
            return tenants == null ? null : tenants.Select(t => t.Id).ToList();
        }

        private List<SyncResult> LoadHistory()
        {
            // A missing result service or a null result falls back to an empty list, so the
            // duration estimates always get a list.
            return _syncResultService?.GetRecentSyncResults(HistoryDays, HistoryCount) ?? new List<SyncResult>();
        }
    }
}
