using System;
using System.Collections.Generic;
using System.Linq;
using AlroRex.Repositories.Interfaces;
using AlroRex.Services.Interfaces;
using PelbeFen;
using TordeNia;
using TordeNia.Telemetry;

namespace AlroRex.Reporting
{
    /// <summary>
    /// Produces the de-identified telemetry projection of sync schedules and sync history.
    /// </summary>
    public static class SyncTelemetryMapper
    {
        /// <summary>Upper bound on history rows per report.</summary>
        public const int MaxHistoryPerReport = 50;

        private const string UnknownCause = "Unknown";

        /// <summary>
        /// Builds one usage row per configured schedule, in service order, skipping null entries.
        /// NextRun/LastRun come from the schedule service.
        /// </summary>
        public static List<ScheduleUsage> MapSchedules(ISyncScheduleService syncScheduleService)
        {
            if (syncScheduleService == null)
            {
                return new List<ScheduleUsage>();
            }

            // Each schedule's date lookups are wrapped so one throwing lookup yields a null date
            // instead of dropping the whole list.
            return syncScheduleService.GetAllSchedules()
                .Where(entry => entry != null)
                .Select(entry => MapSchedule(
                    entry,
                    SafeGet(() => syncScheduleService.GetNextSyncDate(entry, false)),
                    SafeGet(() => syncScheduleService.GetLastSyncDate(entry.Id))))
                .ToList();
        }

        /// <summary>
        /// Projects one schedule entry and its run dates into a usage row.
        /// </summary>
        public static ScheduleUsage MapSchedule(SyncScheduleEntry entry, DateTime? nextRun, DateTime? lastRun)
        {
            if (entry == null)
            {
                throw new ArgumentNullException(nameof(entry));
            }

            // Missing recurrence or scope falls back to defaults so the row is still produced.
            SyncScheduleModel recurrence = entry.Recurrence ?? new SyncScheduleModel();
            SyncScope scope = entry.Scope ?? SyncScope.Full;

            return new ScheduleUsage()
            {
                Id = entry.Id,
                IsLegacyDefault = entry.Id == SyncScheduleEntry.LegacyDefaultId,
                Enabled = entry.Enabled,
                ScheduleType = recurrence.ScheduleType.ToString(),
                HourlyInterval = recurrence.ScheduleType == Enums.SyncScheduleType.Hourly ? recurrence.HourlyInterval : (int?)null,
                Targets = scope.Targets.ToString(),
                Sources = scope.Sources.ToString(),
                TenantCount = scope.IntuneTenantIds?.Count(id => !string.IsNullOrWhiteSpace(id)) ?? 0,
                FullScope = scope.IsFullScope,
                PriorityOnly = scope.PriorityOnly,
                SyncPriority = recurrence.EnableSyncPriority,
                Overlap = entry.OverlapBehavior.ToString(),
                RunMissedOnStartup = entry.RunMissedOnStartup,
                LaunchSupSync = recurrence.LaunchConfigManagerSupSync,
                NextRun = nextRun,
                LastRun = lastRun,
            };
        }

        /// <summary>
        /// Projects one <see cref="SyncResult"/> plus the per-package items of that run into a
        /// de-identified usage row. Items may be null. Failure/warning causes are counted from items only.
        /// </summary>
        public static SyncHistoryUsage MapHistory(SyncResult result, IEnumerable<SyncResultItem> items)
        {
            if (result == null)
            {
                throw new ArgumentNullException(nameof(result));
            }

            List<SyncHistoryTargetUsage> targets = (result.Targets ?? new List<SyncResultTargetSummary>())
                .Where(target => target != null)
                .Select(target => new SyncHistoryTargetUsage()
                {
                    Target = target.Target ?? string.Empty,
                    Candidate = target.CandidatePackages,
                    Processed = target.ProcessedPackages,
                    Published = target.Published,
                    Updated = target.Updated,
                    Failed = target.Failed,
                    Filtered = target.FilteredPackages,
                    Skipped = target.SkippedPackages,
                })
                .ToList();

            // An end before start, as from an unfinished run, gives a negative span that is
            // reported as 0.
            double durationSeconds = (result.EndUtc - result.StartUtc).TotalSeconds;

            return new SyncHistoryUsage()
            {
                RunId = result.Id,
                ScheduleIds = (result.TriggeringSchedules ?? new List<SyncResultSchedule>())
                    .Where(schedule => schedule != null && schedule.Id != Guid.Empty)
                    .Select(schedule => schedule.Id)
                    .Distinct()
                    .ToList(),
                TriggerType = result.TriggerType ?? string.Empty,
                StartUtc = DateTime.SpecifyKind(result.StartUtc, DateTimeKind.Utc),
                EndUtc = DateTime.SpecifyKind(result.EndUtc, DateTimeKind.Utc),
                DurationSeconds = durationSeconds > 0 ? (int)Math.Round(durationSeconds) : 0,
                Succeeded = result.Succeeded,
                HasError = !string.IsNullOrWhiteSpace(result.ErrorMessage),
                Platforms = GetPlatforms(targets, result.Scope?.Targets),
                Sources = result.Scope?.Sources ?? string.Empty,
                TenantCount = CountTenants(result.Scope?.Tenants),
                PriorityOnly = result.Scope?.PriorityOnly ?? false,
                Targets = targets,
                ItemCount = result.ItemCount,
                SucceededCount = targets.Sum(target => target.Published + target.Updated),
                FailedCount = targets.Sum(target => target.Failed),
                FailureCauses = CountCauses(items, Enums.PublishingResult.Failed),
                WarningCauses = CountCauses(items, Enums.PublishingResult.Warning),
            };
        }

