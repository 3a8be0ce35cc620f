/*
 * Declares one factory through which callers get windows, dialogs and some view models. Each
 * Create member takes exactly the data one form needs and returns that form. Retrieve<T> is the
 * one generic member. Several names come as overload pairs or triples, where a shorter form takes
 * fewer inputs and a longer one exposes every option. A few members return a view model or a task
 * instead of a view, and one also hands back its view model through an out parameter, so the
 * caller holds both objects at once.
 */
using System;
using System.Collections.Generic;
using System.Threading;
using System.Threading.Tasks;
using AlroRex.ConfigApi.DTOs;
using static PelbeFen.Enums;
using TordeNia;
using TordeNia.ApplicationDiscovery;
using TordeNia.ConfigMgr;
using TordeNia.Dtos;
using TordeNia.Intune;
using TordeNia.Wsus;
using CalteVan.View;
using CalteVan.View.Certificates;
using CalteVan.View.ConflictingProcess;
using CalteVan.View.Intune;
using CalteVan.View.Intune.AssignmentManager;
using CalteVan.View.Migration;
using CalteVan.View.Settings.Advanced;
using CalteVan.View.Settings.General;
using CalteVan.View.Wsus;
using CalteVan.ViewModel;
using CalteVan.ViewModel.ConflictingProcess;
using CalteVan.ViewModel.Settings.Tabs;
using CalteVan.ViewModel.Wsus;
using CalteVan.Wrapper.ConfigMgr;
using CalteVan.Wrapper.Intune;
using static CalteVan.ViewModel.Wsus.UpdatesModificationWizardViewModel;

namespace CalteVan.DI;

