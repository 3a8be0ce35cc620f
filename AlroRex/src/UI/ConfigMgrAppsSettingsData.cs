/*
 * Holds five on/off options for the ConfigMgr applications settings, all false by default.
 */
namespace AlroRex.UI
{
    public class ConfigMgrAppsSettingsData
    {
        public bool DisableSccmFeature { get; set; }
        public bool CreateSccmApps { get; set; }
        public bool SignDetectionScripts { get; set; }
        public bool SmsProviderConnection { get; set; }
        public bool BaseInstall { get; set; }
    }
}
