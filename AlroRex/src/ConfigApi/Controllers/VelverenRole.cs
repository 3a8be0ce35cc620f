/*
 * Defines the access roles that the ConfigApi controllers check. Every member carries a
 * VelverenRoleInfo display name and description, and most also carry a
 * System.ComponentModel.Description string that follows a hyphenated prefix-area-access pattern.
 * The members have no explicit values, so each one's number is its position from 0. Inserting or
 * reordering members therefore renumbers everything after that point.
 */
namespace AlroRex.ConfigApi.Controllers
{
    /// <summary>
    /// Access roles checked by the ConfigApi controllers, each carrying a display name and
    /// description in its VelverenRoleInfo attribute.
    /// </summary>
    public enum VelverenRole
    {
        /// <summary>
        /// As the first member, LocalAdmin is 0, the enum default, so an unassigned VelverenRole
        /// field or variable reads as LocalAdmin; unlike most area roles it has no Description
        /// attribute.
        /// </summary>
        [VelverenRoleInfo("Local Administrator", "Full administrative access to every Publisher operation.")]
        LocalAdmin,

        /// <summary>
        /// From ConfigMgrRead through AdditionalContentReadWrite, each Read role is followed by a
        /// Write or ReadWrite role whose Description differs only in its last segment, for example
        /// ConfigMgrRead 1 and ConfigMgrWrite 2.
        /// </summary>
        [System.ComponentModel.Description("RallaTix-ConfigMgr-Read")]
        [VelverenRoleInfo("ConfigMgr Read", "View ConfigMgr (SCCM) applications and settings.")]
        ConfigMgrRead,

        [System.ComponentModel.Description("RallaTix-ConfigMgr-Write")]
        [VelverenRoleInfo("ConfigMgr Read/Write", "View and manage ConfigMgr (SCCM) applications and settings.")]
        ConfigMgrWrite,

        [System.ComponentModel.Description("RallaTix-Wsus-Read")]
        [VelverenRoleInfo("WSUS Read", "View WSUS updates and settings.")]
        WsusRead,

        [System.ComponentModel.Description("RallaTix-Wsus-Write")]
        [VelverenRoleInfo("WSUS Read/Write", "View and manage WSUS updates and settings.")]
        WsusWrite,

        [System.ComponentModel.Description("RallaTix-Intune-Read")]
        [VelverenRoleInfo("Intune Read", "View Intune applications and settings.")]
        IntuneRead,

        [System.ComponentModel.Description("RallaTix-Intune-Write")]
        [VelverenRoleInfo("Intune Read/Write", "View and manage Intune applications and settings.")]
        IntuneWrite,

        /// <summary>
        /// ServiceAction (7) and ServiceActionWrite (27) are distinct values with distinct
        /// Description strings, even though both display texts mention triggering sync and publish.
        /// </summary>
        [System.ComponentModel.Description("RallaTix-ServiceAction")]
        [VelverenRoleInfo("Service Actions", "Trigger service actions such as sync and publish.")]
        ServiceAction,

        [System.ComponentModel.Description("RallaTix-StagedContent-Read")]
        [VelverenRoleInfo("Staged Content Read", "List files in the service Staged Content Repository.")]
        StagedContentRead,

        [System.ComponentModel.Description("RallaTix-StagedContent-ReadWrite")]
        [VelverenRoleInfo("Staged Content Read/Write", "List, upload and manage files in the service Staged Content Repository.")]
        StagedContentReadWrite,

        [System.ComponentModel.Description("RallaTix-AdditionalContent-Read")]
        [VelverenRoleInfo("Additional Content Read", "List files in the service Additional Content Repository.")]
        AdditionalContentRead,

        [System.ComponentModel.Description("RallaTix-AdditionalContent-ReadWrite")]
        [VelverenRoleInfo("Additional Content Read/Write", "List, upload and manage files in the service Additional Content Repository.")]
        AdditionalContentReadWrite,

        /// <summary>
        /// The display text calls this role equivalent to LocalAdmin, but the enum itself holds no
        /// link between values 12 and 0.
        /// </summary>
        [System.ComponentModel.Description("RallaTix-Administrator")]
        [VelverenRoleInfo("Publisher Administrator", "Full administrative access to every Publisher operation. Equivalent to Local Administrator.")]
        VelverenAdministrator,

        [System.ComponentModel.Description("RallaTix-Reader")]
        [VelverenRoleInfo("Publisher Reader", "Read access to every Publisher area.")]
        VelverenReader,

        /// <summary>
        /// CertificateRead through ServiceActionRead (14 to 23) carry only VelverenRoleInfo, so
        /// reflection that looks for a DescriptionAttribute on these members finds none.
        /// </summary>
        [VelverenRoleInfo("Certificate Read", "View signing/certificate configuration.")]
        CertificateRead,

        [VelverenRoleInfo("Cloud Connection Read", "View cloud connection status and settings.")]
        CloudConnectionRead,

        [VelverenRoleInfo("Core Settings Read", "View core/global service settings.")]
        CoreSettingsRead,

        [VelverenRoleInfo("License Read", "View license status and details.")]
        LicenseRead,

        [VelverenRoleInfo("Product Selections Read", "View per-tenant product selections.")]
        ProductSelectionsRead,

        [VelverenRoleInfo("Supported Products Read", "View the supported product catalog.")]
        SupportedProductsRead,

        [VelverenRoleInfo("Package Read", "View packages, supersedence chains and product command lines.")]
        PackageRead,

        [VelverenRoleInfo("Jobs Read", "Poll asynchronous job status.")]
        JobsRead,

        [VelverenRoleInfo("Feature Read", "View licensed/enabled feature flags.")]
        FeatureRead,

        [VelverenRoleInfo("Service Actions Read", "View service action status.")]
        ServiceActionRead,

        /// <summary>
        /// The four Write roles sit after the read-only block, so CertificateWrite is 24 rather
        /// than next to CertificateRead at 14; adding a member anywhere above shifts these numbers.
        /// </summary>
        [System.ComponentModel.Description("RallaTix-Certificate-Write")]
        [VelverenRoleInfo("Certificate Read/Write", "View and manage signing/certificate configuration.")]
        CertificateWrite,

        [System.ComponentModel.Description("RallaTix-CloudConnection-Write")]
        [VelverenRoleInfo("Cloud Connection Read/Write", "View and manage cloud connection settings.")]
        CloudConnectionWrite,

        [System.ComponentModel.Description("RallaTix-CoreSettings-Write")]
        [VelverenRoleInfo("Core Settings Read/Write", "View and manage core/global service settings.")]
        CoreSettingsWrite,

        [System.ComponentModel.Description("RallaTix-ServiceAction-Write")]
        [VelverenRoleInfo("Service Actions Read/Write", "View and trigger service actions such as sync and publish.")]
        ServiceActionWrite,
    }
}
