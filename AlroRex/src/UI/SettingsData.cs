/*
 * Groups the settings sections into one object; every section is created at construction, so
 * nested properties can be set without null checks.
 */
namespace AlroRex.UI
{
    /// <summary>
    /// The setters allow a section to be replaced, or set to null, after construction.
    /// </summary>
    public class SettingsData
    {
        public GeneralSettingsData General { get; set; } = new GeneralSettingsData();
        public UpdatesSettingsData Updates { get; set; } = new UpdatesSettingsData();
        public ConfigMgrAppsSettingsData ConfigMgrApps { get; set; } = new ConfigMgrAppsSettingsData();
        public IntuneSettingsData Intune { get; set; } = new IntuneSettingsData();
        public IntuneUpdatesSettingsData IntuneUpdates { get; set; } = new IntuneUpdatesSettingsData();
        public AlertsSettingsData Alerts { get; set; } = new AlertsSettingsData();
        public AdvancedSettingsData Advanced { get; set; } = new AdvancedSettingsData();
    }
}
