/*
 * Decides, for one sync run, which publishing targets, Intune tenants and maintenance steps apply,
 * and tallies package counts per target. ResolveEffectiveScope turns the requested scope and run
 * switches into the effective scope, which the Should* checks then read; a null or full scope
 * passes every check. SyncRunSummary keeps that resolved scope and the triggering schedule IDs,
 * and holds one counter set for each of the three targets, which RecordCandidatePackages adds to
 * across calls.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using PelbeFen;
using TordeNia;

namespace NorviNor.Publishing
{
    public static class SyncRunScopePolicy
    {
        /// <summary>
        /// The manual-schedule branch is checked first, so it wins over runNow: for example,
        /// manualScheduleRun, multi-schedule on and runNow all true still return a clone of the
        /// requested scope rather than Full.
        /// </summary>
        public static SyncScope ResolveEffectiveScope(SyncScope requestedScope, bool multiScheduleEnabled, bool runNow, bool selectiveSync, bool manualScheduleRun = false)
        {
            // Manual per-schedule trigger: honor the schedule's own scope when multi-schedule
            // mode is on. Selective sync still forces Full, and a schedule with no stored scope
            // still falls through to Full further below.
            if (manualScheduleRun && multiScheduleEnabled && !selectiveSync && requestedScope != null)
                return requestedScope.Clone();

            // A full scan / selective sync / multi-schedule master switch off all demand Full coverage.
            if (!multiScheduleEnabled || runNow || selectiveSync || requestedScope == null)
                return SyncScope.Full;

            return requestedScope.Clone();
        }

        public static bool ShouldProcessTarget(SyncScope scope, PublishingTarget target)
        {
            if (scope == null || scope.IsFullScope)
                return true;

            var targetFlag = ToPublishTargets(target);
            // Targets with no flag mapping are never filtered out by a narrowed scope.
            if (targetFlag == PublishTargets.None)
                return true;

            return (scope.Targets & targetFlag) != PublishTargets.None;
        }

        /// <summary>
        /// Returns true when the given set of publish targets all sit inside scope.
        /// </summary>
        public static bool ShouldProcessTargets(SyncScope scope, PublishTargets targets)
        {
            if (scope == null || scope.IsFullScope)
                return true;

            // An empty targets value (None) passes, since masking with zero always equals zero.
            return (scope.Targets & targets) == targets;
        }

        public static bool ShouldProcessIntuneTenant(SyncScope scope, Guid tenantId)
        {
            if (!ShouldProcessTarget(scope, PublishingTarget.Intune))
                return false;

            // Strings that do not parse as GUIDs are dropped, so a list holding only unparsable
            // IDs behaves like an empty list and lets every tenant through.
            var tenantIds = MaterializeIds(scope?.IntuneTenantIds);
            return tenantIds.Count == 0 || tenantIds.Contains(tenantId);
        }

        public static bool ShouldRunFullScopeMaintenance(SyncScope scope)
        {
            return scope == null || scope.IsFullScope;
        }

        public static bool ShouldTriggerSupSync(SyncScope scope, bool isConfigMgrSupSyncNeeded)
        {
            // Both conditions must hold: the caller must report the sync as needed and the scope
            // must include the Wsus target.
            return isConfigMgrSupSyncNeeded && ShouldProcessTarget(scope, PublishingTarget.Wsus);
        }

        public static bool ShouldRunSccmAutoEnrollment(SyncScope scope)
        {
            // True if either target is in scope; a null or full scope always passes.
            return ShouldProcessTarget(scope, PublishingTarget.Wsus)
                || ShouldProcessTarget(scope, PublishingTarget.ConfigMgr);
        }

        public static bool ShouldClearAllPublishNowFlags(SyncScope scope) => scope == null || scope.IsFullScope;

        /// <summary>
        /// Maps the single-target enum to its flag; unknown values give None, which
        /// ShouldProcessTarget treats as in scope.
        /// </summary>
        private static PublishTargets ToPublishTargets(PublishingTarget target)
        {
            switch (target)
            {
                case PublishingTarget.Wsus:
                    return PublishTargets.Wsus;
                case PublishingTarget.ConfigMgr:
                    return PublishTargets.ConfigMgr;
                case PublishingTarget.Intune:
                    // Default flag mask covers both — per-tenant narrowing is layered on
                    // top via ShouldProcessIntuneTenant.
                    return PublishTargets.Intune;
                default:
                    return PublishTargets.None;
            }
        }

        /// <summary>
        /// Builds a set of parsed tenant GUIDs; null input yields an empty set, and duplicates
        /// collapse.
        /// </summary>
        private static HashSet<Guid> MaterializeIds(IEnumerable<string> ids)
        {
            var ids_set = new HashSet<Guid>();
            if (ids == null)
                return ids_set;

            foreach (var id in ids)
            {
                if (Guid.TryParse(id, out var parsed))
                    ids_set.Add(parsed);
            }

            return ids_set;
        }
    }

    public sealed class SyncRunSummary
    {
        /// <summary>
        /// Seeded with exactly these three keys, so ForTarget's indexer throws KeyNotFoundException
        /// for any other target value.
        /// </summary>
        private readonly Dictionary<PublishingTarget, SyncTargetRunSummary> _targets = new Dictionary<PublishingTarget, SyncTargetRunSummary>
        {
            [PublishingTarget.Wsus] = new SyncTargetRunSummary(PublishingTarget.Wsus),
            [PublishingTarget.ConfigMgr] = new SyncTargetRunSummary(PublishingTarget.ConfigMgr),
            [PublishingTarget.Intune] = new SyncTargetRunSummary(PublishingTarget.Intune)
        };

        public SyncRunSummary(SyncScope scope, IEnumerable<Guid> triggerScheduleIds)
        {
            // A null scope is recorded as SyncScope.Full, matching how the policy checks treat
            // null.
            Scope = scope?.Clone() ?? SyncScope.Full;
            // ToList takes a snapshot, so later changes to the caller's sequence do not reach the
            // summary.
            TriggerScheduleIds = (triggerScheduleIds ?? Enumerable.Empty<Guid>()).ToList().AsReadOnly();
        }

        public SyncScope Scope { get; }

        public IReadOnlyList<Guid> TriggerScheduleIds { get; }

        public IReadOnlyDictionary<PublishingTarget, SyncTargetRunSummary> Targets => _targets;

        public SyncTargetRunSummary ForTarget(PublishingTarget target) => _targets[target];

        /// <summary>
        /// Counts add up across calls; for example, candidates 10 and processed 7 add 10
        /// candidates, 3 to both filtered and skipped, and 7 processed.
        /// </summary>
        public void RecordCandidatePackages(PublishingTarget target, int candidateCount, int processedCount)
        {
            var summary = ForTarget(target);
            summary.CandidatePackages += Math.Max(candidateCount, 0);
            // Clamped at zero, so processed above candidates adds no skips; negative inputs add
            // nothing to candidates or processed.
            var skipped = Math.Max(candidateCount - processedCount, 0);
            summary.FilteredPackages += skipped;
            summary.SkippedPackages += skipped;
            summary.ProcessedPackages += Math.Max(processedCount, 0);
        }
    }

    public sealed class SyncTargetRunSummary
    {
        /// <summary>
        /// Internal, so outside this assembly instances are obtained through SyncRunSummary rather
        /// than built directly.
        /// </summary>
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
