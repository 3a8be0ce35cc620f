/*
 * Collects per-target package counters for one publish run, tagged with the run's scope and the
 * schedule ids that triggered it. The constructor takes a snapshot of both inputs: a clone of the
 * scope (Full when null) and a read-only copy of the trigger ids (empty when null). A counter
 * object for each of the three targets exists from construction, so ForTarget only looks one up,
 * and RecordCandidatePackages adds to that target's counters.
 */
using TordeNia;
using System;
using System.Collections.Generic;
using System.Linq;

namespace NorviNor.Publishing
{
    /// <summary>
    /// Per-target publish result counters for one run.
    /// </summary>
    public sealed class SyncRunSummary
    {
        /// <summary>
        /// Only Wsus, ConfigMgr and Intune are keys, so ForTarget throws KeyNotFoundException for
        /// any other PublishingTarget value.
        /// </summary>
        private readonly Dictionary<PublishingTarget, SyncTargetRunSummary> _targets =
            new Dictionary<PublishingTarget, SyncTargetRunSummary>
            {
                [PublishingTarget.Wsus] = new SyncTargetRunSummary(PublishingTarget.Wsus),
                [PublishingTarget.ConfigMgr] = new SyncTargetRunSummary(PublishingTarget.ConfigMgr),
                [PublishingTarget.Intune] = new SyncTargetRunSummary(PublishingTarget.Intune)
            };

        public SyncRunSummary(SyncScope scope, IEnumerable<Guid> triggerScheduleIds)
        {
            Scope = scope?.Clone() ?? SyncScope.Full;
            TriggerScheduleIds = (triggerScheduleIds ?? Enumerable.Empty<Guid>()).ToList().AsReadOnly();
        }

        public SyncScope Scope { get; }
        public IReadOnlyList<Guid> TriggerScheduleIds { get; }
        public IReadOnlyDictionary<PublishingTarget, SyncTargetRunSummary> Targets => _targets;

        public SyncTargetRunSummary ForTarget(PublishingTarget target) => _targets[target];

        public void RecordCandidatePackages(PublishingTarget target, int candidateCount, int processedCount)
        {
            var summary = ForTarget(target);
            summary.CandidatePackages += Math.Max(candidateCount, 0);

            // Example: 10 candidates with 7 processed adds 3 to both FilteredPackages and
            // SkippedPackages; if processed exceeds candidates the difference clamps to 0, as
            // negative counts do above and below.
            var filteredOut = Math.Max(candidateCount - processedCount, 0);
            summary.FilteredPackages += filteredOut;
            summary.SkippedPackages += filteredOut;
            summary.ProcessedPackages += Math.Max(processedCount, 0);
        }
    }

    /// <summary>Mutable counters for one publish target.</summary>
    public sealed class SyncTargetRunSummary
    {
        internal SyncTargetRunSummary(PublishingTarget target)
        {
            Target = target;
        }

        public PublishingTarget Target { get; }
        public int CandidatePackages { get; internal set; }
        public int ProcessedPackages { get; internal set; }
        public int Published { get; internal set; }
        public int Updated { get; internal set; }
        public int Failed { get; internal set; }
        public int FilteredPackages { get; internal set; }
        public int SkippedPackages { get; internal set; }
    }
}
