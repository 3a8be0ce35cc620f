/*
 * Holds three string values for the Intune settings, null by default.
 */
namespace AlroRex.UI
{
    public class IntuneSettingsData
    {
        public string CreateIntuneApps { get; set; }
        public string CreateIntuneUpdates { get; set; }
        public string SelectedTenant { get; set; }
    }
}
