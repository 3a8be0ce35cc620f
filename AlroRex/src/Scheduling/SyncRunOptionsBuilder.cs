using System;
using System.Collections.Generic;
using System.Globalization;
using System.Linq;
using AlroRex.ConfigApi.DTOs;
using AlroRex.Reporting;
using static PelbeFen.Enums;
using TordeNia;

namespace AlroRex.Scheduling
{
    /// <summary>
    /// Pure projection behind GET /api/sync/run-options: which sync run combinations are
    /// chosen (published enabled schedules + Full sync), when each last ran (newest
    /// SyncHistory entry that actually executed that schedule — not the overwritable
    /// per-schedule LastRunUtc), and live IsRunning flags from the SyncRunRegistry snapshot.
    /// Keeping it free of LiteDB / sync-manager state keeps it unit-testable.
    /// </summary>
    public static class SyncRunOptionsBuilder
    {
        /// <summary>Trigger type SyncHistory stamps on a one-off selective ("Publish Now") run, e.g. "Publish Now (WSUS)" / "Publish Now (All)".</summary>
        public const string SelectiveTriggerType = "Publish Now";

        public const string FullSyncRunName = "Full sync";

        /// <param name="schedules">Schedule store entries (only published, Enabled ones are surfaced).</param>
        /// <param name="history">Sync history, any order.</param>
        /// <param name="runs">Registry snapshot.</param>
        /// <param name="nextRun">Resolves a schedule entry's next (local) run, or null when it has none.</param>
        /// <param name="configuredIntuneTenants">Configured Intune tenants, used when building the resource keys.</param>
        public static SyncRunOptionsDto Build(
            IReadOnlyList<SyncScheduleEntry> schedules,
            IEnumerable<SyncResult> history,
            IEnumerable<SyncRunInfoDto> runs,
            Func<SyncScheduleEntry, DateTime?> nextRun,
            IReadOnlyCollection<Guid> configuredIntuneTenants = null)
        {
            // Null inputs are treated as empty and null items are dropped, so a partial store
            // never throws here.
            var entries = (schedules ?? Array.Empty<SyncScheduleEntry>()).Where(s => s != null).ToList();

            // Full sync is the combination that runs every catalog (current scheduled-run
            // shape). A run stamped to schedules (TriggeringSchedules) is a multi-schedule
            // run naming exactly those schedules — NEVER Full sync, even though (pre-runOn
            // fix) it happened to execute the whole catalog. Full sync = runs stamped to
            // no schedule ids: unchecked combos and old runs without the stamp.
            var ordered = (history ?? Enumerable.Empty<SyncResult>()).Where(r => r != null)
                .OrderByDescending(r => r.StartUtc).ToList();
            var runList = (runs ?? Enumerable.Empty<SyncRunInfoDto>()).Where(r => r != null).ToList();
            // Only Active runs affect AnyRunActive, IsRunning and conflicts. Other registry states
            // are ignored.
            var active = runList.Where(r => r.State == SyncRunState.Active).ToList();

            var options = new SyncRunOptionsDto
            {
                AnyRunActive = active.Count > 0,
                LastFullIso = ToIso(ordered.FirstOrDefault(r =>
                    !IsSelective(r) && (r.TriggeringSchedules == null || r.TriggeringSchedules.Count == 0))?.StartUtc),
                LastSelectiveIso = ToIso(ordered.FirstOrDefault(IsSelective)?.StartUtc),
            };

            foreach (var entry in entries)
            {
                // A schedule "ran" only in runs stamped with its id — never from per-run target
                // shape inference (which lumped separate schedules together). Unstamped legacy
                // targeted runs still have selective results (seen above); the per-schedule
                // LastRunUtc stamp is the final fallback for old installs without either.
                var lastRunIso = ToIso(ordered.FirstOrDefault(r =>
                        r.TriggeringSchedules != null && r.TriggeringSchedules.Any(s => s.Id == entry.Id))?.StartUtc
                    ?? entry.LastRunUtc);

                var option = new SyncRunScheduleOptionDto
                {
                    Id = entry.Id,
                    Name = entry.Name,
                    Enabled = entry.Enabled,
                    ScheduleType = entry.Recurrence?.ScheduleType ?? SyncScheduleType.Never,
                    Scope = entry.Scope?.Clone() ?? SyncScope.Full,
                    LastRunIso = lastRunIso,
                    IsRunning = active.Any(r => r.ScheduleIds != null && r.ScheduleIds.Contains(entry.Id)),
                };

                // Never (manual-only) schedules and disabled ones get no next run time. A missing recurrence is
                // treated as recurring, so it is still asked for one.
                if (entry.Enabled && (entry.Recurrence == null || entry.Recurrence.ScheduleType != SyncScheduleType.Never) && nextRun != null)
                {
                    // nextRun already returns local time, so it is formatted without the
                    // UTC-to-local conversion that ToIso applies.
                    try { option.NextRunIso = ToIsoLocal(nextRun(entry)); }
                    catch { option.NextRunIso = null; /* projection only; a bad cron must not break the whole run-options payload */ }
                }

                // Direct-overlap warning: first live run that covers any of this
                // schedule's targets (alias-normalized, same rule the dispatcher
                // force-gates), naming the schedules, plus the overlapping targets —
                // so the operator understands rather than blindly forcing.
                var keys = SyncScheduleConflictDetector.BuildResourceKeys(entry, configuredIntuneTenants);
                // Runs that already include this schedule are skipped. Its own run would always
                // share every key, and IsRunning already reports that case.
                foreach (var run in active.Where(r => r.ScheduleIds == null || !r.ScheduleIds.Contains(entry.Id)))
                {
                    // Only the first overlapping live run is named, so the warning shows one run
                    // name and the targets shared with it.
                    var shared = SyncScheduleConflictDetector.SharedKeys(keys, RunKeys(run, entries, configuredIntuneTenants));
                    if (shared.Count == 0) continue;
                    option.ConflictsWithRunningName = RunName(run);
                    option.SharedTargets = DescribeTargets(shared);
                    break;
                }

                options.Schedules.Add(option);
            }

            return options;
        }