public interface ISubFormFactory
{
    /// <summary>
    /// The class constraint limits T to reference types, so value types cannot be requested through
    /// this member.
    /// </summary>
    T Retrieve<T>() where T : class;
    /// <summary>
    /// Returns the shared InformationDialogView type, which the local content, conflict,
    /// permissions and reachability members also return with different content.
    /// </summary>
    InformationDialogView CreateSelectiveSyncView(List<SelectiveSyncDisplay> enabledForSelectiveSync);
    /// <summary>
    /// The third argument defaults to null, so a caller with only conflicting settings may omit it;
    /// changedBy and the conflict items are required.
    /// </summary>
    CalteVan.View.Settings.SettingsConflictView CreateSettingsConflictView(
        string changedBy,
        IEnumerable<CalteVan.ViewModel.Settings.SettingsConflictItem> conflicts,
        IEnumerable<string> nonConflictingIncomingSettings = null);
    /// <summary>
    /// Returns the picker's view model rather than a view, so the caller reads the chosen option
    /// from its properties; the flagged products arrive as an IList.
    /// </summary>
    CalteVan.ViewModel.Settings.RunSyncPickerOptionViewModel ShowRunSyncPicker(
        AlroRex.ConfigApi.DTOs.SyncRunOptionsDto options,
        IList<SelectiveSyncDisplay> flaggedProducts);
    /// <summary>
    /// localContentFolder accompanies the package list and header, giving the view a folder path
    /// alongside the updates it displays.
    /// </summary>
    SdpDetailsView CreateSdpDetailsView(List<PackageDto> updatesToDisplay, string header, string localContentFolder);
    /// <summary>
    /// Returns the generic PickerDialogView and receives both the product and its supported target.
    /// </summary>
    PickerDialogView CreateApplicableArchitectureView(Product selectedProduct, SupportedProductTarget productType);
    /// <summary>
    /// resolvedReturnCodes defaults to null, so a caller without already resolved codes passes only
    /// the product.
    /// </summary>
    ReturnCodeView CreateReturnCodeView(Product selectedProduct, List<ReturnCodeEntry> resolvedReturnCodes = null);
    /// <summary>
    /// useProgramData is required here, whereas the additional command line member below defaults
    /// the same flag to false.
    /// </summary>
    ManageLoggingOptionsView CreateLoggingOptionsView(LoggingOptions loggingOptions, bool useProgramData);
    AdditionalCommandLineView CreateAdditionalCommandLineView(
        Product product,
        ProductType productType,
        bool useProgramData = false);
    /// <summary>
    /// Every parameter is optional: both paths and appId default to null and productType to
    /// ProductType.Unknown, so a call with no arguments compiles.
    /// </summary>
    ManageMstFileView CreateManageMstFileView(string mstFilePath = null, string cabFilePath = null, ProductType productType = ProductType.Unknown, string appId = null);
    /// <summary>
    /// All five inputs are required, including an explicit ScriptManagementMode from the ViewModel
    /// namespace.
    /// </summary>
    View.ManageScriptsView CreateManageScriptsView(
        Product selectedProduct,
        bool uninstallAllowed,
        ViewModel.ScriptManagementMode scriptManagementMode,
        ProductType productType,
        string appId);
    /// <summary>
    /// tenantId is a nullable Guid, so callers may pass null for it, while product, flag, type and
    /// source are required.
    /// </summary>
    ProductPauseView CreateProductPauseView(
        Product product,
        PauseFlag pauseFlag,
        ProductType productType,
        PackageSource packageSource,
        Guid? tenantId);
    /// <summary>
    /// Shorter of two overloads returning the same view type; it takes no process lists, runtime or
    /// publishing override, which only the longer overload accepts.
    /// </summary>
    View.ConflictingProcess.ConflictingProcessOptionsView CreateConflictingProcessOptionsView(
        BlockingProcessManagementPolicy currentPolicy,
        string companyLogoPath,
        string organizationName,
        Tenant tenant,
        bool isMultitenant,
        ProductType productType,
        bool allowProcessBlock,
        bool isUserBasedApp);
    /// <summary>
    /// Longer overload: adds customized and default kill and skip process lists, the current
    /// maximum runtime and a PublishingOptions override, keeping the shared arguments in the same
    /// relative order.
    /// </summary>
    View.ConflictingProcess.ConflictingProcessOptionsView CreateConflictingProcessOptionsView(
        BlockingProcessManagementPolicy currentPolicy,
        string companyLogoPath,
        string organizationName,
        string customizedKillProcessList,
        string defaultKillProcessList,
        string customizedSkipProcessList,
        string defaultSkipProcessList,
        Tenant tenant,
        bool isMultitenant,
        ProductType productType,
        bool allowProcessBlock,
        bool isUserBasedApp,
        int currentMaxRuntime,
        TordeNia.Intune.PublishingOptions publishingOptionsOverride);
    /// <summary>
    /// Takes the customized and default process lists as plain strings; startEmpty defaults to
    /// false.
    /// </summary>
    PickerDialogView CreateManageProcessListView(string customizedProcessList, string defaultProcessList, bool startEmpty = false);
    /// <summary>
    /// Receives the selected localized notification settings plus a separate default language
    /// entry.
    /// </summary>
    ConflictingProcessLanguagesView CreateConflictingProcessLanguagesView(
        evlaDex.Shared.Models.LocalizedNotificationSettingsCollection selectedLanguages,
        evlaDex.Shared.Models.LocalizedNotificationSettings defaultLanguage);
    /// <summary>
    /// Takes the defer settings as a policy, a count, an until value and a default action,
    /// alongside logo path, organization name, languages and tenant context.
    /// </summary>
    ConflictingProcessGlobalSettingsView CreateConflictingProcessGlobalSettingsView(
        string companyLogoPath,
        string organizationName,
        evlaDex.Shared.Models.LocalizedNotificationSettingsCollection selectedLanguages,
        evlaDex.Shared.Enums.ScriptRunnerEnums.DeferPolicy deferPolicy,
        int deferCount,
        int deferUntil,
        evlaDex.Shared.Enums.ScriptRunnerEnums.DeferPolicyDefaultAction deferPolicyDefaultAction,
        Tenant tenant,
        bool isMultitenant);
    /// <summary>
    /// The caller builds the view model itself and receives the view around it, unlike most members
    /// here.
    /// </summary>
    NotificationPreviewView CreateNotificationPreviewView(
        NotificationPreviewViewModel viewModel);
    /// <summary>
    /// Asynchronous: the task completes with the tree view model; the token defaults to
    /// CancellationToken.None, so cancellation is optional.
    /// </summary>
    Task<ProductTreeviewControlViewModel> CreateProductTreeviewControlViewModel(ProductType productType, IList<string> selectedProducts,
        CancellationToken cancellationToken = default);
    InformationDialogView CreateProductListDialogView(string title, string message, List<string> products);
    /// <summary>
    /// Only repositoryPath and files are required; the filter defaults to null, folder opening to
    /// false and both byte counts to 0.
    /// </summary>
    InformationDialogView CreateLocalContentListDialogView(
        string repositoryPath,
        List<LocalContentFileInfo> files,
        string initialFilter = null,
        bool allowOpenFolder = false,
        long totalBytes = 0,
        long availableBytes = 0);
    /// <summary>
    /// Returns the dialog and, through the out parameter, its LocalContentConflictDialogViewModel,
    /// so the caller can read the view model directly.
    /// </summary>
    InformationDialogView CreateLocalContentConflictDialogView(
        string fileName,
        string incomingVersion,
        long incomingSizeBytes,
        string incomingDigest,
        List<AlroRex.ConfigApi.DTOs.LocalContentFileInfo> existingMatches,
        bool hasRootMatch,
        out CalteVan.ViewModel.LocalContentConflictDialogViewModel viewModel);
    /// <summary>
    /// Overload without a repository path or file list; the folder-opening flag is required here
    /// and the filter stays optional.
    /// </summary>
    InformationDialogView CreateLocalContentListDialogView(bool allowOpenFolder, string initialFilter = null);
    InformationDialogView CreatePermissionsDialogView(PermissionsResponse response);
    /// <summary>
    /// As with the notification preview, the caller passes a prebuilt view model.
    /// </summary>
    InformationDialogView CreateNetworkReachabilityDialogView(
        CalteVan.ViewModel.NetworkReachabilityDialogViewModel viewModel);
    /// <summary>
    /// interactiveScan is the only input.
    /// </summary>
    PickerDialogView CreateConfigMgrCollectionView(bool interactiveScan);
    /// <summary>
    /// The ConfigMgr variant takes custom name, localized name, description and icon path plus the
    /// default description; productType and appId are optional.
    /// </summary>
    CustomAppPropertiesView CreateConfigMgrCustomAppPropertiesView(string customName, string customLocalizedName, string customDescription, string customIconPath, string defaultDescription, ProductType productType = ProductType.Unknown, string appId = null);
    /// <summary>
    /// The Intune variant takes a naming convention in place of the custom and localized names.
    /// </summary>
    CustomAppPropertiesView CreateIntuneCustomAppPropertiesView(string namingConvention, string customDescription, string customIconPath, string defaultDescription, ProductType productType = ProductType.Unknown, string appId = null);
    /// <summary>
    /// Returns the same CustomAppPropertiesView type; requireAtLeastOneToken defaults to true, so
    /// callers must opt out explicitly.
    /// </summary>
    CustomAppPropertiesView CreateNamingConventionView(string targetName, string namingConvention, bool requireAtLeastOneToken = true);
    /// <summary>
    /// The CancellationToken is required here, unlike the optional token on the tree view model
    /// member.
    /// </summary>
    CveImportWizardView CreateCveImportWizard(List<Vendor> supportedProductsForUpdate, CancellationToken token);
    /// <summary>
    /// This and the members through CreateRemoteServiceConnectionWindow take no arguments, apart
    /// from the inventory dialog, whose inventory is optional.
    /// </summary>
    View.Settings.MainSettingsWindow CreateMainSettingsWindow();
    MigrationView CreateMigrationView();
    View.SaaS.ManageConnectionView CreateManageConnectionView();
    View.SaaS.CloudView CreateCloudView();
    PickerDialogView CreateCompanySelectionView();
    ConfigApiExternalAccessWindow CreateConfigApiExternalAccessWindow();
    /// <summary>
    /// inventory defaults to null, so the dialog can be requested without an inventory response.
    /// </summary>
    AdditionalContentInventoryWindow CreateAdditionalContentInventoryDialogView(
        AlroRex.ConfigApi.DTOs.AdditionalContentInventoryResponse inventory = null);
    LicenseKeyWindow CreateLicenseKeyWindow();
    RemoteServiceConnectionWindow CreateRemoteServiceConnectionWindow();
    /// <summary>
    /// The first eleven arguments are required and every later one is optional, defaulting to null,
    /// false or the type's default. resolveRco and quickFlagCallbacksFactory map a nullable Guid to
    /// options or callbacks, and validateExistingName maps a name to a string, so lookups arrive as
    /// delegates. The nullable bool overrides admit null beside true and false.
    /// </summary>
    View.ConfigurationWizard.ConfigurationWizardView CreateConfigurationWizardView(
        Product product,
        ProductConfiguration initialConfiguration,
        ViewModel.ConfigurationWizard.ConfigurationWizardTab initialTab,
        System.Func<Guid?, RightClickOptions> resolveRco,
        System.Func<string, string> validateExistingName,
        int globalDelayValue,
        bool showConfigMgrTab,
        bool isMstFileApplicable,
        bool showWsusTab,
        bool showIntuneTab,
        bool useProgramDataForLogging,
        string scopeDisplayName = null,
        evlaDex.Shared.Enums.ScriptRunnerEnums.InstallationBehavior? installationBehaviorOverride = null,
        bool? showAppExperienceTab = null,
        bool? showConfigMgrCustomAppPropertiesTab = null,
        System.Func<Guid?, ViewModel.ConfigurationWizard.ConfigurationWizardQuickFlagCallbacks> quickFlagCallbacksFactory = null,
        SupportedProductTarget supportedProductTarget = default,
        ProductType productType = default,
        Tenant currentTenant = null,
        bool showScriptsTab = false,
        bool? showIntuneCustomAppPropertiesTab = null,
        bool showSccmAdvancedTab = false,
        bool showIntuneAdvancedTab = false,
        bool isApplicationRequirementsApplicable = false,
        bool showIntuneAssignmentsAzureFilters = false,
        bool isMultitenantEnabled = false,
        bool? deleteShortcutApplicableOverride = null,
        bool? disableSelfUpdaterApplicableOverride = null,
        bool? loggingApplicableOverride = null,
        System.Func<TordeNia.RightClickOptions> resolveNewConfigurationFloor = null);

