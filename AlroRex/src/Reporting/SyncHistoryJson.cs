/*
 * Holds reporting constants: a 500-item export cap, per-sync versus daily report modes, and fixed
 * target labels for sync result items.
 */
namespace AlroRex.Reporting
{
    public static class SyncHistoryExportLimits
    {
        public const int MaxCount = 500;
    }

    public enum SyncReportMode
    {
        PerSync,
        Daily
    }

    public static class SyncResultItemTargets
    {
        public const string Wsus = "WSUS";
        public const string ConfigMgr = "ConfigMgr";
        public const string Intune = "Intune";
        public const string Other = "Other";
    }
}
