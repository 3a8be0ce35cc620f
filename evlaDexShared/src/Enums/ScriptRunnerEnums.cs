/*
 * Groups the script runner's shared constants and option enums as nested members of one class.
 * Callers reach them as ScriptRunnerEnums.DeferPolicy and so on. Many members carry a
 * DescriptionAttribute, which EnumExtensions.GetDescription returns in place of the member name.
 * Members without one fall back to their identifier.
 */
using System.ComponentModel;

namespace evlaDex.Shared.Enums {
    /// <summary>
    /// An ordinary class rather than a static one, so it can be instantiated even though it only
    /// holds constants and nested types.
    /// </summary>
    public class ScriptRunnerEnums {
        /// <summary>
        /// CONFIGMGR_MAX_RUNTIME is six times VELVEREN_RECOMMENDED_MAX_RUNTIME; both are
        /// compile-time constants, so changing them requires recompiling every assembly that reads
        /// them.
        /// </summary>
        public const int CONFIGMGR_MAX_RUNTIME = 720;
        /// <summary>
        /// An enum-typed const is allowed because enum values are compile-time constants, and it
        /// may name the nested InstallationBehavior declared further down.
        /// </summary>
        public const InstallationBehavior DEFAULT_INSTALLATIONBEHAVIOR = InstallationBehavior.System;
        public const string LOCALIZATION_FILENAME = "NotificationLocalization.xml";
        public const int VELVEREN_RECOMMENDED_MAX_RUNTIME = 120;

        public enum BlockingProcessMgmtPolicy {
            None, Kill, Skip, Notify,
        }

        public enum DeferPolicy {
            [Description("The user can defer the installation indefinitely")]
            Indefinitely, [Description("The user can defer the installation a certain amount of times")]
            Count, [Description("The user can defer the installation until a predefined date")]
            Deadline,
        }

        public enum DeferPolicyDefaultAction {
            [Description("Defer the installation on behalf of the user")]
            Snooze, [Description("Close the application and perform the update")]
            CloseAndUpdate,
        }

        /// <summary>
        /// GetDescription gives readable labels for the first four modes, but Notification has no
        /// attribute and comes back as "Notification".
        /// </summary>
        public enum EngineMode {
            [Description("Application Installation")]
            AppInstallation, [Description("Application Uninstallation")]
            AppUninstallation, [Description("Clear Stale Registry Hooks")]
            ClearStaledRegistryHooks, [Description("Update Installation")]
            UpdateInstallation,
            Notification
        }

        /// <summary>
        /// Descriptions hold the extension with its leading dot, so GetDescription(FileType.MSI)
        /// returns ".msi". UNSUPPORTED has no attribute and returns its own name.
        /// </summary>
        public enum FileType {
            [Description(".exe")]
            EXE,
            [Description(".msi")]
            MSI,
            [Description(".msp")]
            MSP,
            [Description(".zip")]
            ZIP,
            [Description(".ps1")]
            PS1,
            [Description(".vbs")]
            VBS,
            [Description(".cmd")]
            CMD,
            [Description(".bat")]
            BAT,
            UNSUPPORTED
        }

        public enum FocusAssistPolicy {
            [Description("Discard the notification")]
            DiscardNotification,
            [Description("Always show the notification")]
            ShowNotification,
            [Description("Show the notification if the deferral policy is reached")]
            ShowIfLastChance
        }

        /// <summary>
        /// Hidden and Graphic have no Description, so GetDescription returns "Hidden" and "Graphic"
        /// for them, unlike the first three members.
        /// </summary>
        public enum InstallationBehavior {
            [Description("Install for user")]
            User,
            [Description("Install for system")]
            System,
            [Description("Install for system if resource is device; otherwise install for user")]
            Any,
            Hidden,
            Graphic,
        }

        /// <summary>
        /// No member has a Description, so ToString and GetDescription both return the identifier
        /// exactly as spelled. Renaming a member therefore changes that text.
        /// </summary>
        public enum LocalizableString {
            header_install, maintext_install, deferralpolicycount_install, deferalpolicydate_install,
            defaultactiondefer_install,
            defaultactionproceed_install, header_uninstall, maintext_uninstall, deferralpolicycount_uninstall,
            deferalpolicydate_uninstall, defaultactiondefer_uninstall, defaultactionproceed_uninstall,
            header_update, maintext_update, deferralpolicycount_update, deferalpolicydate_update,
            defaultactiondefer_update,
            defaultactionproceed_update, allconflictingapps, closeandinstall, closeanduninstall,
            closeandupdate, snoozeinstall,
            snoozeuninstall, snoozeupdate, day, days, hour, hours, minute, minutes, second, seconds,
        }

        public enum NotificationIntent {
            [Description("Install")]
            Install,
            [Description("Uninstall")]
            Uninstall,
            [Description("Update")]
            Update,
        }

        public enum NotificationPolicy {
            [Description("Allow the end user to defer the installation")]
            AllowDefer,
            [Description("Do not allow the end user to defer the installation")]
            AutoClose,
        }

        /// <summary>
        /// Explicit numbers keep casts and stored integers stable if members are reordered. None is
        /// 0, which is also the value of an uninitialised field of this type.
        /// </summary>
        public enum PsadtContentVersion {
            None = 0,
            PsadtV3 = 1,
            PsadtV4 = 2,
        }

        /// <summary>
        /// Each target maps to a readable table label through its Description.
        /// </summary>
        public enum SQLSearchTargets {
            [Description("32bit table")]
            Target32Bit,
            [Description("64bit table")]
            Target64Bit,
            [Description("Default table")]
            TargetDefault,
        }
    }
}
