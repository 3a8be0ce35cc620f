using TordeNia;
using System;
using System.Collections.Generic;
using System.Linq;

namespace NorviNor.Publishing
{
    /// <summary>
    /// Represents one scope-filtered Publishing execution request.
    /// </summary>
    public sealed class SyncRunRequest
    {
        /// <summary>
        /// Attempt starts at 1 and CreateRetry adds one per retry, so a first retry already reaches
        /// this value.
        /// </summary>
        public const int MaxAttempts = 2;
        public const int RetryDelayMinutes = 15;

        public SyncRunRequest(SyncScope scope, IReadOnlyList<Guid> triggerScheduleIds, bool runNow, bool isCatchUp)
        {
            // A null scope means a full run, and null trigger ids become an empty list, so
            // consumers never see null here.
            Scope = scope ?? SyncScope.Full;
            TriggerScheduleIds = triggerScheduleIds ?? Array.Empty<Guid>();
            RunNow = runNow;
            IsCatchUp = isCatchUp;
            // Every construction draws a new id, so a retry does not share the id of the request
            // it came from.
            RequestId = Guid.NewGuid();
        }

        public Guid RequestId { get; }
        /// <summary>
        /// Only CreateRetry sets this; for every other request it stays null.
        /// </summary>
        public DateTime? NotBeforeLocal { get; private set; }
        public int Attempt { get; private set; } = 1;
        public SyncScope Scope { get; }
        public IReadOnlyList<Guid> TriggerScheduleIds { get; }
        public bool RunNow { get; }
        public bool IsCatchUp { get; }
        public bool SkipIfOverlapping { get; set; }
        public bool SelectiveSync { get; set; }
        /// <summary>The operator who asked for a manual run (RunNowCommand.RequestedBy); null for the engine's own runs.</summary>
        public string RequestedBy { get; set; }
        /// <summary>The Config API's correlation id of a manual run (RunNowCommand.CorrelationId).</summary>
        public string CorrelationId { get; set; }
        public bool IsManualScheduleRun { get; private set; }
        public PublishPriorityOptions PriorityOptions { get; private set; } = PublishPriorityOptions.Disabled;

        public static SyncRunRequest FullRun(bool runNow) => new SyncRunRequest(SyncScope.Full, Array.Empty<Guid>(), runNow, false);

        /// <summary>
        /// Builds a runner-boundary request for one curated schedule entry. Manual runs always operate
        /// on demand so fresh manual work is not merged with unrelated pending scheduled jobs.
        /// </summary>
        public static SyncRunRequest ManualSchedule(SyncScheduleEntry entry)
        {
            if (entry == null)
            {
                throw new ArgumentNullException(nameof(entry));
            }

            // A null entry scope falls back to Full. SkipIfOverlapping is not copied from the
            // entry, so it stays false for manual runs.
            return new SyncRunRequest(entry.Scope ?? SyncScope.Full, new[] { entry.Id }, runNow: true, isCatchUp: false)
            {
                IsManualScheduleRun = true,
                PriorityOptions = SeverityCvePriorityStrategy.BuildOptions(entry.Recurrence)
            };
        }

        /// <summary>
        /// Resolves the single request queued by an automatic wake. Pending catch-up work outranks the
        /// current wake; otherwise the wake coalesces every currently flagged curated schedule slot.
        /// </summary>
        public static SyncRunRequest Resolve(bool runNow, SyncRunRequest pendingCatchUp, IReadOnlyList<SyncScheduleEntry> dueEntries)
        {
            // A pending catch-up is returned unchanged and this wake's due slots are not folded
            // into it; only runNow overrides it.
            if (pendingCatchUp != null && !runNow)
            {
                return pendingCatchUp;
            }

            if (runNow)
            {
                // runNow ignores both catch-up and due entries and always yields a full-scope
                // request.
                return FullRun(true);
            }

            if (dueEntries == null || dueEntries.Count == 0)
            {
                return FullRun(false);
            }

            // The coalesced request carries the union of all due scopes and every trigger id, but
            // keeps the default SkipIfOverlapping (false) and PriorityOptions (Disabled).
            var union = SyncScope.Union(dueEntries.Select(entry => entry.Scope));
            var triggers = dueEntries.Select(entry => entry.Id).ToList();
            return new SyncRunRequest(union, triggers, false, false);
        }

        /// <summary>
        /// Computes one request per due curated schedule entry for a parallel cycle. When catch-up
        /// requests are pending they are returned as-is, mirroring the serial precedence so missed
        /// windows are not mixed with fresh scheduled work.
        /// </summary>
        public static IReadOnlyList<SyncRunRequest> ResolveParallel(bool runNow, IReadOnlyList<SyncRunRequest> pendingCatchUps, IReadOnlyList<SyncScheduleEntry> dueEntries)
        {
            bool haveCatchUps = pendingCatchUps != null && pendingCatchUps.Count > 0;
            if (haveCatchUps && !runNow)
            {
                // The caller's list instance itself is returned, not a copy.
                return pendingCatchUps;
            }

            if (runNow || dueEntries == null || dueEntries.Count == 0)
            {
                // Resolve with no catch-up yields exactly one full-scope request here, immediate
                // or scheduled.
                return new[] { Resolve(runNow, null, dueEntries) };
            }

            // Each slot is its own request so its overlap behavior and priority settings apply independently.
            return dueEntries.Select(entry => new SyncRunRequest(
                entry.Scope,
                new[] { entry.Id },
                runNow: false,
                isCatchUp: false)
            {
                SkipIfOverlapping = entry.OverlapBehavior == ScheduleOverlapBehavior.Skip,
                PriorityOptions = SeverityCvePriorityStrategy.BuildOptions(entry.Recurrence)
            }).ToList();
        }

