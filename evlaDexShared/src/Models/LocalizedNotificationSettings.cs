using System.Globalization;

namespace evlaDex.Shared.Models
{
    /// <summary>
    /// The notification texts of one language: one string set per intent (install, uninstall,
    /// update), and whether it is the collection's default language.
    /// </summary>
    public class LocalizedNotificationSettings : Model<LocalizedNotificationSettings>
    {
        public LocalizedNotificationSettings(CultureInfo cultureInfo, bool isDefault)
        {
            Culture = cultureInfo;
            IsDefault = isDefault;
        }

        public LocalizedNotificationSettings(CultureInfo cultureInfo)
        {
            Culture = cultureInfo;
        }

        public CultureInfo Culture { get; private set; }

        public bool IsDefault { get; set; }

        public LocalizedNotificationStrings InstallStrings { get; set; } = new LocalizedNotificationStrings();

        public LocalizedNotificationStrings UninstallStrings { get; set; } = new LocalizedNotificationStrings();

        public LocalizedNotificationStrings UpdateStrings { get; set; } = new LocalizedNotificationStrings();

        /// <summary>
        /// Clones each string set too, so edits to the clone do not reach this instance.
        /// </summary>
        public override LocalizedNotificationSettings Clone()
        {
            return new LocalizedNotificationSettings(Culture, IsDefault)
            {
                InstallStrings = InstallStrings.Clone(),
                UninstallStrings = UninstallStrings.Clone(),
                UpdateStrings = UpdateStrings.Clone()
            };
        }
    }
}