        /// <summary>
        /// Operator-facing names for resource keys: full runs and wsus "maintenance"
        /// both describe as "all targets", the targeted store keys get their catalog
        /// names, everything else (intune:tenant, cm, sup) passes through as-is so the
        /// tooltip degrades to the prior wording rather than dropping entries.
        /// </summary>
        public static List<string> DescribeTargets(IEnumerable<string> keys)
        {
            var result = new List<string>();
            foreach (string key in keys ?? Enumerable.Empty<string>())
            {
                string named = DescribeTarget(key);
                // Names are deduplicated case-insensitively, so several intune:tenant keys all
                // appear as a single "Intune".
                if (named != null && !result.Contains(named, StringComparer.OrdinalIgnoreCase))
                    result.Add(named);
            }
            // A single "all targets" already covers every other entry, so listing the rest
            // alongside it would only add noise. The list collapses to that one name.
            if (result.Contains("all targets")) return new List<string> { "all targets" };
            return result;
        }

        private static string DescribeTarget(string key)
        {
            if (string.IsNullOrEmpty(key)) return null;
            if (key.Equals("maintenance", StringComparison.OrdinalIgnoreCase)) return "all targets";
            if (key.Equals("wsus", StringComparison.OrdinalIgnoreCase)) return "WSUS";
            if (key.Equals("cm", StringComparison.OrdinalIgnoreCase)) return "ConfigMgr";
            if (key.Equals("sup", StringComparison.OrdinalIgnoreCase)) return "the ConfigMgr SUP sync";
            if (key.StartsWith("intune:", StringComparison.OrdinalIgnoreCase)) return "Intune";
            // Unrecognised keys pass through unchanged, so a new target kind still shows up in the
            // tooltip.
            return key;
        }

        /// <summary>
        /// Keys a live run covers: its schedules' targets, or everything for an unnamed
        /// run (a full scheduled sync). Full scope always widens the targeted keys with
        /// the maintenance key (every configured/discovered/matched Intune tenant — the
        /// catalog-sync semantics).
        /// </summary>
        private static IReadOnlyCollection<string> RunKeys(SyncRunInfoDto run, IReadOnlyList<SyncScheduleEntry> entries, IReadOnlyCollection<Guid> configuredIntuneTenants)
        {
            // A run with no schedule ids is treated as a full sync and may touch every target. It
            // gets the full-scope keys, including maintenance.
            if (run.ScheduleIds == null || run.ScheduleIds.Count == 0)
            {
                return SyncScheduleConflictDetector.BuildResourceKeys((SyncScope)null, false, configuredIntuneTenants);
            }

            // Keys from several schedules of one run are merged case-insensitively, so the same
            // target named with different casing is counted once.
            var keys = new SortedSet<string>(StringComparer.OrdinalIgnoreCase);
            foreach (var id in run.ScheduleIds)
            {
                // A schedule id that is no longer in the store is widened to full-scope keys. An
                // unknown run target therefore still counts as overlapping rather than being
                // silently ignored.
                var entry = entries.FirstOrDefault(e => e.Id == id);
                var entryKeys = entry != null
                    ? SyncScheduleConflictDetector.BuildResourceKeys(entry, configuredIntuneTenants)
                    : SyncScheduleConflictDetector.BuildResourceKeys((SyncScope)null, false, configuredIntuneTenants);
                keys.UnionWith(entryKeys);
            }
            return keys;
        }

        /// <summary>
        /// Operator-facing name for a live run's banner & the force-gate overlap message:
        /// the names of the schedules the run targets (multi-schedule runs list them all),
        /// or "Full sync" for any run targeting nothing named — scheduled full syncs AND
        /// legacy/manual runs (scheduleNames absent or null for both).
        /// </summary>
        private static string RunName(SyncRunInfoDto run)
        {
            var names = (run.ScheduleNames ?? new List<string>()).Where(n => !string.IsNullOrWhiteSpace(n)).ToList();
            // Blank names are dropped first. A run whose schedules have no usable names reads as
            // "Full sync".
            return names.Count > 0 ? string.Join(", ", names) : FullSyncRunName;
        }

        private static bool IsSelective(SyncResult result)
        {
            // The trigger type must match exactly, ignoring case only, for a run to count as a
            // one-off publish.
            return string.Equals(result.TriggerType, SelectiveTriggerType, StringComparison.OrdinalIgnoreCase);
        }

        /// <summary>UTC stamp out as local-time ISO ("s"), null when never recorded.</summary>
        private static string ToIso(DateTime? utc)
        {
            // default(DateTime) means the value was never recorded, so it gives null rather than a
            // year-0001 timestamp.
            if (!utc.HasValue || utc.Value == default) return null;
            // The kind is forced to Utc before ToLocalTime. A value read back as Unspecified would
            // otherwise be treated as local and left unshifted.
            return DateTime.SpecifyKind(utc.Value, DateTimeKind.Utc).ToLocalTime().ToString("s", CultureInfo.InvariantCulture);
        }

        /// <summary>Already-local time out as ISO ("s"), null when there is no next run.</summary>
        private static string ToIsoLocal(DateTime? local)
        {
            if (!local.HasValue) return null;
            return local.Value.ToString("s", CultureInfo.InvariantCulture);
        }
    }
}
