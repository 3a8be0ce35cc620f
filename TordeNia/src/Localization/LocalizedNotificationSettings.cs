using evlaDex.Shared.Models;
using System;
using System.Globalization;
using PelbeFen;
using SelvoTo;
using Enums = evlaDex.Shared.Enums.ScriptRunnerEnums;

namespace TordeNia.Localization
{
    /// <summary>
    ///  Represents the notification strings to use for a given language.
    /// </summary>
    public class LocalizedNotificationSettings : Model<LocalizedNotificationSettings>
    {
        // Constants
        /// <summary>
        /// Business data for escaped variable for the organization name field
        /// </summary>
        public const string ORGANIZATION_NAME = "%OrganizationName%";

        /// <summary>
        /// Business data for escaped variable for the product name field
        /// </summary>
        public const string PRODUCT_NAME = "%ProductName%";

        /// <summary>
        /// Business data for escaped variable for the deferral counts field
        /// </summary>
        public const string DEFERRAL_COUNT = "%DeferralCount%";

        /// <summary>
        /// Business data for escaped variable for the deferral dates field
        /// </summary>
        public const string DEFERRAL_DATE = "%DeferralDate%";

        /// <summary>
        /// Constructor used by repository class to create new instances of the settings
        /// </summary>
        /// <param name="cultureInfo">Culture to represent.</param>
        /// <param name="isDefault">TRUE if this group of settings should be considered default settings.</param>
        public LocalizedNotificationSettings(CultureInfo cultureInfo, bool isDefault)
        {
            Culture = cultureInfo;
            IsDefault = isDefault;
        }

        /// <summary>
        /// Constructor used by form (consumer) to create new instance
        /// </summary>
        /// <param name="cultureInfo">Culture to represent.</param>
        public LocalizedNotificationSettings(CultureInfo cultureInfo)
        {
            Culture = cultureInfo;
        }

        #region Properties

        public CultureInfo Culture { get; private set; }

        public bool IsDefault { get; set; }

        public LocalizedNotificationStrings InstallStrings { get; set; } = new LocalizedNotificationStrings();

        public LocalizedNotificationStrings UninstallStrings { get; set; } = new LocalizedNotificationStrings();

        public LocalizedNotificationStrings UpdateStrings { get; set; } = new LocalizedNotificationStrings();

        #endregion Properties

        public override LocalizedNotificationSettings Clone()
        {
            // Builds a new CultureInfo from the name instead of sharing the instance, and clones
            // each string set through its own Clone.
            var cloned = new LocalizedNotificationSettings(new CultureInfo(Culture.Name), IsDefault)
            {
                InstallStrings = InstallStrings.Clone(),
                UninstallStrings = UninstallStrings.Clone(),
                UpdateStrings = UpdateStrings.Clone()
            };

            return cloned;
        }

        public LocalizedNotificationStrings GetStringSet(Enums.NotificationIntent intent)
        {
            switch (intent)
            {
                case Enums.NotificationIntent.Install:
                    return InstallStrings;

                case Enums.NotificationIntent.Uninstall:
                    return UninstallStrings;

                case Enums.NotificationIntent.Update:
                    return UpdateStrings;

                default:
                    // Any intent other than the three handled throws ArgumentOutOfRangeException.
                    // IsEmpty below follows the same rule.
                    throw new ArgumentOutOfRangeException("intent");
            }
        }

        public bool IsEmpty(Enums.NotificationIntent intent)
        {
            switch (intent)
            {
                case Enums.NotificationIntent.Install:
                    return InstallStrings.IsEmpty;

                case Enums.NotificationIntent.Uninstall:
                    return UninstallStrings.IsEmpty;

                case Enums.NotificationIntent.Update:
                    return UpdateStrings.IsEmpty;

                default:
                    throw new ArgumentOutOfRangeException("intent");
            }
        }

        /// <summary>
        /// True only when all three intents are configured.
        /// </summary>
        public bool IsProperlyConfigured()
        {
            return InstallStrings.IsProperlyConfigured &&
                   UninstallStrings.IsProperlyConfigured &&
                   UpdateStrings.IsProperlyConfigured;
        }

        public override string ToString()
        {
            // Appends " (Default)" to the culture display name for the default set.
            return Culture.DisplayName + (IsDefault ? " (Default)" : string.Empty);
        }

        // Equality operators
        public static bool operator ==(LocalizedNotificationSettings obj1, LocalizedNotificationSettings obj2)
        {
            if (ReferenceEquals(obj1, null) && ReferenceEquals(obj2, null))
                return true;

            if (ReferenceEquals(obj1, null) || ReferenceEquals(obj2, null))
                return false;

            // Equality uses only the culture name and IsDefault. The notification texts are
            // ignored, so two sets with different strings for the same culture compare equal.
            var culture1 = obj1.Culture.Name ?? "";
            var culture2 = obj2.Culture.Name ?? "";
            return  culture1 == culture2 &&
                    obj1.IsDefault == obj2.IsDefault;
        }

        public static bool operator !=(LocalizedNotificationSettings obj1, LocalizedNotificationSettings obj2)
        {
            return !(obj1 == obj2);
        }

        public override bool Equals(object obj)
        {
            if (obj == null)
            {
                return false;
            }

            var other = obj as LocalizedNotificationSettings;
            if (ReferenceEquals(other, null))
            {
                return false;
            }

            return this == other;
        }

        public override int GetHashCode()
        {
            return string.Format("{0}{1}{2}{3}{4}",
                Culture.Name,
                            InstallStrings,
                            IsDefault,
                            UninstallStrings,
                            UpdateStrings).GetHashCode();
        }
    }
}
