/*
 * One flat enum covering info views, content mode switches, per-product settings for Intune,
 * ConfigMgr and WSUS, publishing actions, and configuration management.
 */
namespace CalteVan.ViewModel.ProductTree
{
    /// <summary>Context menu actions that can be dispatched from the product tree right-click menu.</summary>
    public enum ProductTreeContextMenuAction
    {
        /// <summary>
        /// Members use implicit ordinals, so LearnMoreAboutRightClick is 0 and is the enum's
        /// default value. Reordering shifts every later number.
        /// </summary>
        LearnMoreAboutRightClick,
        ShowPackageInfo,
        ShowApplicabilityRules,
        ShowDependencies,
        ProductPause,
        SwitchToFullContent,
        SwitchToMetadataOnly,
        ManageBlockingProcesses,
        SetApplicationRequirements,
        AddCommand,
        ManageCommand,
        PredefinedScripts,
        DeleteShortcut,
        DisableSelfUpdater,
        ManageLogging,
        ModifyCommandLine,
        ManageReturnCodes,
        ManageMstFile,
        ManageAssignments,
        ManageDynamicAssignments,
        ManageIntuneCategories,
        ManageIntuneAppEsp,
        ManageIntuneAppRoleScopeTag,
        ManageIntuneNamingConvention,
        ManageWsusNamingConvention,
        OverrideWin32Options,
        ManageSccmCategories,
        ManageSccmRoleScopeTags,
        ManageSccmContentDistribution,
        ManageAppExperience,
        SetInstallBehavior,
        MoveApplication,
        CustomAppProperties,
        CustomIntuneAppProperties,
        IsFeaturedApp,
        ExcludeFromAutoEnroll,
        RepublishProduct,
        PublishNow,
        RecreateDetection,
        SccmAppUpdateAndRetention,
        ShowLocalContentRepo,
        /// <summary>
        /// The last four members cover configuration create, duplicate, delete and manage, ending
        /// with ManageConfigurations at 44.
        /// </summary>
        NewConfiguration,
        DuplicateAsConfiguration,
        DeleteConfiguration,
        ManageConfigurations
    }
}