    /// <summary>
    /// Built from a single ConfigurationDeletionImpact value.
    /// </summary>
    View.ConfigurationWizard.ConfigurationDeletionImpactView CreateConfigurationDeletionImpactView(
        ConfigurationDeletionImpact impact);

    CalteVan.View.ConfigMgr.SmsProviderConnectionView CreateSmsProviderConnectionView();
    /// <summary>
    /// Effective values come first, then seven inherit flags, one per setting. Many bool parameters
    /// sit in a row, so a swapped pair still compiles; named arguments keep calls correct.
    /// </summary>
    AppUserExperience CreateAppUserExperienceView(
        evlaDex.Shared.Enums.ScriptRunnerEnums.InstallationBehavior appInstallBehavior,
        evlaDex.Shared.Enums.ScriptRunnerEnums.InstallationBehavior installationBehavior,
        PelbeFen.Enums.LogonRequirement configMgrAppLogonRequirement,
        PelbeFen.Enums.ProgramVisibility configMgrAppProgramVisibility,
        PelbeFen.Enums.RestartBehavior configMgrAppRestartBehavior,
        bool configMgrAllowUserInteraction,
        int maxRuntime,
        int estimatedRuntime,
        bool v,
        bool inheritInstallationBehavior,
        bool inheritLogonRequirement,
        bool inheritProgramVisibility,
        bool inheritUserInteraction,
        bool inheritMaxRuntime,
        bool inheritEstimatedRuntime,
        bool inheritRestartBehavior);
    /// <summary>
    /// initialFolder defaults to null.
    /// </summary>
    View.ConfigMgr.ConsoleFolderBrowserView CreateConsoleFolderBrowserView(string initialFolder = null);
    /// <summary>
    /// Takes a display name and a ConfigMgrDistributionOverride as the source.
    /// </summary>
    View.ConfigMgr.ManageSccmContentDistributionView CreateManageSccmContentDistributionView(
        string targetDisplayName,
        TordeNia.ConfigMgr.ConfigMgrDistributionOverride sourceOverride);
    View.ConfigMgr.ConfigMgrAppManagerView CreateConfigMgrAppManagerView();
    View.ConfigMgr.DuplicateResolutionView CreateDuplicateResolutionView();
    /// <summary>
    /// Takes the target plus the names of the groups already selected.
    /// </summary>
    PickerDialogView CreateSmsDistributionPointGroupView(string target, List<string> selectedDistributionPointGroups);
    /// <summary>
    /// Takes the full DistributionPointInfo list, with the preferred points given as names.
    /// </summary>
    PickerDialogView CreateSmsDistributionPointView(List<DistributionPointInfo> allDistributionPoints, List<string> preferredDistributionPoints);
    /// <summary>
    /// enforceScopes is required and has no default.
    /// </summary>
    PickerDialogView CreateSmsSecuredCategoryView(string target, List<string> selectedRoleScopTags, bool enforceScopes);
    /// <summary>
    /// BulkExtractView is also returned by the Intune and WSUS extraction members, each taking its
    /// own wrapper list.
    /// </summary>
    BulkExtractView CreateConfigMgrBulkExtractView(List<SmsApplicationWrapper> selectedApps);
    View.ConfigMgr.ConfigMgrCategorySelectorView CreateConfigMgrCategorySelectorView(
        string target,
        List<string> selectedAdminCategories,
        List<string> selectedUserCategories);
    /// <summary>
    /// globalDelayValue defaults to 0.
    /// </summary>
    View.ConfigMgr.ConfigMgrAppRetentionOptionsView CreateConfigMgrAppRetentionOptionsView(
        RightClickOptions rightClickOptions,
        int globalDelayValue = 0);
    /// <summary>
    /// ConfigMgr managed-device member; the Intune overloads below return the same
    /// ManagedDeviceView but are keyed on a tenant id.
    /// </summary>
    ManagedDeviceView CreateConfigMgrManagedDeviceView(List<ManagedApp> managedApps, string applicationName, bool interactiveScan);
    /// <summary>
    /// Receives both the app-level and the global PublishingOptions.
    /// </summary>
    View.Intune.IntuneAppOptionsView CreateIntuneAppOptionsView(
        string productName,
        SupportedProductTarget productType,
        TordeNia.Intune.PublishingOptions appOptions,
        TordeNia.Intune.PublishingOptions globalOptions);
    IntuneRoleValidation CreateIntuneRoleValidationView(List<IntuneRoleState> roleStates, string appRegistrationId);
    /// <summary>
    /// Tenant, install-time method, assignments and target are required; the seven bools that
    /// follow default to false, so each can be set by name.
    /// </summary>
    CalteVan.View.Intune.AssignmentManager.ManageAssignmentsView CreateIntuneAssignmentManagerView(
        TordeNia.Intune.Tenant tenant,
        TordeNia.Intune.mobileAppAssignmentSettingsInstallTimeSettings.mobileAppAssignmentSettingsInstallTime installTimeManagementMethod,
        List<MobileAppAssignment> assignments,
        string target,
        bool hideAvailableTab = false,
        bool enforceAssignments = false,
        bool hideAdditionalOptions = false,
        bool showAzureFilters = false,
        bool isTargetingUpdates = false,
        bool showDeliveryOptimizationPriority = false,
        bool fillAvailableSpace = false);
    /// <summary>
    /// Returns a FilterEditorView from a tenant id alone.
    /// </summary>
    FilterEditorView CreateFilterEditorViewModel(Guid tenantId);
    /// <summary>
    /// isUpdatesManager is required, so the caller selects between two modes of the same view type.
    /// </summary>
    IntuneAppManagerView CreateIntuneAppManagerView(Tenant tenant, bool isUpdatesManager);

