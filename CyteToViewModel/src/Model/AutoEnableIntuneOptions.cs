using System.ComponentModel;

namespace CyteTo.Model
{
    /// <summary>
    /// The Win32 options for the applications that the Intune scan enrols. Each name is the settings property that
    /// holds the option.
    /// </summary>
    public enum AutoEnableIntuneAppOptions
    {
        [Description("Create a log file")]
        AutoEnrollCreateLogWin32ForApplications,
        [Description("Delete shortcuts")]
        AutoEnrollDeleteShortcutsWin32ForApplications,
        [Description("Disable the application's own updater")]
        AutoEnrollDisableUpdaterWin32ForApplications,
        [Description("Close the conflicting processes")]
        AutoEnrollKillProcessWin32ForApplications,
        [Description("Skip the installation while the application runs")]
        AutoEnrollSkipInstallWin32ForApplications
    }

    /// <summary>
    /// The Win32 options for the updates that the Intune scan enrols. Each name is the settings property that holds
    /// the option.
    /// </summary>
    public enum AutoEnableIntuneUpdateOptions
    {
        [Description("Create a log file")]
        AutoEnrollCreateLogWin32ForUpdates,
        [Description("Delete shortcuts")]
        AutoEnrollDeleteShortcutsWin32ForUpdates,
        [Description("Disable the application's own updater")]
        AutoEnrollDisableUpdaterWin32ForUpdates,
        [Description("Close the conflicting processes")]
        AutoEnrollKillProcessWin32ForUpdates,
        [Description("Skip the installation while the application runs")]
        AutoEnrollSkipInstallWin32ForUpdates
    }
}