        /// <summary>
        /// Projects runs completed between <paramref name="reportedThroughUtc"/> and
        /// <paramref name="nowUtc"/> into history rows (oldest first, at most
        /// <see cref="MaxHistoryPerReport"/>), loading the items of all those runs in one read.
        /// Also reports the end time of the last projected run. A null repository reports no history.
        /// </summary>
        public static List<SyncHistoryUsage> MapHistorySince(ISyncResultRepository repository, DateTime reportedThroughUtc, DateTime nowUtc, out DateTime? newestEndUtc)
        {
            newestEndUtc = null;
            if (repository == null)
            {
                return new List<SyncHistoryUsage>();
            }

            // Oldest-first before Take, so when more than 50 runs are pending the earliest 50 are
            // reported and the rest remain for the next report.
            List<SyncResult> runs = (repository.GetCompletedBetween(reportedThroughUtc, nowUtc) ?? new List<SyncResult>())
                .Where(result => result != null)
                .OrderBy(result => result.EndUtc)
                .Take(MaxHistoryPerReport)
                .ToList();

            if (runs.Count == 0)
            {
                return new List<SyncHistoryUsage>();
            }

            // One read for all selected runs; items are grouped by run id, and a run with no items
            // gets null, which counts as no causes.
            Dictionary<Guid, List<SyncResultItem>> itemsByRun = (repository.GetItems(runs.Select(result => result.Id)) ?? new List<SyncResultItem>())
                .Where(item => item != null)
                .GroupBy(item => item.SyncResultId)
                .ToDictionary(group => group.Key, group => group.ToList());

            // Last element is the newest end time because the list is sorted by EndUtc; callers
            // can use it as the next starting point.
            newestEndUtc = runs[runs.Count - 1].EndUtc;

            return runs
                .Select(result => MapHistory(result, itemsByRun.TryGetValue(result.Id, out List<SyncResultItem> items) ? items : null))
                .ToList();
        }

        /// <summary>
        /// Derives the target platforms that participated: per-target summaries when present,
        /// otherwise the persisted scope Targets flags.
        /// </summary>
        private static List<string> GetPlatforms(List<SyncHistoryTargetUsage> targets, string scopeTargets)
        {
            List<string> platforms = targets
                .Select(target => NormalizePlatform(target.Target))
                .Where(platform => platform != null)
                .ToList();

            // Scope flags are used only when no target summary names a platform.
            if (platforms.Count == 0 && Enum.TryParse(scopeTargets, true, out PublishTargets scopeFlags))
            {
                if (scopeFlags.HasFlag(PublishTargets.Wsus))
                {
                    platforms.Add("WSUS");
                }

                if (scopeFlags.HasFlag(PublishTargets.ConfigMgr))
                {
                    platforms.Add("ConfigMgr");
                }

                // Intune apps (Win32) and Intune updates both map to the single Intune platform.
                if ((scopeFlags & PublishTargets.Intune) != 0)
                {
                    platforms.Add("Intune");
                }
            }

            // Case-insensitive dedupe collapses several summaries for the same platform.
            return platforms.Distinct(StringComparer.OrdinalIgnoreCase).ToList();
        }

        /// <summary>Maps a per-package target string ("Intune Win32") to the usage publish-target vocabulary.</summary>
        private static string NormalizePlatform(string target)
        {
            if (string.IsNullOrWhiteSpace(target))
            {
                return null;
            }

            // First match wins, so a string naming several platforms maps to WSUS before ConfigMgr
            // before Intune.
            if (target.IndexOf("Wsus", StringComparison.OrdinalIgnoreCase) >= 0)
            {
                return "WSUS";
            }

            if (target.IndexOf("ConfigMgr", StringComparison.OrdinalIgnoreCase) >= 0)
            {
                return "ConfigMgr";
            }

            if (target.IndexOf("Intune", StringComparison.OrdinalIgnoreCase) >= 0)
            {
                return "Intune";
            }

            // Unrecognized target: pass through so an unknown value is visible rather than dropped.
            return target;
        }

        /// <summary>Counts the tenants named in the comma-separated scope; "All" or empty counts as 0.</summary>
        private static int CountTenants(string tenants)
        {
            if (string.IsNullOrWhiteSpace(tenants) || string.Equals(tenants, "All", StringComparison.OrdinalIgnoreCase))
            {
                return 0;
            }

            // Empty segments are ignored; e.g. "a,,b, " counts 2.
            return tenants.Split(new[] { ',' }, StringSplitOptions.RemoveEmptyEntries)
                .Count(tenant => !string.IsNullOrWhiteSpace(tenant));
        }

        private static Dictionary<string, int> CountCauses(IEnumerable<SyncResultItem> items, Enums.PublishingResult status)
        {
            if (items == null)
            {
                return new Dictionary<string, int>();
            }

            string statusName = status.ToString();
            return items
                .Where(item => item != null && string.Equals(item.Status, statusName, System.StringComparison.OrdinalIgnoreCase))
                .GroupBy(item => string.IsNullOrWhiteSpace(item.Cause) ? UnknownCause : item.Cause, StringComparer.OrdinalIgnoreCase)
                .ToDictionary(group => group.Key, group => group.Count(), StringComparer.OrdinalIgnoreCase);
        }

        /// <summary>Reads a best-effort date; telemetry must not fail because a single schedule lookup threw.</summary>
        private static DateTime? SafeGet(Func<DateTime?> getter)
        {
            try
            {
                return getter();
            }
            catch
            {
                return null;
            }
        }
    }
}