    TenantMismatchCheckerView CreateTenantMismatchCheckerView();

    /// <summary>
    /// isBulk defaults to false.
    /// </summary>
    PickerDialogView CreateDeviceEnrollmentConfigurationView(Tenant tenant, string target, List<string> selectedESP, bool isBulk = false);
    BulkExtractView CreateIntuneBulkExtractView(Tenant tenant, PackageEncryptionInfoCollection packageEncryptionInfos, List<Win32LoBAppWrapper> selectedApps);

    CalteVan.View.Intune.IntuneReportDashboardView CreateIntuneReportDashboardView(
        List<Win32LoBAppWrapper> applications, string tenantDisplayName);
    /// <summary>
    /// Two overloads share this name: one takes application dictionaries, the other a target with
    /// its selected category names.
    /// </summary>
    PickerDialogView CreateIntuneAppCategoryView(Tenant tenant, List<Dictionary<string, string>> applications);
    PickerDialogView CreateIntuneAppCategoryView(Tenant tenant, string target, List<string> selectedAppCategories);
    /// <summary>
    /// Takes the tenant id, target, app ids and the current delivery optimization priority.
    /// </summary>
    PickerDialogView CreateIntuneManageDeliveryOptimizationPriorityView(
        Guid tenantId,
        string target,
        List<string> appIds,
        TordeNia.Intune.mobileAppAssignmentSettings.win32LobAppDeliveryOptimizationPriority doPriority);
    PickerDialogView CreateIntuneManageEspBulkViewModel(Guid tenantId, string targetName, List<string> appIds, List<string> selectedEspIds);
    EntraIDGroupSelectorView CreateEntraIDGroupSelectorView(Guid tenantId,
        List<MobileAppAssignment> selectedGroupList);
    IntuneDynamicAssignmentView CreateIntuneDynamicAssignmentView(Tenant tenant);

