/*
 * Holds three WSUS maintenance switches as strings, each defaulting to empty rather than null.
 */
namespace TordeNia.ConfigMgr
{
    public class CmWsusConfigurationManagerConfig
    {
        public string CallWsusCleanup { get; set; } = string.Empty;
        public string CallWsusIndexing { get; set; } = string.Empty;
        public string CallWsusDeleteObsoleteUpdates { get; set; } = string.Empty;
    }
}
