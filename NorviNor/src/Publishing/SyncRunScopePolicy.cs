using TordeNia;
using System;
using System.Collections.Generic;

namespace NorviNor.Publishing
{
    /// <summary>
    /// Central scope interpretation for publish stages. Full scope preserves legacy behavior.
    /// </summary>
    public static class SyncRunScopePolicy
    {
        /// <summary>
        /// Resolves the effective scope for one publish cycle. Manual schedule runs keep the entry's
        /// filter when multiple schedules are enabled; automatic full fallbacks remain full.
        /// </summary>
        public static SyncScope ResolveEffectiveScope(
            SyncScope requestedScope,
            bool multiScheduleEnabled,
            bool runNow,
            bool selectiveSync,
            bool manualScheduleRun = false)
        {
            // This check must come before the runNow check, because manual requests are always
            // built with runNow true and would otherwise collapse to a full scope.
            if (manualScheduleRun && multiScheduleEnabled && !selectiveSync && requestedScope != null)
            {
                // A clone is returned, not the request's own scope instance.
                return requestedScope.Clone();
            }

            // Selective sync always wins.
            if (!multiScheduleEnabled || runNow || selectiveSync || requestedScope == null)
            {
                // This returns the shared Full scope rather than a copy.
                return SyncScope.Full;
            }

            return requestedScope.Clone();
        }

        public static bool ShouldProcessTarget(SyncScope scope, PublishingTarget target)
        {
            if (scope == null || scope.IsFullScope)
            {
                return true;
            }

            var flag = ToPublishTargets(target);
            if (flag == TordeNia.PublishTargets.None)
            {
                // A target with no matching flag is always processed, even under a narrow scope.
                return true;
            }

            // Any single shared flag is enough here, while ShouldProcessTargets requires every
            // flag. Example: a scope of WSUS only gives true for Wsus but false for
            // WSUS|ConfigMgr.
            return (scope.Targets & flag) != TordeNia.PublishTargets.None;
        }

        public static bool ShouldProcessTargets(SyncScope scope, TordeNia.PublishTargets targets)
        {
            if (scope == null || scope.IsFullScope)
            {
                return true;
            }

            return (scope.Targets & targets) == targets;
        }

        /// <summary>
        /// A tenant is processed when the Intune target is in scope and the scope's tenant id set
        /// is empty or contains the tenant.
        /// </summary>
        public static bool ShouldProcessIntuneTenant(SyncScope scope, Guid tenantId)
        {
            if (!ShouldProcessTarget(scope, PublishingTarget.Intune))
            {
                return false;
            }

            // Ids that do not parse are dropped. If none parse, the set is empty and every tenant
            // is allowed.
            var allowed = MaterializeIds(scope?.IntuneTenantIds);
            return allowed.Count == 0 || allowed.Contains(tenantId);
        }

        /// <summary>Full-catalog download/cleanup maintenance must not run for scoped schedule entries.</summary>
        public static bool ShouldRunFullScopeMaintenance(SyncScope scope) =>
            scope == null || scope.IsFullScope;

        /// <summary>
        /// SUP sync runs only when it is needed and WSUS is in scope.
        /// </summary>
        public static bool ShouldTriggerSupSync(SyncScope scope, bool isConfigMgrSupSyncNeeded) =>
            isConfigMgrSupSyncNeeded && ShouldProcessTarget(scope, PublishingTarget.Wsus);

        /// <summary>
        /// ConfigMgr auto-enrollment is part of the ConfigMgr + WSUS publish path,
        /// not the Intune flow.
        /// </summary>
        public static bool ShouldRunSccmAutoEnrollment(SyncScope scope) =>
            ShouldProcessTarget(scope, PublishingTarget.Wsus) || ShouldProcessTarget(scope, PublishingTarget.ConfigMgr);

        /// <summary>
        /// Clearing all publish-now flags is a full-sync operation.
        /// </summary>
        public static bool ShouldClearAllPublishNowFlags(SyncScope scope) =>
            scope == null || scope.IsFullScope;

        private static TordeNia.PublishTargets ToPublishTargets(PublishingTarget target)
        {
            switch (target)
            {
                case PublishingTarget.Wsus:
                    return TordeNia.PublishTargets.WSUS;
                case PublishingTarget.ConfigMgr:
                    return TordeNia.PublishTargets.ConfigMgr;
                case PublishingTarget.Intune:
                    return TordeNia.PublishTargets.Intune;
                default:
                    // Any target other than these three maps to None and so passes every scope
                    // check.
                    return TordeNia.PublishTargets.None;
            }
        }

        private static HashSet<Guid> MaterializeIds(IEnumerable<string> ids)
        {
            var materialized = new HashSet<Guid>();
            if (ids == null)
            {
                return materialized;
            }

            foreach (var id in ids)
            {
                if (Guid.TryParse(id, out var guid))
                {
                    materialized.Add(guid);
                }
            }

            return materialized;
        }
    }
}
