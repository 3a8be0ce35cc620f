/*
 * Holds WSUS synchronization and cleanup settings as raw strings, each starting empty rather than
 * null. Only MaxInstallTimeUpdate also has a parsed view.
 */
namespace TordeNia.ConfigMgr
{
    public class CmWsusSyncManagerConfig
    {
        public string SyncSchedule { get; set; } = string.Empty;
        public string SyncRetryInterval { get; set; } = string.Empty;
        public string SyncRetryCount { get; set; } = string.Empty;
        public string UpdatesCleanupAge { get; set; } = string.Empty;
        public string ContentCleanupAgeDays { get; set; } = string.Empty;
        public string FullSyncIntervalDays { get; set; } = string.Empty;
        public string SyncNow { get; set; } = string.Empty;
        public string MaxInstallTimeUpdate { get; set; } = string.Empty;
        public int? MaxInstallTimeUpdateMinutes
        {
            get
            {
                // Uses integer division by 60, so "3600" yields 60, "90" yields 1 and "59" yields
                // 0. Empty, non-numeric, zero or negative text yields null.
                if (int.TryParse(MaxInstallTimeUpdate, out int maxInstallTimeUpdate) && maxInstallTimeUpdate > 0)
                {
                    return maxInstallTimeUpdate / 60;
                }

                return null;
            }
        }
        public string MaxInstallTimeServicePack { get; set; } = string.Empty;
        public string MaxInstallTimeWindows { get; set; } = string.Empty;
        public string SyncExpressFiles { get; set; } = string.Empty;
        public string EnableThirdPartyUpdates { get; set; } = string.Empty;
    }
}
