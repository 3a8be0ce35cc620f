using System.ComponentModel;

namespace VelbeMex.Model
{
  /// <summary>
  /// The auto-enrol options for ConfigMgr applications. Each name is the settings property that
  /// holds the option.
  /// </summary>
  public enum AutoEnableOptionsConfigMgr
  {
    [Description( "Add the conflicting processes" )]
    AutoEnrollAddProcessForApplications,
    [Description( "Create a log file" )]
    AutoEnrollCreateLogForApplications,
    [Description( "Delete shortcuts" )]
    AutoEnrollDeleteShortcutsForApplications,
    [Description( "Disable the application's own updater" )]
    AutoEnrollDisableUpdaterForApplications,
    [Description( "Close the conflicting processes" )]
    AutoEnrollKillProcessForApplications,
    [Description( "Skip the installation while the application runs" )]
    AutoEnrollSkipInstallForApplications
  }

  /// <summary>
  /// The auto-enrol options for WSUS updates. Each name is the settings property that holds the
  /// option.
  /// </summary>
  public enum AutoEnableWsusOptions
  {
    [Description( "Create a log file" )]
    AutoEnrollCreateLogForUpdates,
    [Description( "Delete shortcuts" )]
    AutoEnrollDeleteShortcutsForUpdates,
    [Description( "Disable the application's own updater" )]
    AutoEnrollDisableUpdaterForUpdates,
    [Description( "Close the conflicting processes" )]
    AutoEnrollKillProcessForUpdates,
    [Description( "Skip the installation while the application runs" )]
    AutoEnrollSkipInstallForUpdates
  }
}
