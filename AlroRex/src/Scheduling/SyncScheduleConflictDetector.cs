namespace AlroRex.Scheduling
{
    using AlroRex.ConfigApi.DTOs;
    using AlroRex.Reporting;
    using AlroRex.Services.Interfaces;
    using TordeNia;
    using System;
    using System.Collections.Generic;
    using System.Linq;

    /// <summary>
    /// Resource-overlap conflict detection and timeline generation for the unified sync schedule.
    /// A <see cref="SyncScheduleEntry"/>'s targets are a bitmask (<see cref="PublishTargets"/>),
    /// so Server, ConfigMgr, Intune and Supsync are each a distinct, individually addressable
    /// resource. Two enabled entries conflict when their projected run windows overlap and they
    /// share at least one resource key. Intune keys carry the tenant, so entries scoped to
    /// different resolved tenants do not conflict on Intune.
    /// </summary>
    public static class SyncScheduleConflictDetector
    {
        /// <summary>Resource key for the local WSUS server publish surface.</summary>
        public const string WsusKey = "wsus";
        /// <summary>Resource key for the local ConfigMgr site publish surface.</summary>
        public const string ConfigMgrKey = "cm";
        /// <summary>Resource key for the Supsync sub-toggle (only claimed together with WSUS).</summary>
        public const string SupKey = "sup";
        /// <summary>Prefix shared by all Intune-cloud resource keys; see <see cref="IntuneAppsWorkload"/> and <see cref="IntuneUpdatesWorkload"/>.</summary>
        public const string IntuneKeyPrefix = "intune:";
        /// <summary>Intune app workload segment in a resource key (<c>intune:apps:&lt;tenant&gt;</c>).</summary>
        public const string IntuneAppsWorkload = "apps";
        /// <summary>Intune update workload segment in a resource key (<c>intune:updates:&lt;tenant&gt;</c>).</summary>
        public const string IntuneUpdatesWorkload = "updates";
        /// <summary>
        /// "Any tenant" tenant segment, used when an entry targets Intune but no tenant can be
        /// resolved (<c>intune:&lt;workload&gt;:*</c>).
        /// </summary>
        public const string AllTenantsSegment = "*";

        /// <summary>
        /// Resource key for whole-plan sync maintenance. It is claimed by entries with a null or
        /// full scope, and any other entry whose run windows overlap such an entry shares it.
        /// </summary>
        public const string MaintenanceKey = "maintenance";

        /// <summary>
        /// Resource keys for one schedule entry, from its scope and its Supsync setting.
        /// </summary>
        public static IReadOnlyCollection<string> BuildResourceKeys(SyncScheduleEntry entry, IReadOnlyCollection<Guid> configuredIntuneTenants = null)
            => BuildResourceKeys(entry?.Scope, entry?.Recurrence?.LaunchConfigManagerSupSync == true, configuredIntuneTenants);

        /// <summary>
        /// Resource keys implied by a sync scope. A null/full scope produces the full key set
        /// (<see cref="MaintenanceKey"/>, <c>wsus</c>, <c>cm</c> and both Intune wildcard keys,
        /// plus <see cref="SupKey"/> when <paramref name="supSync"/> is set). Otherwise WSUS adds
        /// <c>wsus</c> (and <c>sup</c> when <paramref name="supSync"/> is set), ConfigMgr adds
        /// <c>cm</c>, and Intune adds <c>intune:{workload}:{tenant}</c> keys. With exactly one
        /// resolved tenant only the selected workloads are claimed; otherwise both workloads are
        /// claimed for every selected tenant, or as <c>intune:{workload}:*</c> when no tenant resolves.
        /// </summary>
        public static IReadOnlyCollection<string> BuildResourceKeys(SyncScope scope, bool supSync, IReadOnlyCollection<Guid> configuredIntuneTenants = null)
        {
            // Keys are collected in a case-insensitive sorted set, so duplicates collapse and
            // callers always see them in one stable order.
            SortedSet<string> keys = new SortedSet<string>(StringComparer.OrdinalIgnoreCase);
            // A null or full scope claims everything, including both Intune wildcards, so it
            // conflicts with any entry it overlaps in time.
            if (scope == null || scope.IsFullScope)
            {
                keys.Add(MaintenanceKey);
                keys.Add(WsusKey);
                keys.Add(ConfigMgrKey);
                keys.Add($"{IntuneKeyPrefix}{IntuneAppsWorkload}:{AllTenantsSegment}");
                keys.Add($"{IntuneKeyPrefix}{IntuneUpdatesWorkload}:{AllTenantsSegment}");
                if (supSync)
                {
                    keys.Add(SupKey);
                }
                return keys;
            }

            // Targets is a bitmask, so each flag is tested on its own and a scope can select any
            // combination.
            bool wsusSelected = (scope.Targets & PublishTargets.Wsus) != 0;
            bool configMgrSelected = (scope.Targets & PublishTargets.ConfigMgr) != 0;
            // Either Intune flag counts as selecting Intune; which workloads are claimed is
            // decided further down.
            bool intuneSelected = (scope.Targets & (PublishTargets.IntuneApps | PublishTargets.IntuneUpdates)) != 0;

            if (wsusSelected)
            {
                keys.Add(WsusKey);
                if (supSync)
                {
                    keys.Add(SupKey);
                }
            }
            if (configMgrSelected)
            {
                keys.Add(ConfigMgrKey);
            }
            if (intuneSelected)
            {
                // Tenants come from the scope; when it names none, a single configured tenant is used.
                var selectedIntuneTenants = (scope.IntuneTenantIds ?? new List<string>())
                    .Select(id => Guid.TryParse(id, out Guid parsed) ? parsed : Guid.Empty)
                    .Where(id => id != Guid.Empty)
                    .Distinct()
                    .ToList();
                // The single configured tenant is used only when exactly one exists; with several
                // configured tenants none of them can be assumed, so the claim stays a wildcard.
                if (selectedIntuneTenants.Count == 0 && configuredIntuneTenants != null && configuredIntuneTenants.Count == 1)
                {
                    selectedIntuneTenants = configuredIntuneTenants.ToList();
                }

                // Two or more tenants, or none, keep both workloads claimed. Only a single
                // resolved tenant narrows the claim to the workloads the mask selects.
                bool explicitTenantSelection = selectedIntuneTenants.Count == 1;

                // Only a single resolved tenant narrows the claim to the selected workloads.
                List<string> intuneWorkloadsInScope = explicitTenantSelection
                    ? SelectedIntuneWorkloads(scope.Targets)
                    : new List<string> { IntuneAppsWorkload, IntuneUpdatesWorkload };
                // With no resolvable tenant the entry claims intune:{workload}:*, which intersects
                // every other Intune key in SharedKeys.
                if (selectedIntuneTenants.Count == 0)
                {
                    foreach (string workload in intuneWorkloadsInScope)
                    {
                        keys.Add($"{IntuneKeyPrefix}{workload}:{AllTenantsSegment}");
                    }
                }
                else
                {
                    foreach (Guid tenant in selectedIntuneTenants)
                    {
                        foreach (string workload in intuneWorkloadsInScope)
                        {
                            // The "D" format gives the hyphenated lowercase form, so one tenant
                            // always yields the same key text whichever source it came from.
                            keys.Add($"{IntuneKeyPrefix}{workload}:{tenant:D}");
                        }
                    }
                }
            }
            return keys;
        }

        /// <summary>Individual Intune workload resource-key segments implied by a target mask — one segment per selected workload.</summary>
        private static List<string> SelectedIntuneWorkloads(PublishTargets targets)
        {
            var workloads = new List<string>();
            if ((targets & PublishTargets.IntuneApps) != 0)
            {
                workloads.Add(IntuneAppsWorkload);
            }
            if ((targets & PublishTargets.IntuneUpdates) != 0)
            {
                workloads.Add(IntuneUpdatesWorkload);
            }
            return workloads;
        }

        /// <summary>
        /// Shared resource keys between two key sets. <see cref="MaintenanceKey"/> is shared
        /// whenever either side holds it. Other non-Intune keys are plain set intersection. Intune
        /// keys use wildcard-aware intersection (<see cref="IntuneKeysIntersect"/>); when a wildcard
        /// key from <paramref name="a"/> matches a key from <paramref name="b"/>, the key from
        /// <paramref name="b"/> is reported. The result is sorted.
        /// </summary>
        public static IReadOnlyList<string> SharedKeys(IReadOnlyCollection<string> a, IReadOnlyCollection<string> b)
        {
            SortedSet<string> shared = new SortedSet<string>(StringComparer.OrdinalIgnoreCase);
            // A null or empty set on either side shares nothing, even if the other side holds
            // MaintenanceKey.
            if (a == null || b == null || a.Count == 0 || b.Count == 0)
            {
                return shared.ToList();
            }

            // MaintenanceKey on one side alone is enough to make it shared. Any non-empty key set
            // therefore conflicts with a full-scope entry whenever their windows overlap.
            if (a.Contains(MaintenanceKey, StringComparer.OrdinalIgnoreCase) ||
                b.Contains(MaintenanceKey, StringComparer.OrdinalIgnoreCase))
            {
                shared.Add(MaintenanceKey);
            }

            foreach (string key in a)
            {
                // Maintenance was handled above and must not go through the plain set intersection
                // again.
                if (key.Equals(MaintenanceKey, StringComparison.OrdinalIgnoreCase))
                {
                    continue;
                }

                // Non-Intune keys have no wildcard form, so exact case-insensitive membership is
                // enough.
                if (!IsIntuneKey(key))
                {
                    if (b.Contains(key, StringComparer.OrdinalIgnoreCase))
                    {
                        shared.Add(key);
                    }
                    continue;
                }

                // Intune keys can match through the * tenant, so every Intune key in b is tested,
                // not just equal ones.
                foreach (string otherKey in b.Where(o => IsIntuneKey(o) && IntuneKeysIntersect(key, o)))
                {
                    // When this side is a wildcard, report the other side's key as the shared resource.
                    shared.Add(IsIntuneAllTenantsKey(key) ? otherKey : key);
                }
            }
            return shared.ToList();
        }

        /// <summary>
        /// Recent p90 sync-run duration per schedule entry, used to project how long a run
        /// actually occupies. Per-schedule attribution comes from
        /// <see cref="SyncResult.TriggeringSchedules"/>. Entries with no attributed runs get no
        /// estimate (callers fall back to the default duration).
        /// </summary>
        public static Dictionary<Guid, TimeSpan> EstimateDurations(IEnumerable<SyncResult> history)
        {
            Dictionary<Guid, List<TimeSpan>> runsBySchedule = new Dictionary<Guid, List<TimeSpan>>();
            foreach (SyncResult result in history ?? Enumerable.Empty<SyncResult>())
            {
                // Runs whose end does not follow their start have no usable duration and are left
                // out of the estimate.
                if (result == null || result.EndUtc <= result.StartUtc || result.TriggeringSchedules == null)
                {
                    continue;
                }
                TimeSpan duration = result.EndUtc - result.StartUtc;
                // A run triggered by several schedules counts toward each one's estimate with the
                // full run duration.
                foreach (SyncResultSchedule trigger in result.TriggeringSchedules)
                {
                    if (trigger == null || trigger.Id == Guid.Empty)
                    {
                        continue;
                    }
                    if (!runsBySchedule.TryGetValue(trigger.Id, out List<TimeSpan> list))
                    {
                        list = new List<TimeSpan>();
                        runsBySchedule[trigger.Id] = list;
                    }
                    list.Add(duration);
                }
            }
            // Each list holds at least one sample because it is only created just before an Add,
            // so Percentile never receives an empty list.
            return runsBySchedule.ToDictionary(pair => pair.Key, pair => Percentile(pair.Value, 0.9));
        }
        /// <summary>
        /// Median (p50) of the most recent <paramref name="sampleCount"/> runs per schedule entry,
        /// expressed in whole minutes (at least one). Unlike <see cref="EstimateDurations"/> this
        /// is not a tail estimate, so a single outlier run does not inflate it.
        /// </summary>
        public static Dictionary<Guid, int> EstimateTypicalDurations(IEnumerable<SyncResult> history, int sampleCount = 10)
        {
            Dictionary<Guid, List<SyncResult>> runsBySchedule = new Dictionary<Guid, List<SyncResult>>();
            foreach (SyncResult result in history ?? Enumerable.Empty<SyncResult>())
            {
                // The same filter as EstimateDurations, so both estimates are built from the same
                // runs.
                if (result == null || result.EndUtc <= result.StartUtc || result.TriggeringSchedules == null)
                {
                    continue;
                }
                foreach (SyncResultSchedule trigger in result.TriggeringSchedules)
                {
                    if (trigger == null || trigger.Id == Guid.Empty)
                    {
                        continue;
                    }
                    if (!runsBySchedule.TryGetValue(trigger.Id, out List<SyncResult> list))
                    {
                        list = new List<SyncResult>();
                        runsBySchedule[trigger.Id] = list;
                    }
                    list.Add(result);
                }
            }
            return runsBySchedule.ToDictionary(
                pair => pair.Key,
                pair =>
                {
                    // Only the newest sampleCount runs by start are used, and at least one even if
                    // sampleCount is zero or negative.
                    List<TimeSpan> durations = pair.Value
                        .OrderByDescending(r => r.StartUtc)
                        .Take(Math.Max(1, sampleCount))
                        .Select(r => r.EndUtc - r.StartUtc)
                        .ToList();
                    // Rounding is to whole minutes with a floor of 1. For example, samples of 10,
                    // 12 and 50 minutes give a median of 12, so the 50-minute outlier does not
                    // change it.
                    return Math.Max(1, (int)Math.Round(Percentile(durations, 0.5).TotalMinutes));
                });
        }

        /// <summary>
        /// Past-run bars for the timeline: recorded runs whose window intersects
        /// <c>[fromLocal, toLocal]</c>, attributed to every schedule entry in each run's
        /// <see cref="SyncResult.TriggeringSchedules"/> (not just the first one). Runs
        /// whose recorded end does not follow their start are treated as zero-duration markers.
        /// </summary>
        public static List<SyncScheduleTimelinePastRun> BuildPastRuns(IEnumerable<SyncResult> history, DateTime fromLocal, DateTime toLocal)
        {
            List<SyncScheduleTimelinePastRun> past = new List<SyncScheduleTimelinePastRun>();
            foreach (SyncResult result in history ?? Enumerable.Empty<SyncResult>())
            {
                // A default start means the run was never stamped and cannot be placed on the
                // timeline.
                if (result == null || result.StartUtc == default)
                {
                    continue;
                }
                // Stored times are treated as UTC whatever Kind they carry, then converted to
                // server-local time to match the timeline bounds.
                DateTime startLocal = DateTime.SpecifyKind(result.StartUtc, DateTimeKind.Utc).ToLocalTime();
                DateTime endLocal = result.EndUtc > result.StartUtc
                    ? DateTime.SpecifyKind(result.EndUtc, DateTimeKind.Utc).ToLocalTime()
                    : startLocal; // zero-duration safety: interrupted runs with no recorded end
                // The test is inclusive at both ends, so a run that ends exactly at fromLocal or
                // starts exactly at toLocal is still shown.
                if (endLocal < fromLocal || startLocal > toLocal)
                {
                    continue;
                }
                List<SyncResultSchedule> triggers = (result.TriggeringSchedules ?? new List<SyncResultSchedule>())
                    .Where(s => s != null && s.Id != Guid.Empty)
                    .ToList();
                // Kind is reset to Unspecified so the local times are passed on as wall-clock
                // values and not converted again.
                past.Add(new SyncScheduleTimelinePastRun
                {
                    RunId = result.Id,
                    ScheduleIds = triggers.Select(s => s.Id).ToList(),
                    ScheduleNames = triggers.Select(s => s.Name ?? string.Empty).ToList(),
                    StartLocal = DateTime.SpecifyKind(startLocal, DateTimeKind.Unspecified),
                    EndLocal = DateTime.SpecifyKind(endLocal, DateTimeKind.Unspecified),
                    Succeeded = result.Succeeded,
                    TriggerType = result.TriggerType ?? string.Empty
                });
            }
            return past.OrderBy(r => r.StartLocal).ToList();
        }
        /// <summary>Nearest-rank percentile of a non-empty duration sample.</summary>
        internal static TimeSpan Percentile(List<TimeSpan> values, double percentile)
        {
            // Percentile throws on an empty list because ordered[index] would be out of range;
            // callers must pass at least one sample.
            List<TimeSpan> ordered = values.OrderBy(v => v).ToList();
            // Nearest rank: ceil(p × n) − 1. For example, p90 of 10 samples is index 8, the 9th
            // smallest, and p50 of 3 samples is index 1.
            int index = (int)Math.Ceiling(percentile * ordered.Count) - 1;
            // The clamp keeps the index in range for p ≤ 0 or p ≥ 1.
            index = Math.Max(0, Math.Min(ordered.Count - 1, index));
            return ordered[index];
        }

        /// <summary>
        /// Pairwise conflict detection. Project each enabled entry's occurrences over the
        /// horizon as run windows; two entries conflict when their expected runs run strictly
        /// concurrently AND their resource key sets intersect. Touching windows (one ends
        /// exactly where the other starts) are not an overlap. Each unordered pair yields at
        /// most one <see cref="SyncScheduleConflict"/>.
        /// </summary>
        public static List<SyncScheduleConflict> Detect(
            IEnumerable<SyncScheduleEntry> entries,
            ISyncScheduleService scheduleService,
            IReadOnlyDictionary<Guid, TimeSpan> durations,
            DateTime from,
            TimeSpan horizon,
            IReadOnlyCollection<Guid> configuredIntuneTenants = null)
        {
            List<SyncScheduleConflict> conflicts = new List<SyncScheduleConflict>();
            if (entries == null || scheduleService == null)
            {
                return conflicts;
            }
            // Keys, windows and duration are computed once per entry here, so the pairwise loop
            // below does not rebuild them for every pair.
            List<ScheduleWindows> active = entries
                .Where(IsActive)
                .Select(e => new ScheduleWindows(
                    e,
                    BuildResourceKeys(e, configuredIntuneTenants),
                    BuildWindows(e, scheduleService, durations, from, horizon),
                    (int)Math.Round(ResolveDuration(e, durations).TotalMinutes)))
                .ToList();
            // j starts at i + 1, so each unordered pair is compared once and an entry is never
            // compared with itself.
            for (int i = 0; i < active.Count; i++)
            {
                for (int j = i + 1; j < active.Count; j++)
                {
                    SyncScheduleConflict conflict = Compare(active[i], active[j]);
                    if (conflict != null)
                    {
                        conflicts.Add(conflict);
                    }
                }
            }
            return conflicts;
        }

        /// <summary>
        /// Build the full timeline model: enabled entries' expected run windows plus every
        /// detected conflict, over the horizon starting at <paramref name="from"/>.
        /// </summary>
        public static SyncScheduleTimeline BuildTimeline(
            IEnumerable<SyncScheduleEntry> entries,
            ISyncScheduleService scheduleService,
            IReadOnlyDictionary<Guid, TimeSpan> durations,
            DateTime from,
            TimeSpan horizon,
            IReadOnlyCollection<Guid> configuredIntuneTenants = null)
        {
            SyncScheduleTimeline timeline = new SyncScheduleTimeline { FromLocal = from, ToLocal = from + horizon };
            if (entries == null || scheduleService == null)
            {
                return timeline;
            }
            List<SyncScheduleEntry> active = entries.Where(IsActive).ToList();
            // Detect filters again with IsActive, which has no effect here because the list is
            // already filtered.
            timeline.Conflicts = Detect(active, scheduleService, durations, from, horizon, configuredIntuneTenants);
            // HasConflict is set per entry, not per window, so every run of a conflicted entry is
            // flagged, including runs that do not overlap anything.
            HashSet<Guid> conflictedIds = new HashSet<Guid>(timeline.Conflicts.SelectMany(c => new[] { c.ScheduleIdA, c.ScheduleIdB }));
            foreach (SyncScheduleEntry entry in active)
            {
                List<string> keys = BuildResourceKeys(entry, configuredIntuneTenants).ToList();
                foreach (RunWindow window in BuildWindows(entry, scheduleService, durations, from, horizon))
                {
                    timeline.Runs.Add(new SyncScheduleTimelineRun
                    {
                        ScheduleId = entry.Id,
                        ScheduleName = entry.Name,
                        StartLocal = window.Start,
                        EndLocal = window.End,
                        ResourceKeys = keys,
                        HasConflict = conflictedIds.Contains(entry.Id)
                    });
                }
            }
            // Runs that start at the same time are sorted by name, so the order stays stable
            // between refreshes.
            timeline.Runs = timeline.Runs.OrderBy(r => r.StartLocal).ThenBy(r => r.ScheduleName, StringComparer.OrdinalIgnoreCase).ToList();
            return timeline;
        }

        private static bool IsActive(SyncScheduleEntry entry)
            => entry != null && entry.Enabled && entry.Recurrence != null && entry.Recurrence.ScheduleType != PelbeFen.Enums.SyncScheduleType.Never;

        private static List<RunWindow> BuildWindows(SyncScheduleEntry entry, ISyncScheduleService scheduleService, IReadOnlyDictionary<Guid, TimeSpan> durations, DateTime from, TimeSpan horizon)
        {
            TimeSpan duration = ResolveDuration(entry, durations);
            // Occurrences are sorted here because the sweep in Compare depends on both window
            // lists being ordered by start.
            return scheduleService.GetOccurrences(entry, from, from + horizon)
                .OrderBy(start => start)
                .Select(start => new RunWindow(start, start + duration))
                .ToList();
        }

        private static TimeSpan ResolveDuration(SyncScheduleEntry entry, IReadOnlyDictionary<Guid, TimeSpan> durations)
        {
            // A missing, zero or negative estimate falls back to DefaultRunDuration, so every
            // window has a positive length.
            if (durations != null && durations.TryGetValue(entry.Id, out TimeSpan estimate) && estimate > TimeSpan.Zero)
            {
                return estimate;
            }
            return DefaultRunDuration;
        }

        private static SyncScheduleConflict Compare(ScheduleWindows a, ScheduleWindows b)
        {
            // The key intersection does not depend on time, so it is checked first and pairs that
            // share nothing skip the window sweep.
            IReadOnlyList<string> shared = SharedKeys(a.Keys, b.Keys);
            if (shared.Count == 0)
            {
                return null;
            }
            DateTime? firstStart = null;
            DateTime firstEnd = DateTime.MinValue;
            int overlapCount = 0;
            int j = 0;
            foreach (RunWindow wa in a.Windows)
            {
                // Sweep over two start-ordered lists: b windows that end at or before wa starts
                // are skipped for good. Windows in each list share one duration, so their ends are
                // ordered as well and a later wa cannot overlap them either.
                while (j < b.Windows.Count && b.Windows[j].End <= wa.Start)
                {
                    j++;
                }
                // Scanning stops at the first b window that starts at or after wa ends. Touching
                // windows therefore never count as overlapping.
                for (int i = j; i < b.Windows.Count && b.Windows[i].Start < wa.End; i++)
                {
                    // Kept as a guard for b windows behind the cursor that still end at or before
                    // wa starts.
                    if (b.Windows[i].End <= wa.Start)
                    {
                        continue;
                    }
                    // Each overlapping window pair counts once, so one long a window that spans
                    // two b runs adds 2.
                    overlapCount++;
                    DateTime start = wa.Start > b.Windows[i].Start ? wa.Start : b.Windows[i].Start;
                    // The earliest overlap start is tracked across all pairs. Its end is the
                    // earlier of the two ends, so a 09:00–10:00 window against a 09:30–11:00
                    // window gives 09:30–10:00.
                    if (!firstStart.HasValue || start < firstStart.Value)
                    {
                        firstStart = start;
                        firstEnd = wa.End < b.Windows[i].End ? wa.End : b.Windows[i].End;
                    }
                }
            }
            // Shared keys without any time overlap are not a conflict.
            if (overlapCount == 0)
            {
                return null;
            }
            return new SyncScheduleConflict
            {
                ScheduleIdA = a.Entry.Id,
                ScheduleNameA = a.Entry.Name,
                ScheduleIdB = b.Entry.Id,
                ScheduleNameB = b.Entry.Name,
                SharedResources = shared.ToList(),
                FirstOverlapLocal = firstStart.Value,
                FirstOverlapEndLocal = firstEnd,
                OverlapCount = overlapCount,
                ExpectedDurationMinutesA = a.DurationMinutes,
                ExpectedDurationMinutesB = b.DurationMinutes
            };
        }

        private static bool IsIntuneKey(string key) => key != null && key.StartsWith(IntuneKeyPrefix, StringComparison.OrdinalIgnoreCase);

        /// <summary>
        /// Splits an <c>intune:{workload}:{tenant}</c> key into its workload and tenant segments,
        /// or returns <c>false</c> if the key isn't a well-formed Intune key.
        /// </summary>
        public static bool TryParseIntuneKey(string key, out string workload, out string tenant)
        {
            workload = null;
            tenant = null;
            if (!IsIntuneKey(key))
            {
                return false;
            }
            // Everything after the first colon of the remainder is the tenant, so a tenant segment
            // containing colons stays whole.
            string remainder = key.Substring(IntuneKeyPrefix.Length);
            int separator = remainder.IndexOf(':');
            if (separator < 0)
            {
                return false;
            }
            workload = remainder.Substring(0, separator);
            tenant = remainder.Substring(separator + 1);
            return true;
        }

        /// <summary>True when the key names "every tenant" for its workload segment (<c>intune:{workload}:*</c>).</summary>
        public static bool IsIntuneAllTenantsKey(string key)
            => TryParseIntuneKey(key, out _, out string tenant) && tenant == AllTenantsSegment;

        /// <summary>
        /// Wildcard-aware intersection between two Intune resource keys: keys with the same
        /// workload and tenant (case-insensitive) intersect, and a key whose tenant is the
        /// <c>*</c> wildcard on either side intersects any other Intune key. Keys that cannot be
        /// parsed intersect only when they are equal.
        /// </summary>
        private static bool IntuneKeysIntersect(string a, string b)
        {
            if (!TryParseIntuneKey(a, out string workloadA, out string tenantA) ||
                !TryParseIntuneKey(b, out string workloadB, out string tenantB))
            {
                // A malformed Intune key matches only an identical key, so an unparsable key never
                // acts as a wildcard.
                return a.Equals(b, StringComparison.OrdinalIgnoreCase);
            }
            // A wildcard tenant on either side matches any workload as well, so intune:apps:*
            // intersects intune:updates:<tenant>.
            bool anyTenant = tenantA == AllTenantsSegment || tenantB == AllTenantsSegment;
            bool sameTenant = anyTenant || string.Equals(tenantA, tenantB, StringComparison.OrdinalIgnoreCase);
            bool sameWorkload = anyTenant || string.Equals(workloadA, workloadB, StringComparison.OrdinalIgnoreCase);
            return sameWorkload && sameTenant;
        }

        // ── Types ─────────────────────────────────────────────────────────────

        private sealed class ScheduleWindows
        {
            public ScheduleWindows(SyncScheduleEntry entry, IReadOnlyCollection<string> keys, List<RunWindow> windows, int durationMinutes)
            {
                Entry = entry;
                Keys = keys;
                Windows = windows;
                DurationMinutes = durationMinutes;
            }
            public SyncScheduleEntry Entry { get; }
            public IReadOnlyCollection<string> Keys { get; }
            public List<RunWindow> Windows { get; }
            public int DurationMinutes { get; }
        }

        private readonly struct RunWindow
        {
            public RunWindow(DateTime start, DateTime end)
            {
                Start = start;
                End = end;
            }
            public DateTime Start { get; }
            public DateTime End { get; }
        }

        /// <summary>
        /// Used whenever an entry has no positive duration estimate in the supplied map.
        /// </summary>
        public static readonly TimeSpan DefaultRunDuration = TimeSpan.FromMinutes(60);
        public static readonly TimeSpan DefaultHorizon = TimeSpan.FromDays(35);
    }

    /// <summary>Two enabled schedule entries whose expected runs overlap and share a resource key.</summary>
    public sealed class SyncScheduleConflict
    {
        /// <summary>Id of the first conflicting entry.</summary>
        public Guid ScheduleIdA { get; set; }
        /// <summary>Id of the second conflicting entry.</summary>
        public Guid ScheduleIdB { get; set; }
        /// <summary>Display name of the first conflicting entry.</summary>
        public string ScheduleNameA { get; set; } = string.Empty;
        /// <summary>Display name of the second conflicting entry.</summary>
        public string ScheduleNameB { get; set; } = string.Empty;
        /// <summary>Resource keys the two entries' targets claim in common (sorted).</summary>
        public List<string> SharedResources { get; set; } = new List<string>();
        /// <summary>Local start of the earliest overlap window.</summary>
        public DateTime FirstOverlapLocal { get; set; }
        /// <summary>Local end of that earliest overlap window.</summary>
        public DateTime FirstOverlapEndLocal { get; set; }
        /// <summary>Number of concurrent window pairs in the projection horizon.</summary>
        public int OverlapCount { get; set; }
        /// <summary>Expected duration of entry A used for the projection, in minutes.</summary>
        public int ExpectedDurationMinutesA { get; set; }
        /// <summary>Expected duration of entry B used for the projection, in minutes.</summary>
        public int ExpectedDurationMinutesB { get; set; }
    }

    /// <summary>Timeline model: projected runs, conflicts, past and active runs over a window.</summary>
    public sealed class SyncScheduleTimeline
    {
        /// <summary>Inclusive start of the projection window (local).</summary>
        public DateTime FromLocal { get; set; }
        /// <summary>Exclusive end of the projection window (local).</summary>
        public DateTime ToLocal { get; set; }
        /// <summary>Server "now" (local) for the current-time indicator.</summary>
        public DateTime NowLocal { get; set; }
        /// <summary>Projected recurring-entry run windows, ordered by start.</summary>
        public List<SyncScheduleTimelineRun> Runs { get; set; } = new List<SyncScheduleTimelineRun>();
        /// <summary>Detected resource-overlap conflicts across projected runs.</summary>
        public List<SyncScheduleConflict> Conflicts { get; set; } = new List<SyncScheduleConflict>();
        /// <summary>Recorded runs from history that fall inside the window, ordered by start.</summary>
        public List<SyncScheduleTimelinePastRun> PastRuns { get; set; } = new List<SyncScheduleTimelinePastRun>();
        /// <summary>Runs that are executing right now, reported by the service.</summary>
        public List<SyncRunInfoDto> ActiveRuns { get; set; } = new List<SyncRunInfoDto>();
        /// <summary>
        /// Typical (median of recent runs) run duration per schedule entry, in whole minutes.
        /// Unlike <see cref="SyncScheduleConflictDetector.EstimateDurations"/> (a p90 tail
        /// estimate), this is a median; absent for entries with no attributed history.
        /// </summary>
        public Dictionary<Guid, int> TypicalDurationMinutes { get; set; } = new Dictionary<Guid, int>();
    }

    /// <summary>A recorded (past) run shown on the timeline.</summary>
    public sealed class SyncScheduleTimelinePastRun
    {
        /// <summary>The recorded run's id.</summary>
        public Guid RunId { get; set; }
        /// <summary>All schedule entries that triggered this run.</summary>
        public List<Guid> ScheduleIds { get; set; } = new List<Guid>();
        /// <summary>Display names parallel to <see cref="ScheduleIds"/>.</summary>
        public List<string> ScheduleNames { get; set; } = new List<string>();
        /// <summary>Local run start.</summary>
        public DateTime StartLocal { get; set; }
        /// <summary>Local run end (equal to start when the run never recorded an end).</summary>
        public DateTime EndLocal { get; set; }
        /// <summary>Whether the run succeeded.</summary>
        public bool Succeeded { get; set; }
        /// <summary>Trigger type recorded on the run.</summary>
        public string TriggerType { get; set; } = string.Empty;
    }
}
