/*
 * Names a settings tab to show, along with an optional reason text and tenant id; the constructor
 * sets all three, and they are read-only afterwards.
 */
using System;

namespace AlroRex.Events
{
    public class NavigateToSettingsTabEvent
    {
        public enum TargetTab
        {
            General,
            Cloud,
            ConfigMgr,
            ConfigMgrOptions,
            Wsus,
            WsusOptions,
            IntuneApps,
            IntuneAppsOptions,
            IntuneUpdates,
            IntuneUpdatesOptions,
            Advanced,
            About,
            SyncTimeline,
        }

        /// <summary>
        /// Reason and tenantId default to null, so a caller can pass only the tab.
        /// </summary>
        public NavigateToSettingsTabEvent(TargetTab target, string reason = null, Guid? tenantId = null)
        {
            Target = target;
            Reason = reason;
            TenantId = tenantId;
        }

        public TargetTab Target { get; }
        public string Reason { get; }
        public Guid? TenantId { get; }
    }
}