        /// <summary>
        /// Serial-mode resolver that does not collapse due slots into one run. Pending catch-up requests
        /// keep precedence (they are already grouped per cycle by CatchUpGroups), then a manual run wins,
        /// otherwise due slots are grouped by policy into requests.
        /// </summary>
        public static IReadOnlyList<SyncRunRequest> ResolveSerial(
            bool runNow,
            IReadOnlyList<SyncRunRequest> pendingCatchUps,
            IReadOnlyList<SyncScheduleEntry> dueEntries)
        {
            // Same precedence as ResolveParallel: pending catch-ups first, unless runNow is set.
            if (!runNow && pendingCatchUps != null && pendingCatchUps.Count > 0)
            {
                return pendingCatchUps;
            }

            if (runNow || dueEntries == null || dueEntries.Count == 0)
            {
                return new[] { Resolve(runNow, null, dueEntries) };
            }

            // Slots whose policy AND recurrence priority config agree run together; differing priority
            // groups run as separate requests.
            return GroupByPolicy(dueEntries, isCatchUp: false);
        }

        /// <summary>
        /// Groups missed schedule slots into policy-uniform catch-up requests.
        /// </summary>
        public static IReadOnlyList<SyncRunRequest> CatchUpGroups(IReadOnlyList<SyncScheduleEntry> missedEntries)
        {
            if (missedEntries == null || missedEntries.Count == 0)
            {
                return Array.Empty<SyncRunRequest>();
            }

            return GroupByPolicy(missedEntries, isCatchUp: true);
        }

        /// <summary>
        /// Groups slots based on their policy AND priority config. Slots that share an overlap
        /// behavior, the priority-only flag <c>AND</c> the same priority configuration run as one request;
        /// differing configs split the batch into separate requests.
        /// </summary>
        private static IReadOnlyList<SyncRunRequest> GroupByPolicy(IReadOnlyList<SyncScheduleEntry> entries, bool isCatchUp)
        {
            // The priority part of the key is a string of the three compared fields, so grouping
            // depends on those values and not on how the options type implements equality. A null
            // scope counts as not priority-only.
            return entries.GroupBy(entry => new
            {
                Priority = Describe(SeverityCvePriorityStrategy.BuildOptions(entry.Recurrence)),
                PriorityOnly = entry.Scope != null && entry.Scope.PriorityOnly,
                entry.OverlapBehavior
            })
                .Select(group => new SyncRunRequest(
                    SyncScope.Union(group.Select(entry => entry.Scope)),
                    group.Select(entry => entry.Id).ToList(),
                    runNow: false,
                    isCatchUp: isCatchUp)
                {
                    // Every member of the group shares the key, so the first entry's recurrence
                    // gives options that agree with the rest on the three keyed fields.
                    SkipIfOverlapping = group.Key.OverlapBehavior == ScheduleOverlapBehavior.Skip,
                    PriorityOptions = SeverityCvePriorityStrategy.BuildOptions(group.First().Recurrence)
                })
                .ToList();
        }

        /// <summary>
        /// A retry keeps scope, triggers, overlap and priority settings but resets RunNow and
        /// IsCatchUp to false and does not carry IsManualScheduleRun or SelectiveSync. Example:
        /// nowLocal 09:50 gives NotBeforeLocal 10:05 and Attempt 2.
        /// </summary>
        public SyncRunRequest CreateRetry(DateTime nowLocal) =>
            new SyncRunRequest(Scope, TriggerScheduleIds, runNow: false, isCatchUp: false)
            {
                SkipIfOverlapping = SkipIfOverlapping,
                Attempt = Attempt + 1,
                NotBeforeLocal = nowLocal.AddMinutes(RetryDelayMinutes),
                PriorityOptions = PriorityOptions
            };

        /// <summary>
        /// Example key: "True|&lt;severity&gt;|3" for enabled options with a minimum CVE count of
        /// 3.
        /// </summary>
        private static string Describe(PublishPriorityOptions o) =>
            $"{o.Enabled}|{o.MinimumSeverity}|{o.MinimumCveCount}";

        /// <summary>
        /// Unlike CatchUpGroups, this returns null on empty input and merges every missed slot into
        /// one request whatever their policies.
        /// </summary>
        public static SyncRunRequest CatchUp(IReadOnlyList<SyncScheduleEntry> missedEntries)
        {
            if (missedEntries == null || missedEntries.Count == 0)
            {
                return null;
            }

            var union = SyncScope.Union(missedEntries.Select(entry => entry.Scope));
            var triggers = missedEntries.Select(entry => entry.Id).ToList();
            return new SyncRunRequest(union, triggers, false, true);
        }
    }
}
