/*
 * Turns product-tree context menu actions into work on products, vendors, the all-vendors node and
 * per-product configurations, and reports each outcome as a ContextMenuActionResult.
 * HandleActionAsync switches on the action, checks the runtime type of context.SelectedItem where
 * a handler needs a specific type, and hands off to one handler per action. The SCCM retention and
 * custom app properties handlers show a dialog built by _subFormFactory, unless the retention
 * feature flag sends product and configuration selections to the configuration wizard instead.
 * After the user accepts a dialog, the chosen values are pushed to the selected node through the
 * Write*Overlay helpers. Exceptions come back as a Failed result with the exception message
 * instead of propagating.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Threading.Tasks;
using AlroRex.Api.Interfaces;
using AlroRex.ConfigApi.Client.Interfaces;
using AlroRex.ConfigApi.Models;
using AlroRex.ConfigApi.Models.Entities;
using AlroRex.ConfigApi.Models.Rico;
using AlroRex.Exceptions;
using AlroRex.Extensions;
using AlroRex.Factories;
using AlroRex.Managers;
using AlroRex.Repositories.Interfaces;
using AlroRex.Services.Interfaces;
using AlroRex.UI.Services;
using AlroRex.ViewModel;
using static PelbeFen.Enums;
using TordeNia;
using CalteVan.DI;
using CalteVan.Resources;
using CalteVan.View;
using CalteVan.ViewModel;
using CalteVan.ViewModel.ProductTree;
using velveren.Logger;

namespace CalteVan.Services
{
    /// <summary>
    /// Production implementation of IProductTreeContextMenuService.
    /// Orchestrates service calls and dialog fabrication to satisfy context menu actions.
    /// </summary>
    public partial class ProductTreeContextMenuService : IProductTreeContextMenuService
    {
        #region Fields

        /// <summary>
        /// Required collaborators. The constructor throws ArgumentNullException when any of these
        /// is null, so handlers can use them without null checks.
        /// </summary>
        private readonly ICoreSettingsService _coreSettingsService;
        private readonly IPackageRepository _packageRepository;
        private readonly ISubFormFactory _subFormFactory;
        private readonly IMessageDialogService _messageDialogService;
        private readonly IFeatureManagerService _featureManagerService;

        /// <summary>
        /// Optional progress service for hosted wizards; may be null.
        /// </summary>
        private readonly IProgressService _progressService;

        /// <summary>
        /// Optional local content client; may be null.
        /// </summary>
        private readonly ILocalContentClient _localContentClient;

        /// <summary>
        /// Product configuration service providing working snapshots
        /// and dirty-overlay writers for cross-configuration operations
        /// (NewConfiguration, DuplicateAsConfiguration).
        /// </summary>
        private readonly IProductConfigurationService _productConfigurationService;

        /// <summary>
        /// Optional configuration-deletion service; may be null.
        /// </summary>
        private readonly IConfigurationDeletionService _configurationDeletionService;

        /// <summary>
        /// Null when the constructor receives a null loggerFactory, because the instance is created
        /// through a null-conditional call.
        /// </summary>
        private readonly VelverenLogger _logger;

        #endregion

        #region Constructor

        /// <summary>
        /// The first six dependencies are mandatory and are checked in declaration order, so the
        /// first null one names the exception. Trailing optional parameters default to null and are
        /// stored unchecked when kept. Callers can therefore supply only the required set.
        /// </summary>
        public ProductTreeContextMenuService(
            ICoreSettingsService coreSettingsService,
            IPackageRepository packageRepository,
            ISubFormFactory subFormFactory,
            IMessageDialogService messageDialogService,
            IFeatureManagerService featureManagerService,
            IProductConfigurationService productConfigurationService,
            AlroRex.Factories.ILoggerFactory loggerFactory,
            IIntuneClient intuneService = null,
            IProgressService progressService = null,
            IValidationService validationService = null,
            ILocalContentClient localContentClient = null,
            IConfigurationDeletionService configurationDeletionService = null)
        {
            _coreSettingsService = coreSettingsService ?? throw new ArgumentNullException(nameof(coreSettingsService));
            _packageRepository = packageRepository ?? throw new ArgumentNullException(nameof(packageRepository));
            _subFormFactory = subFormFactory ?? throw new ArgumentNullException(nameof(subFormFactory));
            _messageDialogService = messageDialogService ?? throw new ArgumentNullException(nameof(messageDialogService));
            _featureManagerService = featureManagerService ?? throw new ArgumentNullException(nameof(featureManagerService));
            _productConfigurationService = productConfigurationService ?? throw new ArgumentNullException(nameof(productConfigurationService));
            _progressService = progressService;
            _localContentClient = localContentClient;
            _configurationDeletionService = configurationDeletionService;

            // The logger instance is keyed by the class name. With a null factory the whole
            // expression yields null rather than throwing.
            _logger = loggerFactory?.CreateInstance(nameof(ProductTreeContextMenuService));
        }

        #endregion

        #region IProductTreeContextMenuService Implementation

        /// <summary>
        /// Handles context menu actions originating from the product tree.
        /// </summary>
        public async Task<ContextMenuActionResult> HandleActionAsync(
            ProductTreeContextMenuAction action,
            ContextMenuActionContext context)
        {
            // Any exception thrown while dispatching is caught below and becomes a Failed result.
            // This includes a NullReferenceException from a null context, since
            // context.SelectedItem is read inside this try.
            try
            {
                // Each case returns directly. Cases that need a particular item type test
                // context.SelectedItem with a type pattern and return Cancelled when no pattern
                // matches, so an unsupported selection never reaches a handler.
                switch (action)
                {
                    #region Info / Help

                    // The only synchronous info action that returns a fixed result. Whatever the
                    // helper does, the tree is told nothing changed.
                    case ProductTreeContextMenuAction.LearnMoreAboutRightClick:
                        LearnMoreAboutRightClick();
                        return ContextMenuActionResult.SuccessNoChanges();

                    case ProductTreeContextMenuAction.ShowPackageInfo:
                        // Receives the raw selected item with no type check; the handler decides
                        // what it can display.
                        return await ShowPackageInfo(context.SelectedItem, context);

                    case ProductTreeContextMenuAction.ShowApplicabilityRules:
                        // Applicability rules are offered only for a Product. Vendors,
                        // configuration selections and other nodes yield Cancelled.
                        if (context.SelectedItem is Product productApplicability)
                            return await ShowApplicabilityRules(productApplicability, context);
                        return ContextMenuActionResult.Cancelled();

                    case ProductTreeContextMenuAction.ShowDependencies:
                        // Product-only like the case above, but the handler is synchronous, so its
                        // result is returned without awaiting.
                        if (context.SelectedItem is Product productDeps)
                            return ShowDependencies(productDeps, context);
                        return ContextMenuActionResult.Cancelled();

                    // Takes only the context, not the selected item, so the result does not depend
                    // on which node was right-clicked.
                    case ProductTreeContextMenuAction.ShowLocalContentRepo:
                        return await ShowLocalContentRepoAsync(context);

                    #endregion

                    #region Product Settings — Bool / Action

                    case ProductTreeContextMenuAction.ProductPause:
                        // Pause is routed through an awaited handler that receives the untyped
                        // selected item and does its own type checks.
                        return await ManageProductPauseWithWizardGate(context.SelectedItem, context);

                    // Republish, publish-now and recreate-detection handlers are synchronous and
                    // return their results directly.
                    case ProductTreeContextMenuAction.RepublishProduct:
                        return ManageRepublish(context.SelectedItem, context);

                    case ProductTreeContextMenuAction.PublishNow:
                        return ManagePublishNow(context.SelectedItem, context);

                    case ProductTreeContextMenuAction.RecreateDetection:
                        return ManageRecreateDetection(context.SelectedItem, context);

                    case ProductTreeContextMenuAction.ManageBlockingProcesses:
                        return await ManageBlockingProcessesWithWizardGate(context.SelectedItem, context);
                    #endregion

                    #region Product Settings — List (XML)

                    // Both command actions share one handler, which must tell adding from managing
                    // by its own inputs since the action value is not passed on.
                    case ProductTreeContextMenuAction.AddCommand:
                    case ProductTreeContextMenuAction.ManageCommand:
                        return await ManageScriptsWithWizardGate(context.SelectedItem, context);

                    // Predefined scripts apply only to a Product selection.
                    case ProductTreeContextMenuAction.PredefinedScripts:
                        if (context.SelectedItem is Product productPredefined)
                            return await PredefinedScriptsWithWizardGate(productPredefined, context);
                        return ContextMenuActionResult.Cancelled();

                    #endregion

                    #region Product Settings - Command Line / MST

                    // These three handlers receive the untyped selection and are awaited.
                    case ProductTreeContextMenuAction.ModifyCommandLine:
                        return await ModifyCommandLineWithWizardGate(context.SelectedItem, context);

                    case ProductTreeContextMenuAction.ManageMstFile:
                        return await ManageMstFileWithWizardGate(context.SelectedItem, context);

                    case ProductTreeContextMenuAction.ManageReturnCodes:
                        return await ManageReturnCodesWithWizardGate(context.SelectedItem, context);

                    #endregion

                    #region Product Settings — Vendor / Product Bool Toggles

                    // Vendor/product toggles are synchronous and get the raw selection, so each
                    // one must accept or reject the item type itself.
                    case ProductTreeContextMenuAction.DeleteShortcut:
                        return ToggleDeleteShortcut(context.SelectedItem, context);

                    case ProductTreeContextMenuAction.DisableSelfUpdater:
                        return ToggleDisableSelfUpdater(context.SelectedItem, context);

                    case ProductTreeContextMenuAction.ExcludeFromAutoEnroll:
                        return ToggleAutoEnroll(context.SelectedItem, context);

                    // Featured-app toggling has separate handlers for a Product and for a
                    // ProductConfigurationSelection. Product is tested first, and any other node
                    // is cancelled.
                    case ProductTreeContextMenuAction.IsFeaturedApp:
                        if (context.SelectedItem is Product productIsFeaturedApp)
                            return ToggleFeaturedApp(productIsFeaturedApp, context);
                        if (context.SelectedItem is ProductConfigurationSelection selectedConfigFeatured)
                            return ToggleFeaturedAppForConfiguration(selectedConfigFeatured, context);
                        return ContextMenuActionResult.Cancelled();

                    #endregion

                    #region Product Settings - SCCM Options

                    // SCCM option handlers, each awaited with the untyped selection.
                    case ProductTreeContextMenuAction.ManageSccmCategories:
                        return await ManageSccmCategoriesWithWizardGate(context.SelectedItem, context);

                    case ProductTreeContextMenuAction.ManageSccmRoleScopeTags:
                        return await ManageSccmRoleScopeTagsWithWizardGate(context.SelectedItem, context);

                    case ProductTreeContextMenuAction.ManageSccmContentDistribution:
                        return await ManageSccmContentDistributionWithWizardGate(context.SelectedItem, context);

                    #endregion

                    #region Product Settings — Install Behavior / Move Application

                    case ProductTreeContextMenuAction.ManageAppExperience:
                        return await ManageAppExperienceWithWizardGate(context.SelectedItem, context);

                    // Install behavior is the one synchronous handler in this group.
                    case ProductTreeContextMenuAction.SetInstallBehavior:
                        return OnSetInstallBehavior(context.SelectedItem, context);

                    case ProductTreeContextMenuAction.MoveApplication:
                        return await MoveApplicationWithWizardGate(context.SelectedItem, context);

                    #endregion

                    #region Product Settings - Custom App Properties

                    case ProductTreeContextMenuAction.CustomAppProperties:
                        return await CustomAppPropertiesWithWizardGate(context.SelectedItem, context);

                    #endregion

                    #region Product Settings - SCCM Update & Retention

                    // Goes to OnManageSccmAppUpdateAndRetention below, which handles products,
                    // vendors, all vendors and configuration selections.
                    case ProductTreeContextMenuAction.SccmAppUpdateAndRetention:
                        return await OnManageSccmAppUpdateAndRetention(context.SelectedItem, context);

                    #endregion

                    #region Product Settings — Logging

                    case ProductTreeContextMenuAction.ManageLogging:
                        return await ManageLoggingWithWizardGate(context.SelectedItem, context);

                    #endregion

                    #region Product Settings - Intune Options

                    // Intune option handlers share the same shape: awaited, untyped selection.
                    case ProductTreeContextMenuAction.ManageIntuneCategories:
                        return await ManageIntuneCategoriesWithWizardGate(context.SelectedItem, context);

                    case ProductTreeContextMenuAction.ManageIntuneAppEsp:
                        return await ManageIntuneAppEspWithWizardGate(context.SelectedItem, context);

                    case ProductTreeContextMenuAction.ManageIntuneAppRoleScopeTag:
                        return await ManageIntuneAppRoleScopeTagWithWizardGate(context.SelectedItem, context);

                    case ProductTreeContextMenuAction.ManageIntuneNamingConvention:
                        return await ManageIntuneNamingConventionWithWizardGate(context.SelectedItem, context);

                    case ProductTreeContextMenuAction.ManageWsusNamingConvention:
                        return await ManageWsusNamingConventionWithWizardGate(context.SelectedItem, context);

                    case ProductTreeContextMenuAction.ManageAssignments:
                        return await ManageAssignmentsWithWizardGate(context.SelectedItem, context);

                    case ProductTreeContextMenuAction.SetApplicationRequirements:
                        return await SetApplicationRequirementsWithWizardGate(context.SelectedItem, context);

                    case ProductTreeContextMenuAction.CustomIntuneAppProperties:
                        return await CustomIntuneAppPropertiesWithWizardGate(context.SelectedItem, context);

                    case ProductTreeContextMenuAction.OverrideWin32Options:
                        return await OverrideWin32OptionsWithWizardGate(context.SelectedItem, context);

                    // Dynamic assignments take only the context and are synchronous.
                    case ProductTreeContextMenuAction.ManageDynamicAssignments:
                        return ManageIntuneDynamicAssignments(context);

                    #endregion

                    #region Product Settings — Metadata Only / Full Content (Non-SCCM)

                    case ProductTreeContextMenuAction.SwitchToFullContent:
                        // Both metadata actions share one handler, and the boolean is the target
                        // state: false switches to full content, true switches to metadata only.
                        return ToggleMetadataOption(context.SelectedItem, false, context);

                    case ProductTreeContextMenuAction.SwitchToMetadataOnly:
                        return ToggleMetadataOption(context.SelectedItem, true, context);
                    #endregion

                    #region Configurations — Manage Configurations

                    // For a configuration selection, the new configuration is created against the
                    // selection's parent Product, so picking a configuration or its product leads
                    // to the same call.
                    case ProductTreeContextMenuAction.NewConfiguration:
                        if (context.SelectedItem is Product productNewConfig)
                            return await NewConfiguration(productNewConfig, context);
                        if (context.SelectedItem is ProductConfigurationSelection configSelection)
                            return await NewConfiguration(configSelection.Product, context);
                        return ContextMenuActionResult.Cancelled();

                    // Unlike NewConfiguration, duplication has a separate overload for a
                    // configuration selection, so the chosen configuration itself is passed on.
                    case ProductTreeContextMenuAction.DuplicateAsConfiguration:
                        if (context.SelectedItem is Product productDuplicate)
                            return DuplicateAsConfiguration(productDuplicate, context);
                        if (context.SelectedItem is ProductConfigurationSelection configSelectionDup)
                            return DuplicateAsConfiguration(configSelectionDup, context);
                        return ContextMenuActionResult.Cancelled();

                    // Per-configuration delete.
                    case ProductTreeContextMenuAction.DeleteConfiguration:
                        // Only a configuration node can be deleted here. Right-clicking a product
                        // with this action yields Cancelled.
                        if (context.SelectedItem is ProductConfigurationSelection configSelectionDel)
                            return await DeleteConfiguration(configSelectionDel, context);
                        return ContextMenuActionResult.Cancelled();

                    // Product selections open with no preselected configuration (null), while
                    // configuration selections pass their configuration. Vendor and all-vendors
                    // nodes open the wizard on its General tab.
                    case ProductTreeContextMenuAction.ManageConfigurations:
                        if (context.SelectedItem is Product productMgrConfig)
                            return await ManageConfigurations(productMgrConfig, context, null);
                        if (context.SelectedItem is ProductConfigurationSelection configSelectionMgr)
                            return await ManageConfigurations(configSelectionMgr.Product, context, configSelectionMgr.Configuration);
                        if (context.SelectedItem is Vendor vendorMgrConfig)
                            return await OpenConfigurationWizardForVendor(vendorMgrConfig, CalteVan.ViewModel.ConfigurationWizard.ConfigurationWizardTab.General, context);
                        if (context.SelectedItem is AllVendors allVendorsMgrConfig)
                            return await OpenConfigurationWizardForAllVendors(allVendorsMgrConfig, CalteVan.ViewModel.ConfigurationWizard.ConfigurationWizardTab.General, context);
                        return ContextMenuActionResult.Cancelled();

                    #endregion

                    // Unknown or unhandled action values are reported as Cancelled rather than
                    // Failed.
                    default:
                        return ContextMenuActionResult.Cancelled();
                }
            }
            catch (Exception ex)
            {
                // Only the message travels back to the caller. No dialog is shown or log written
                // at this level, unlike the handler-level catch blocks below.
                return ContextMenuActionResult.Failed(ex.Message);
            }
        }

        #endregion

        #region Wizard-gated context menu handlers — SCCM Update & Retention / Custom App Properties

        /// <summary>
        /// SCCM App Update & Retention wizard-vs-legacy gate.
        /// Feature flag <see cref="PelbeFen.Enums.FeatureFlags.wizardUpdateRetention"/> on ->
        /// ConfigurationWizard on the ConfigMgrRetention tab (products and configuration selections).
        /// Otherwise the legacy retention dialog is shown and the chosen values are written
        /// through the shared <see cref="RightClickOptions"/> overlay.
        /// </summary>
        private async Task<ContextMenuActionResult> OnManageSccmAppUpdateAndRetention(object selectedItem, ContextMenuActionContext context)
        {
            // Exceptions are handled locally: an error dialog is shown, then Failed is returned,
            // so HandleActionAsync's catch is not reached for this action.
            try
            {
                // Branch order matters only for dispatch: Product, Vendor, AllVendors, then
                // ProductConfigurationSelection. Any other type falls through to Cancelled.
                if (selectedItem is Product product)
                {
                    // The flag is read on every invocation, so toggling it takes effect on the
                    // next right-click. Only the product and configuration-selection branches
                    // consult it; vendor and all-vendors nodes always use the legacy dialog.
                    bool wizardManagedSoftwareUpdatesEnabled = await _featureManagerService.GetFeatureEnablement(
                        PelbeFen.Enums.FeatureFlags.wizardUpdateRetention);

                    if (wizardManagedSoftwareUpdatesEnabled)
                    {
                        // Product-level wizard: no configuration is passed and
                        // isConfigurationSelection is false, and the wizard opens on the
                        // ConfigMgrRetention tab.
                        return await OpenConfigurationWizard(
                            product,
                            null,
                            CalteVan.ViewModel.ConfigurationWizard.ConfigurationWizardTab.ConfigMgrRetention,
                            context,
                            isConfigurationSelection: false);
                    }

                    // The dialog is built around this object, and the six retention values are
                    // read back from it after the dialog closes. Whatever the dialog leaves in
                    // currentRco is what gets written.
                    RightClickOptions currentRco = ResolveProductRco(product, context);
                    // The core-settings upgrade delay is passed to the dialog next to the RCO,
                    // separately from the per-node SccmAppUpgradeDelay.
                    int coreDelayAppUpgrade = _coreSettingsService.GetCoreSettings().DelayAppUpgrade;

                    CalteVan.View.ConfigMgr.ConfigMgrAppRetentionOptionsView dialog =
                        _subFormFactory.CreateConfigMgrAppRetentionOptionsView(currentRco, coreDelayAppUpgrade);
                    // ShowDialog returns a nullable bool. Only true counts as acceptance; false
                    // and null both fall through to the Cancelled return at the end.
                    bool? result = dialog.ShowDialog();

                    if (result == true)
                    {
                        // Copies exactly six retention fields into the product overlay. Other
                        // RightClickOptions fields on the overlay are left as they were.
                        WriteProductOverlay(product, context, rco =>
                        {
                            rco.SccmAppUpdateMode = currentRco.SccmAppUpdateMode;
                            rco.EnableSccmAppRetention = currentRco.EnableSccmAppRetention;
                            rco.SccmAppRetentionRange = currentRco.SccmAppRetentionRange;
                            rco.SccmAppRetentionRemoveAdminCategories = currentRco.SccmAppRetentionRemoveAdminCategories;
                            rco.SccmAppRetentionDeleteDeployments = currentRco.SccmAppRetentionDeleteDeployments;
                            rco.SccmAppUpgradeDelay = currentRco.SccmAppUpgradeDelay;
                        });
                        return ContextMenuActionResult.SuccessWithChanges();
                    }
                }
                else if (selectedItem is Vendor vendor)
                {
                    // Vendor branch: edits the vendor-level options, then cascades the same values
                    // to each of the vendor's products.
                    RightClickOptions currentRco = ResolveVendorRco(vendor, context);
                    int coreDelayAppUpgrade = _coreSettingsService.GetCoreSettings().DelayAppUpgrade;

                    CalteVan.View.ConfigMgr.ConfigMgrAppRetentionOptionsView dialog =
                        _subFormFactory.CreateConfigMgrAppRetentionOptionsView(currentRco, coreDelayAppUpgrade);
                    bool? result = dialog.ShowDialog();

                    if (result == true)
                    {
                        // The accepted values are snapshotted into locals once. The vendor overlay
                        // and every product overlay then receive identical values, regardless of
                        // what the overlay writes do to currentRco.
                        PelbeFen.Enums.UpdateMode uMode = currentRco.SccmAppUpdateMode;
                        bool? uRetention = currentRco.EnableSccmAppRetention;
                        int? uRange = currentRco.SccmAppRetentionRange;
                        bool? uRem = currentRco.SccmAppRetentionRemoveAdminCategories;
                        bool? uDel = currentRco.SccmAppRetentionDeleteDeployments;
                        int? uDelay = currentRco.SccmAppUpgradeDelay;

                        WriteVendorOverlay(vendor, context, rco =>
                        {
                            rco.SccmAppUpdateMode = uMode;
                            rco.EnableSccmAppRetention = uRetention;
                            rco.SccmAppRetentionRange = uRange;
                            rco.SccmAppRetentionRemoveAdminCategories = uRem;
                            rco.SccmAppRetentionDeleteDeployments = uDel;
                            rco.SccmAppUpgradeDelay = uDelay;
                        });

                        // Product-level retention values are overwritten, not merged. For a vendor
                        // with 3 products, the accepted dialog results in 4 overlay writes (1
                        // vendor plus 3 products).
                        foreach (Product p in vendor.Products)
                        {
                            WriteProductOverlay(p, context, rco =>
                            {
                                rco.SccmAppUpdateMode = uMode;
                                rco.EnableSccmAppRetention = uRetention;
                                rco.SccmAppRetentionRange = uRange;
                                rco.SccmAppRetentionRemoveAdminCategories = uRem;
                                rco.SccmAppRetentionDeleteDeployments = uDel;
                                rco.SccmAppUpgradeDelay = uDelay;
                            });
                        }

                        return ContextMenuActionResult.SuccessWithChanges();
                    }
                }
                else if (selectedItem is AllVendors allVendors)
                {
                    // All-vendors branch: cascades two levels, to each vendor and then each of
                    // that vendor's products.
                    RightClickOptions currentRco = ResolveAllVendorsRco(allVendors, context);
                    int coreDelayAppUpgrade = _coreSettingsService.GetCoreSettings().DelayAppUpgrade;

                    CalteVan.View.ConfigMgr.ConfigMgrAppRetentionOptionsView dialog =
                        _subFormFactory.CreateConfigMgrAppRetentionOptionsView(currentRco, coreDelayAppUpgrade);
                    bool? result = dialog.ShowDialog();

                    if (result == true)
                    {
                        // Same snapshot as in the vendor branch, so all three levels of writes
                        // share one set of values.
                        PelbeFen.Enums.UpdateMode uMode = currentRco.SccmAppUpdateMode;
                        bool? uRetention = currentRco.EnableSccmAppRetention;
                        int? uRange = currentRco.SccmAppRetentionRange;
                        bool? uRem = currentRco.SccmAppRetentionRemoveAdminCategories;
                        bool? uDel = currentRco.SccmAppRetentionDeleteDeployments;
                        int? uDelay = currentRco.SccmAppUpgradeDelay;

                        WriteAllVendorsOverlay(allVendors, context, rco =>
                        {
                            rco.SccmAppUpdateMode = uMode;
                            rco.EnableSccmAppRetention = uRetention;
                            rco.SccmAppRetentionRange = uRange;
                            rco.SccmAppRetentionRemoveAdminCategories = uRem;
                            rco.SccmAppRetentionDeleteDeployments = uDel;
                            rco.SccmAppUpgradeDelay = uDelay;
                        });

                        // With 2 vendors of 3 products each, an accepted dialog performs 1 + 2 + 6
                        // = 9 overlay writes, all with the same six values.
                        foreach (Vendor v in allVendors.Vendors)
                        {
                            WriteVendorOverlay(v, context, rco =>
                            {
                                rco.SccmAppUpdateMode = uMode;
                                rco.EnableSccmAppRetention = uRetention;
                                rco.SccmAppRetentionRange = uRange;
                                rco.SccmAppRetentionRemoveAdminCategories = uRem;
                                rco.SccmAppRetentionDeleteDeployments = uDel;
                                rco.SccmAppUpgradeDelay = uDelay;
                            });

                            foreach (Product p in v.Products)
                            {
                                WriteProductOverlay(p, context, rco =>
                                {
                                    rco.SccmAppUpdateMode = uMode;
                                    rco.EnableSccmAppRetention = uRetention;
                                    rco.SccmAppRetentionRange = uRange;
                                    rco.SccmAppRetentionRemoveAdminCategories = uRem;
                                    rco.SccmAppRetentionDeleteDeployments = uDel;
                                    rco.SccmAppUpgradeDelay = uDelay;
                                });
                            }
                        }

                        return ContextMenuActionResult.SuccessWithChanges();
                    }
                }
                else if (selectedItem is ProductConfigurationSelection configSelection)
                {
                    // Same flag as the product branch, checked again here because this branch is
                    // reached separately.
                    bool wizardEnabled = await _featureManagerService.GetFeatureEnablement(
                        PelbeFen.Enums.FeatureFlags.wizardUpdateRetention);

                    if (wizardEnabled)
                    {
                        // Opens the wizard for the selection's parent product with the selected
                        // configuration, and isConfigurationSelection set to true.
                        return await OpenConfigurationWizard(
                            configSelection.Product,
                            configSelection.Configuration,
                            CalteVan.ViewModel.ConfigurationWizard.ConfigurationWizardTab.ConfigMgrRetention,
                            context,
                            isConfigurationSelection: true);
                    }

                    // Resolve the selected configuration's RCO and route through the shared legacy dialog.
                    Product product = configSelection.Product;
                    ProductConfiguration configuration = configSelection.Configuration;

                    // The dialog is seeded from the configuration's own options rather than the
                    // product's, so edits stay scoped to that configuration.
                    RightClickOptions currentRco = ResolveConfigurationRco(product, configuration, context);
                    int coreDelayAppUpgrade = _coreSettingsService.GetCoreSettings().DelayAppUpgrade;

                    CalteVan.View.ConfigMgr.ConfigMgrAppRetentionOptionsView dialog =
                        _subFormFactory.CreateConfigMgrAppRetentionOptionsView(currentRco, coreDelayAppUpgrade);
                    bool? result = dialog.ShowDialog();

                    if (result == true)
                    {
                        // Only the configuration overlay is written. The parent product's
                        // retention settings are not touched.
                        WriteConfigurationOverlay(product, configuration, context, rco =>
                        {
                            rco.SccmAppUpdateMode = currentRco.SccmAppUpdateMode;
                            rco.EnableSccmAppRetention = currentRco.EnableSccmAppRetention;
                            rco.SccmAppRetentionRange = currentRco.SccmAppRetentionRange;
                            rco.SccmAppRetentionRemoveAdminCategories = currentRco.SccmAppRetentionRemoveAdminCategories;
                            rco.SccmAppRetentionDeleteDeployments = currentRco.SccmAppRetentionDeleteDeployments;
                            rco.SccmAppUpgradeDelay = currentRco.SccmAppUpgradeDelay;
                        });
                        return ContextMenuActionResult.SuccessWithChanges();
                    }
                }

                // Reached when the dialog was not accepted or the selected item matched none of
                // the four types.
                return ContextMenuActionResult.Cancelled();
            }
            catch (Exception ex)
            {
                // The message is shown to the user and also carried in the Failed result.
                _messageDialogService.ShowError($"Error managing app update and retention: {ex.Message}", "Error", MessageDialogButton.OK);
                return ContextMenuActionResult.Failed(ex.Message);
            }
        }

        /// <summary>
        /// Legacy Custom App Properties dialog for a product or a configuration selection.
        /// </summary>
        private ContextMenuActionResult OnManageCustomAppProperties(object selectedItem, ContextMenuActionContext context)
        {
            // Synchronous counterpart for custom app properties. Any exception, including ones
            // from the configuration branch it delegates to, is shown in an error dialog and
            // turned into Failed.
            try
            {
                if (selectedItem is Product product)
                {
                    // Seeds the dialog from the product's own CustomName and from the first
                    // DisplayInfoCollection entry, so the product is assumed to have at least one
                    // display-info entry. A null ProductId passes null instead of a string.
                    CustomAppPropertiesView customAppView = _subFormFactory.CreateConfigMgrCustomAppPropertiesView(
                        product.RightClickOptions.CustomName,
                        product.DisplayInfoCollection[0].CustomLocalizedName,
                        product.DisplayInfoCollection[0].CustomLocalizedDescription,
                        product.DisplayInfoCollection[0].CustomLocalizedIcon,
                        product.DisplayInfoCollection[0].Description,
                        context.ProductType,
                        product.ProductId?.ToString());
                    // As above, only an explicit true from ShowDialog applies changes.
                    bool? result = customAppView.ShowDialog();

                    if (result == true)
                    {
                        // The view's DataContext is assumed to be a CustomAppPropertiesViewModel.
                        // A different type throws InvalidCastException, which the catch below
                        // reports.
                        CustomAppPropertiesViewModel viewModel = (CustomAppPropertiesViewModel)customAppView.DataContext;
                        // Applies the dialog's values directly to the in-memory product before the
                        // overlay write for CustomName.
                        viewModel.ApplyToConfigMgrProduct(product);
                        // Null or whitespace-only names become the empty string; others are
                        // trimmed. For example, "  Foo  " gives "Foo" and "   " gives "".
                        string customName = string.IsNullOrWhiteSpace(viewModel.CustomName) ? string.Empty : viewModel.CustomName.Trim();
                        WriteProductOverlay(product, context, rco =>
                        {
                            rco.CustomName = customName;
                        });
                        return ContextMenuActionResult.SuccessWithChanges();
                    }
                    // Dialog closed without acceptance: nothing is written.
                    return ContextMenuActionResult.Cancelled();
                }
                else if (selectedItem is ProductConfigurationSelection configSelection)
                {
                    // Configuration selections go to a separate method that has no try block of
                    // its own and relies on this catch.
                    return ManageCustomAppPropertiesForConfiguration(configSelection, context);
                }

                return ContextMenuActionResult.Cancelled();
            }
            catch (Exception ex)
            {
                _messageDialogService.ShowError($"Error managing custom app properties: {ex.Message}", "Error", MessageDialogButton.OK);
                return ContextMenuActionResult.Failed(ex.Message);
            }
        }

        /// <summary>
        /// Per-Configuration branch of Custom App Properties. Mirrors the Product branch but reads/writes
        /// the per-Config RightClickOptions. Display fields (CustomLocalizedName,
        /// CustomLocalizedDescription, CustomLocalizedIcon) live on Product.DisplayInfoCollection[0],
        /// so the apply step writes them to the parent Product even for Config-level edits.
        /// </summary>
        private ContextMenuActionResult ManageCustomAppPropertiesForConfiguration(
            ProductConfigurationSelection selection, ContextMenuActionContext context)
        {
            // Runs only through OnManageCustomAppProperties, whose catch handles any exception
            // thrown here.
            Product product = selection.Product;
            ProductConfiguration configuration = selection.Configuration;

            // Seeds CustomName from the configuration's resolved options instead of the product's
            // RightClickOptions. Display fields still come from the parent product.
            RightClickOptions currentRco = ResolveConfigurationRco(product, configuration, context);

            CustomAppPropertiesView customAppView = _subFormFactory.CreateConfigMgrCustomAppPropertiesView(
                currentRco.CustomName,
                product.DisplayInfoCollection[0].CustomLocalizedName,
                product.DisplayInfoCollection[0].CustomLocalizedDescription,
                product.DisplayInfoCollection[0].CustomLocalizedIcon,
                product.DisplayInfoCollection[0].Description,
                context.ProductType,
                product.ProductId?.ToString());
            // Only true applies changes; false or null return Cancelled at the end.
            bool? result = customAppView.ShowDialog();

            if (result == true)
            {
                // Same cast assumption as the product branch. This branch then calls the
                // display-info-only apply method rather than ApplyToConfigMgrProduct.
                CustomAppPropertiesViewModel viewModel = (CustomAppPropertiesViewModel)customAppView.DataContext;
                // Display fields write to the PARENT product.
                viewModel.ApplyDisplayInfoToConfigMgrProduct(product);
                // CustomName is per-Configuration — write to the selected Configuration's RCO.
                string customName = string.IsNullOrWhiteSpace(viewModel.CustomName) ? string.Empty : viewModel.CustomName.Trim();
                // The configuration object's own RightClickOptions receives the trimmed name
                // immediately, in addition to the overlay write that follows.
                configuration.RightClickOptions.CustomName = customName;
                // The overlay write repeats the same CustomName for the configuration. No other
                // RCO field is changed.
                WriteConfigurationOverlay(product, configuration, context, rco =>
                {
                    rco.CustomName = customName;
                });
                return ContextMenuActionResult.SuccessWithChanges();
            }
            // Nothing is written when the dialog is not accepted, including the parent product's
            // display info.
            return ContextMenuActionResult.Cancelled();
        }

        #endregion
    }
}
