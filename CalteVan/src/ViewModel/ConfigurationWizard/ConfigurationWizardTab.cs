/*
 * Identifiers for the configuration wizard tabs.
 */
namespace CalteVan.ViewModel.ConfigurationWizard
{
    // Full list of tabs.
    public enum ConfigurationWizardTab
    {
        /// <summary>
        /// Values are implicit ordinals from General as 0 up to Configurations as 23. Inserting or
        /// reordering members renumbers every later one and changes any stored or compared numbers.
        /// </summary>
        General,
        Wsus,
        ConflictingProcesses,
        Requirements,
        Scripts,
        Logging,
        CommandLine,
        ReturnCodes,
        MstFile,
        IntuneAssignments,
        IntuneCategories,
        IntuneAppEsp,
        IntuneAppRoleScopeTag,
        Intune,
        IntuneWin32Overrides,
        SccmCategories,
        SccmRoleScopeTags,
        SccmContentDistribution,
        AppExperience,
        SccmMoveApplication,
        ConfigMgrCustomAppProperties,
        IntuneCustomAppProperties,
        ConfigMgrRetention,
        Configurations
    }
}
