using System;
using System.Windows;
using System.Windows.Controls;
using System.ComponentModel;

namespace CalteVan.ViewModel.ProductTree
{
    /// <summary>
    /// Filter options for the Enabled column.
    /// </summary>
    public enum EnabledFilterOption
    {
        /// <summary>
        /// ShowAll is 0, the default for the enum, so an unset filter shows every row. Description
        /// holds the label shown in the UI.
        /// </summary>
        [Description("Show All")]
        ShowAll = 0,
        [Description("Enabled Only")]
        EnabledOnly = 1,
        [Description("Disabled Only")]
        DisabledOnly = 2
    }

    /// <summary>
    /// Filter options for the Paused column.
    /// </summary>
    public enum PausedFilterOption
    {
        /// <summary>
        /// ShowAll is 0, so the default filter hides nothing. The other values are explicit so that
        /// their numbers stay stable.
        /// </summary>
        [Description("Show All")]
        ShowAll = 0,
        [Description("Paused Only")]
        PausedOnly = 1,
        [Description("Not Paused")]
        NotPausedOnly = 2
    }

    /// <summary>
    /// Filter options for the Capability column.
    /// </summary>
    public enum CapabilityFilterOption
    {
        /// <summary>
        /// UpdateAndInstall is a separate value (3), not a combination of 1 and 2, so filter on it
        /// directly.
        /// </summary>
        [Description("Show All")]
        ShowAll = 0,
        [Description("Update Only")]
        UpdateOnly = 1,
        [Description("Install Only")]
        InstallOnly = 2,
        [Description("Update and Install")]
        UpdateAndInstall = 3
    }

    /// <summary>
    /// Filter options for the Installer Type column.
    /// </summary>
    public enum InstallerTypeFilterOption
    {
        /// <summary>
        /// Installer values are explicit, so adding a type must not reuse 1 to 3.
        /// </summary>
        [Description("Show All")]
        ShowAll = 0,
        [Description("MSI")]
        Msi = 1,
        [Description("EXE")]
        Exe = 2,
        [Description("MSP (Patch)")]
        Msp = 3
    }
}