    IntuneDynamicAssignmentRuleView CreateIntuneDynamicAssignmentRuleView(
        IntuneDynamicAssignmentRule selectedRule, Tenant tenant);
    /// <summary>
    /// Severity and classification rules both return DynamicAssignmentListRuleView from a list of
    /// filter values; the title rule uses its own view and a filter object.
    /// </summary>
    DynamicAssignmentListRuleView CreateIntuneDynamicAssignmentSeverityRuleView(
        List<IntuneADRFilterValue> rules);

    DynamicAssignmentRuleTitleView CreateIntuneDynamicAssignmentTitleRuleView(IntuneDynamicAssignmentFilter filter);
    DynamicAssignmentListRuleView CreateIntuneDynamicAssignmentClassificationRuleView(
        List<IntuneADRFilterValue> values);
    EvaluateDynamicAssignmentView CreateEvaluateDynamicAssignmentView(Guid tenantId, IntuneDynamicAssignmentRule rule);

    PickerDialogView CreateIntuneScopeView(Tenant selectedTenant, string target,
        List<string> intuneAppRoleScopeTagIds);
    /// <summary>
    /// Intune overload taking device app instances directly; the next overload makes managed apps,
    /// a reload flag and prepopulated data optional.
    /// </summary>
    ManagedDeviceView CreateIntuneManagedDeviceView(Guid tenantId, List<DeviceAppInstance> DeviceAppInstances,
        string applicationName);
    ManagedDeviceView CreateIntuneManagedDeviceView(Guid tenantId,
        string applicationName,
        List<ManagedApp> managedApps = null,
        bool reload = false,
        List<DeviceAppInstance> prepopulatedData = null);
    /// <summary>
    /// groupName comes last, after settings, intent and install-time method.
    /// </summary>
    AssignmentEditorView CreateIntuneAssignmentEditorView(
        TordeNia.Intune.mobileAppAssignmentSettings settings,
        MobileAppAssignment.installIntent intent,
        TordeNia.Intune.mobileAppAssignmentSettingsInstallTimeSettings.mobileAppAssignmentSettingsInstallTime
            installTimeManagementMethod, string groupName);

