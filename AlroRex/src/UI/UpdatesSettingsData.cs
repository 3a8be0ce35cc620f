/*
 * Holds the update, SQL login and SMS provider options as plain properties; SqlPassword is kept in
 * plain text and nothing here is validated.
 */
using System.Windows.Forms;

namespace AlroRex.UI
{
    public class UpdatesSettingsData
    {
        public bool EnableWsusUpdates { get; set; }
        public bool DisableWsusFeature { get; set; }
        public bool ShowUpdates { get; set; }
        public bool UseSystemAccount { get; set; }
        public string SqlLogin { get; set; }
        public string SqlPassword { get; set; }
        public string SmsProviderName { get; set; }
        public bool CveImport { get; set; }
        public bool ShowWsusOptions { get; set; }
    }
}
