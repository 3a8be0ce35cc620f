/*
 * Carries the outcome of a configuration check as a status plus an optional message, action link,
 * action label and target. It is built through static factories that fill only the fields each
 * outcome needs.
 */
namespace TordeNia.Configuration
{
    public class ConfigurationResult
    {
        public ConfigurationStatus Status { get; set; }
        public string Message { get; set; }
        public string ActionUrl { get; set; }
        public string ActionLabel { get; set; }
        public ConfigurationTarget Target { get; set; }

        public bool IsConfigured => Status == ConfigurationStatus.Configured;

        public static ConfigurationResult Success()
        {
            return new ConfigurationResult { Status = ConfigurationStatus.Configured };
        }

        /// <summary>
        /// The label depends on the link. With a documentation URL it reads "View Documentation"
        /// and points there; without one it reads "Configure" and ActionUrl stays null.
        /// </summary>
        public static ConfigurationResult ServiceNotConfigured(string message, ConfigurationTarget target = ConfigurationTarget.None, string documentationUrl = null)
        {
            return new ConfigurationResult
            {
                Status = ConfigurationStatus.ServiceNotConfigured,
                Message = message,
                ActionLabel = documentationUrl != null ? "View Documentation" : "Configure",
                ActionUrl = documentationUrl,
                Target = target
            };
        }

        public static ConfigurationResult LicenseRestricted(string message, string upgradeUrl = "https://vendor.example/pricing")
        {
            return new ConfigurationResult
            {
                Status = ConfigurationStatus.LicenseRestricted,
                Message = message,
                ActionUrl = upgradeUrl,
                ActionLabel = "Upgrade License"
            };
        }

        /// <summary>
        /// ActionUrl, ActionLabel and Target are left unset, so an error result offers no action
        /// and Target keeps its default value.
        /// </summary>
        public static ConfigurationResult Error(string message)
        {
            return new ConfigurationResult { Status = ConfigurationStatus.Error, Message = message };
        }
    }
}
