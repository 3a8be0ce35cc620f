using System;
using System.ComponentModel;
using System.Linq;
using System.Reflection;

namespace SelvoTo
{
    /// <summary>
    /// Extension methods usable on any enum, such as DeferPolicy.Count.GetDescription().
    /// </summary>
    public static class EnumExtensions
    {
        /// <summary>
        /// Returns the first DescriptionAttribute text of the value's field, or the value's name
        /// when there is none or the lookup fails; callers always get a string back.
        /// </summary>
        public static string GetDescription(this Enum value)
        {
            try
            {
                // For a value with no named member (an undefined number or a combination of
                // flags), ToString yields digits or a comma list, GetField returns null, and the
                // next line throws into the empty catch, so the result falls back to that ToString
                // text.
                FieldInfo fi = value.GetType().GetField(value.ToString());
                // Inherited attributes are not searched. An empty array, not null, comes back when
                // the field has no Description.
                DescriptionAttribute[] attributes = fi.GetCustomAttributes(typeof(DescriptionAttribute), false) as DescriptionAttribute[];
                if (attributes != null && attributes.Any()) {
                    return attributes.First().Description;
                }
            } catch (Exception)
            {
            }
            // Reached for members without a Description (BlockingProcessMgmtPolicy values,
            // FileType.UNSUPPORTED) and after any exception, so BlockingProcessMgmtPolicy.Kill
            // gives "Kill".
            return value.ToString();
        }
    }

    /// <summary>
    /// Shared enum types.
    /// </summary>
    public class ScriptRunnerEnums
    {
        /// <summary>
        /// Filename of notification localization XML file.
        /// </summary>
        public const string LOCALIZATION_FILENAME = "NotificationLocalization.xml";

        /// <summary>
        /// Recommended max runtime - 120 Minutes
        /// </summary>
        public const int VELVEREN_RECOMMENDED_MAX_RUNTIME = 120;

        /// <summary>
        /// Max supported runtime for ConfigMGR - 720 Minutes
        /// </summary>
        public const int CONFIGMGR_MAX_RUNTIME = 720;

        /// <summary>
        /// Default value of installation behavior
        /// </summary>
        public const InstallationBehavior DEFAULT_INSTALLATIONBEHAVIOR = InstallationBehavior.System;

        /// <summary>
        /// Deferral policies
        /// </summary>
        public enum DeferPolicy
        {
            /// <summary>
            /// The user can defer the installation indefinitely
            /// </summary>
            [Description("The user can defer the installation indefinitely")]
            Indefinitely = 0,

            /// <summary>
            /// The user can defer the installation a certain amount of times
            /// </summary>
            [Description("The user can defer the installation a certain amount of times")]
            Count = 1,

            /// <summary>
            /// The user can defer the installation until a predefined date
            /// </summary>
            [Description("The user can defer the installation until a predefined date")]
            Deadline = 2
        }

        /// <summary>
        /// Default action of the deferral policy.
        /// </summary>
        public enum DeferPolicyDefaultAction
        {
            /// <summary>
            /// Snooze - automatically defer installation
            /// </summary>
            [Description("Defer the installation on behalf of the user")]
            Snooze = 0,

            /// <summary>
            /// Close - automatically close app and install immediately
            /// </summary>
            [Description("Close the application and perform the update")]
            CloseAndUpdate = 1
        }

        /// <summary>
        /// Blocking process management policies.
        /// </summary>
        public enum BlockingProcessMgmtPolicy
        {
            /// <summary>
            /// These members carry no Description, so GetDescription shows their bare names.
            /// </summary>
            None = 0,
            Kill = 1,
            Skip = 2,
            Notify = 3
        }

        /// <summary>
        /// Type of engine behavior - Install app or uninstall app.
        /// </summary>
        public enum EngineMode
        {
            /// <summary>
            /// Install /configure app.
            /// </summary>
            [Description ("Application Installation")]
            AppInstallation = 0,

            /// <summary>
            /// Uninstall apps.
            /// </summary>
            [Description("Application Uninstallation")]
            AppUninstallation = 1,