    PickerDialogView CreateIntuneGroupMemberViewModel(string displayName, List<AzureDirectoryObject> members);
    /// <summary>
    /// Returns a view model; only the wrapper is required, parentViewModel defaults to null and the
    /// three section flags default to true.
    /// </summary>
    CalteVan.ViewModel.Intune.IntuneAppOptionsControlViewModel CreateIntuneAppOptionsControlViewModel(
        CalteVan.Wrapper.Intune.PublishingOptionsWrapper publishingOptionsWrapper,
        CalteVan.ViewModel.ViewModelBase parentViewModel = null,
        bool showCertificateSection = true,
        bool showAppSpecificOptions = true,
        bool showUpdateSpecificOptions = true);
    /// <summary>
    /// Returns a view model from settings and tenant, while the next member returns a BaseWindow
    /// and also takes the subscription FeatureLevel.
    /// </summary>
    CalteVan.ViewModel.Intune.IntuneOptionsViewModel CreateIntuneOptionsViewModel(AlroRex.Settings.CoreSettings settings, TordeNia.Intune.Tenant tenant);
    CalteVan.UIResources.BaseWindow CreateIntuneOptionsView(AlroRex.Settings.CoreSettings settings, Tenant tenant, FeatureLevel subscriptionLevel);
    /// <summary>
    /// enableResign is required alongside the enabled search patterns.
    /// </summary>
    UpdatesModificationWizardView CreateUpdatesModificationWizardView(
        List<SearchPattern> enabledProducts,
        bool enableResign);
    UpdateDetailsView CreateUpdateDetailsView(
        WsusUpdateDto update);
    UnreferencedFoldersView CreateUnreferencedFoldersView();
    ApplicabilityRulesView CreateApplicabilityRulesView(PackageDto packageDto);
    /// <summary>
    /// The caller passes in the IWsusService instance along with the selected updates.
    /// </summary>
    BulkExtractView CreateWsusExtractUpdateView(List<UpdateItemWrapper> selectedUpdates, AlroRex.Services.Interfaces.IWsusService wsusService);
    /// <summary>
    /// canValidate defaults to true and isWsusCert to false.
    /// </summary>
    CertificateView CreateCertificateView(CertificateWithValidationDto certDto, bool canValidate = true, bool isWsusCert = false);
    /// <summary>
    /// Only the certificates are required; thumbprint, store name and certificate type default to
    /// null.
    /// </summary>
    CertificateSelectorView CreateCertificateSelectorView(IEnumerable<TordeNia.Certificate> certificates, string selectedThumbprint = null, string selectedStoreName = null, string certType = null);
    CertificatePasswordView CreateCertificatePasswordView(string certificateFilePath);
    CalteVan.View.Certificates.CertificateOptionsView CreateCertificateOptionsView();
    WebhookEditorView CreateWebhookEditorView(NotificationWebhook webhook);
    /// <summary>
    /// Takes the WebhookListControl and returns its view model.
    /// </summary>
    WebhookListControlViewModel CreateWebhookListControlViewModel(WebhookListControl webhookListControl);
    /// <summary>
    /// First of three overloads: defaultButton defaults to Button1 and moreInfoUrl to null.
    /// </summary>
    MessageDialogView CreateMessageDialogView(string messageText, string caption, MessageDialogButton button, MessageDialogImage icon, MessageDialogDefaultButton defaultButton = MessageDialogDefaultButton.Button1, string moreInfoUrl = null);
    /// <summary>
    /// Adds suppressionText; defaultButton and moreInfoUrl become required, which keeps this
    /// argument list distinct from the first overload.
    /// </summary>
    MessageDialogView CreateMessageDialogView(string messageText, string caption, MessageDialogButton button, MessageDialogImage icon, MessageDialogDefaultButton defaultButton, string moreInfoUrl, string suppressionText);
    /// <summary>
    /// Longest overload: adds an expander header and key/value items, plus enableFormattedText
    /// defaulting to false.
    /// </summary>
    MessageDialogView CreateMessageDialogView(
        string messageText,
        string caption,
        MessageDialogButton button,
        MessageDialogImage icon,
        MessageDialogDefaultButton defaultButton,
        string moreInfoUrl,
        string suppressionText,
        string expanderHeader,
        IReadOnlyList<KeyValuePair<string, string>> expanderItems,
        bool enableFormattedText = false);
    /// <summary>
    /// Custom yes and no button texts take the place of a MessageDialogButton choice.
    /// </summary>
    MessageDialogView CreateCustomButtonMessageDialogView(
        string messageText,
        string caption,
        MessageDialogImage icon,
        MessageDialogDefaultButton defaultButton,
        string yesButtonText,
        string noButtonText);
    /// <summary>
    /// callToActionText defaults to null.
    /// </summary>
    WelcomeDialogView CreateWelcomeDialogView(
        string versionText,
        string releaseNotesUrl,
        string callToActionText = null);
    /// <summary>
    /// defaultValue and validationFunc are optional; the validator maps the input to a string.
    /// </summary>
    InputDialogView CreateInputDialogView(
        string title,
        string prompt,
        string defaultValue = "",
        System.Func<string, string> validationFunc = null);
    /// <summary>
    /// Overload adding help items, with every argument required.
    /// </summary>
    InputDialogView CreateInputDialogView(
        string title,
        string prompt,
        string defaultValue,
        System.Func<string, string> validationFunc,
        List<string> helpItems);
    /// <summary>
    /// Two overloads: one takes a single text, the other a sequence of items.
    /// </summary>
    TextViewerDialog CreateTextViewerDialogView(string text, string title);
    TextViewerDialog CreateTextViewerDialogView(IEnumerable<string> items, string title);
    ScriptViewerDialog CreateScriptViewerDialogView(string scriptContent, string title);
    /// <summary>
    /// Returns a PickerDialogView built around a caller-supplied view model.
    /// </summary>
    PickerDialogView CreateCopyProductsDestinationPickerView(CopyProductsDestinationPickerViewModel viewModel);
    /// <summary>
    /// feedbackType is passed as a plain string.
    /// </summary>
    FeedbackView CreateFeedbackView(string feedbackType);
    /// <summary>
    /// Returns the advanced tab view model built from AdvancedOptions.
    /// </summary>
    AdvancedTabViewModel CreateAdvancedOptionsViewModel(AdvancedOptions advancedOptions);
    /// <summary>
    /// Takes a SyncScheduleView and returns its tab view model.
    /// </summary>
    SyncScheduleTabViewModel CreateSyncScheduleViewModel(SyncScheduleView syncScheduleView);
}