            /// <summary>
            /// Remove hooks from StaleRegistryHook file.
            /// </summary>
            [Description("Clear Stale Registry Hooks")]
            ClearStaledRegistryHooks = 2,

            /// <summary>
            /// Update existing installation.
            /// </summary>
            [Description("Update Installation")]
            UpdateInstallation = 3
        }

        /// <summary>
        /// Notification policy values.
        /// </summary>
        public enum NotificationPolicy
        {
            /// <summary>
            /// User is allowed to defer the installation for a certain amount of time, based on Deferral Policy defined.
            /// </summary>
            [Description("Allow the end user to defer the installation")]
            AllowDefer = 0,

            /// <summary>
            /// Ask to close the app only and install immediately.
            /// </summary>
            [Description("Do not allow the end user to defer the installation")]
            AutoClose = 1
        }

        /// <summary>
        /// Behavior of the toast notification while Focus Assist is active.
        /// </summary>
        public enum FocusAssistPolicy
        {
            /// <summary>
            /// Completely discard the toast notification upon notification when Focus Assist is active.
            /// </summary>
            [Description("Discard the notification")]
            DiscardNotification = 0,
            /// <summary>
            /// Ignores Focus Assist and display the toast notification.
            /// </summary>
            [Description("Always show the notification")]
            ShowNotification = 1,
            /// <summary>
            /// Ask the user only if the Deferral Policy reaches its limit, otherwise ignore and install silently on the background.
            /// </summary>
            [Description("Show the notification if the deferral policy is reached")]
            ShowIfLastChance = 2
        }

        /// <summary>
        /// Defines different behavior on installing app:
        /// User: Install app as User
        /// System: Install app as system.
        /// Any: Try as system except device is azureAD device (defaults to user if resource is user)
        /// </summary>
        public enum InstallationBehavior
        {
            /// <summary>
            /// The Description texts below are what GetDescription returns for display, so changing
            /// them changes user-visible wording.
            /// </summary>
            [Description("Install for user")]
            User = 0,
            [Description("Install for system")]
            System = 1,
            /// <summary>
            /// Any is the only member whose choice depends on the target resource;
            /// DEFAULT_INSTALLATIONBEHAVIOR is System, not Any.
            /// </summary>
            [Description("Install for system if resource is device; otherwise install for user")]
            Any = 2
        }

        /// <summary>
        /// SQL search targets
        /// </summary>
        public enum SQLSearchTargets
        {
            /// <summary>
            /// Target 32bit table.
            /// </summary>
            [Description("32bit table")]
            Target32Bit = 0,
            /// <summary>
            /// Target 64bit table.
            /// </summary>
            [Description("64bit table")]
            Target64Bit = 1,
            /// <summary>
            /// Target default machine table.
            /// </summary>
            [Description("Default table")]
            TargetDefault = 2
        }

        /// <summary>
        /// Filetype
        /// </summary>
        public enum FileType
        {
            /// <summary>
            /// Each Description holds the extension with its leading dot, so GetDescription gives
            /// ".msi" for MSI, in the same form as Path.GetExtension returns.
            /// </summary>
            [Description(".exe")]
            EXE = 0,
            [Description(".msi")]
            MSI = 1,
            [Description(".msp")]
            MSP = 2,
            [Description(".zip")]
            ZIP = 3,
            [Description(".ps1")]
            PS1 = 4,
            [Description(".vbs")]
            VBS = 5,
            [Description(".cmd")]
            CMD = 6,
            [Description(".bat")]
            BAT = 7,
            /// <summary>
            /// No Description here, so GetDescription returns "UNSUPPORTED" rather than an
            /// extension; any comparison against an extension text never matches this member.
            /// </summary>
            UNSUPPORTED = 8
        }

        /// <summary>
        /// PSADT content version
        /// </summary>
        public enum PsadtContentVersion
        {
            /// <summary>
            /// No Active PSADT content
            /// </summary>
            None = 0,
            /// <summary>
            /// PSADT 3 format
            /// </summary>
            PsadtV3 = 1,
            /// <summary>
            /// PSADT 4 format
            /// </summary>
            PsadtV4 = 2
        }
    }
}
