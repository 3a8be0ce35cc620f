/*
 * Routes a right-click action from the product tree to a handler and turns each outcome into a
 * ContextMenuActionResult. HandleActionAsync checks the type of the selected tree item: a Product,
 * Vendor, AllVendors or ProductConfigurationSelection. It then calls the matching handler; many of
 * these are the "WithWizardGate" variants. The app update and retention handler either opens the
 * configuration wizard on its retention tab when a feature flag is on, or shows a dialog over a
 * resolved rco object. It then writes the dialog's values into overlays, cascading from all
 * vendors to vendors to products. The custom app properties and move application handlers follow
 * the same pattern: check the selection type, show a dialog, write an overlay.
 */
using System;
using System.Threading.Tasks;
using AlroRex.ConfigApi.Client.Interfaces;
using AlroRex.Repositories.Interfaces;
using AlroRex.Services.Interfaces;
using AlroRex.UI.Services;
using AlroRex.Factories;
using CalteVan.DI;
using CalteVan.ViewModel.ProductTree;
using CalteVan.ViewModel.ConfigurationWizard;
using TordeNia;
using static PelbeFen.Enums;
using CalteVan.View;
using AlroRex.Services;

namespace CalteVan.Services
{
    public partial class ProductTreeContextMenuService : IProductTreeContextMenuService
    {
        /// <summary>
        /// Core settings are read only for their DelayAppUpgrade value, which seeds the default
        /// delay days in the retention dialogs below.
        /// </summary>
        private readonly ICoreSettingsService _coreSettingsService;
        private readonly IPackageRepository _packageRepository;
        private readonly ISubFormFactory _subFormFactory;
        private readonly IMessageDialogService _messageDialogService;
        private readonly IFeatureManagerService _featureManagerService;
        /// <summary>
        /// This field and the three after it come from optional constructor parameters, so each may
        /// be null.
        /// </summary>
        private readonly IProgressService _progressService;
        private readonly ILocalContentClient _localContentClient;
        private readonly IProductConfigurationService _productConfigurationService;
        private readonly IConfigurationDeletionService _configurationDeletionService;
        /// <summary>
        /// Null when no logger factory is passed to the constructor, because the factory call uses
        /// a null-conditional operator.
        /// </summary>
        private readonly velveren.Logger.VelverenLogger _logger;

        /// <summary>
        /// The six services before loggerFactory are required and throw ArgumentNullException when
        /// null. The optional parameters default to null and, where stored, are kept as given, so
        /// handlers that use them must cope with null.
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
            // The logger instance is named after the class. The "?." means a null loggerFactory
            // leaves _logger null rather than throwing.
            _logger = loggerFactory?.CreateInstance("ProductTreeContextMenuService");
        }

        /// <summary>
        /// Dispatches one action against context.SelectedItem. Actions that need a specific node
        /// type cast or pattern-match first and return Cancelled when the selection does not fit.
        /// Any exception from a handler, or from a null context, is turned into a Failed result
        /// carrying only the exception message, so callers never see the exception itself.
        /// </summary>
        public async Task<ContextMenuActionResult> HandleActionAsync(ProductTreeContextMenuAction action, ContextMenuActionContext context)
        {
            try
            {
                switch (action)
                {
                    // This handler changes no tree data, so it reports SuccessNoChanges instead of
                    // SuccessWithChanges.
                    case ProductTreeContextMenuAction.LearnMoreAboutRightClick:
                        LearnMoreAboutRightClick();
                        return ContextMenuActionResult.SuccessNoChanges();

                    case ProductTreeContextMenuAction.ShowPackageInfo:
                        return await ShowPackageInfo(context.SelectedItem, context);

                    case ProductTreeContextMenuAction.ShowApplicabilityRules:
                        // The "as" cast yields null for vendor, all-vendors or configuration
                        // nodes, so these actions only run on a plain product and otherwise return
                        // Cancelled.
                        var showApplicabilitySelected = context.SelectedItem as TordeNia.Product;
                        if (showApplicabilitySelected != null)
                        {
                            return await ShowApplicabilityRules(showApplicabilitySelected, context);
                        }
                        return ContextMenuActionResult.Cancelled();

                    case ProductTreeContextMenuAction.ShowDependencies:
                        var showDependenciesSelected = context.SelectedItem as TordeNia.Product;
                        if (showDependenciesSelected != null)
                        {
                            // ShowDependencies is synchronous, so its result is returned without
                            // await, unlike the two neighbouring product-only actions.
                            return ShowDependencies(showDependenciesSelected, context);
                        }
                        return ContextMenuActionResult.Cancelled();

                    case ProductTreeContextMenuAction.ShowLocalContentRepo:
                        return await ShowLocalContentRepoAsync(context);

                    case ProductTreeContextMenuAction.ProductPause:
                        return await ManageProductPauseWithWizardGate(context.SelectedItem, context);

                    case ProductTreeContextMenuAction.RepublishProduct:
                        return ManageRepublish(context.SelectedItem, context);

                    case ProductTreeContextMenuAction.PublishNow:
                        return ManagePublishNow(context.SelectedItem, context);

                    case ProductTreeContextMenuAction.RecreateDetection:
                        return ManageRecreateDetection(context.SelectedItem, context);

                    case ProductTreeContextMenuAction.ManageBlockingProcesses:
                        return await ManageBlockingProcessesWithWizardGate(context.SelectedItem, context);

                    // Adding a command and managing a command share one handler. The action value
                    // itself is not passed on, so that handler cannot tell which of the two was
                    // chosen.
                    case ProductTreeContextMenuAction.AddCommand:
                    case ProductTreeContextMenuAction.ManageCommand:
                        return await ManageScriptsWithWizardGate(context.SelectedItem, context);

                    case ProductTreeContextMenuAction.PredefinedScripts:
                        var predefinedScriptsSelected = context.SelectedItem as TordeNia.Product;
                        if (predefinedScriptsSelected != null)
                        {
                            return await PredefinedScriptsWithWizardGate(predefinedScriptsSelected, context);
                        }
                        return ContextMenuActionResult.Cancelled();

                    case ProductTreeContextMenuAction.ModifyCommandLine:
                        return await ModifyCommandLineWithWizardGate(context.SelectedItem, context);

                    case ProductTreeContextMenuAction.ManageMstFile:
                        return await ManageMstFileWithWizardGate(context.SelectedItem, context);

                    case ProductTreeContextMenuAction.ManageReturnCodes:
                        return await ManageReturnCodesWithWizardGate(context.SelectedItem, context);

                    case ProductTreeContextMenuAction.DeleteShortcut:
                        return ToggleDeleteShortcut(context.SelectedItem, context);

                    case ProductTreeContextMenuAction.DisableSelfUpdater:
                        return ToggleDisableSelfUpdater(context.SelectedItem, context);

                    case ProductTreeContextMenuAction.ExcludeFromAutoEnroll:
                        return ToggleAutoEnroll(context.SelectedItem, context);

                    case ProductTreeContextMenuAction.IsFeaturedApp:
                        // A plain product is checked first and goes to the product toggle; a
                        // configuration node goes to its own toggle. Any other node type, such as
                        // a vendor, is cancelled.
                        if (context.SelectedItem is TordeNia.Product fProduct)
                        {
                            return ToggleFeaturedApp(fProduct, context);
                        }

                        if (context.SelectedItem is ProductConfigurationSelection configFeaturedSel)
                        {
                            return ToggleFeaturedAppForConfiguration(configFeaturedSel, context);
                        }
                        return ContextMenuActionResult.Cancelled();

                    case ProductTreeContextMenuAction.ManageSccmCategories:
                        return await ManageSccmCategoriesWithWizardGate(context.SelectedItem, context);

                    case ProductTreeContextMenuAction.ManageSccmRoleScopeTags:
                        return await ManageSccmRoleScopeTagsWithWizardGate(context.SelectedItem, context);

                    case ProductTreeContextMenuAction.ManageSccmContentDistribution:
                        return await ManageSccmContentDistributionWithWizardGate(context.SelectedItem, context);

                    case ProductTreeContextMenuAction.ManageAppExperience:
                        return await ManageAppExperienceWithWizardGate(context.SelectedItem, context);

                    case ProductTreeContextMenuAction.SetInstallBehavior:
                        return OnSetInstallBehavior(context.SelectedItem, context);

                    case ProductTreeContextMenuAction.MoveApplication:
                        return await MoveApplicationWithWizardGate(context.SelectedItem, context);

                    case ProductTreeContextMenuAction.CustomAppProperties:
                        return await CustomAppPropertiesWithWizardGate(context.SelectedItem, context);

                    case ProductTreeContextMenuAction.SccmAppUpdateAndRetention:
                        return await OnManageSccmAppUpdateAndRetention(context.SelectedItem, context);

                    case ProductTreeContextMenuAction.ManageLogging:
                        return await ManageLoggingWithWizardGate(context.SelectedItem, context);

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

                    case ProductTreeContextMenuAction.ManageDynamicAssignments:
                        return ManageIntuneDynamicAssignments(context);

                    // The boolean is the metadata-only flag: false switches to full content here,
                    // and true in the next case switches to metadata-only.
                    case ProductTreeContextMenuAction.SwitchToFullContent:
                        return ToggleMetadataOption(context.SelectedItem, false, context);

                    case ProductTreeContextMenuAction.SwitchToMetadataOnly:
                        return ToggleMetadataOption(context.SelectedItem, true, context);

                    case ProductTreeContextMenuAction.NewConfiguration:
                        // For a configuration node the new configuration is created from its
                        // parent product, so both node kinds end up calling the same product
                        // overload.
                        if (context.SelectedItem is TordeNia.Product newConfigProduct)
                        {
                            return await NewConfiguration(newConfigProduct, context);
                        }
                        if (context.SelectedItem is ProductConfigurationSelection newConfigSel)
                        {
                            return await NewConfiguration(newConfigSel.Product, context);
                        }
                        return ContextMenuActionResult.Cancelled();
                    // Unlike NewConfiguration, a configuration node is passed whole to a separate
                    // overload rather than reduced to its product.
                    case ProductTreeContextMenuAction.DuplicateAsConfiguration:
                        if (context.SelectedItem is TordeNia.Product dupProduct)
                        {
                            return DuplicateAsConfiguration(dupProduct, context);
                        }
                        if (context.SelectedItem is ProductConfigurationSelection dupConfigSel)
                        {
                            return DuplicateAsConfiguration(dupConfigSel, context);
                        }
                        return ContextMenuActionResult.Cancelled();
                    case ProductTreeContextMenuAction.DeleteConfiguration:
                        // Only configuration nodes can be deleted through this action; a selected
                        // product returns Cancelled.
                        if (context.SelectedItem is ProductConfigurationSelection deleteConfigSel)
                        {
                            return await DeleteConfiguration(deleteConfigSel, context);
                        }
                        return ContextMenuActionResult.Cancelled();
                    case ProductTreeContextMenuAction.ManageConfigurations:
                        // A product node passes null as the configuration, while a configuration
                        // node passes its parent product together with the selected configuration.
                        if (context.SelectedItem is TordeNia.Product product)
                        {
                            return await ManageConfigurations(product, context, null);
                        }
                        if (context.SelectedItem is ProductConfigurationSelection configSel)
                        {
                            return await ManageConfigurations(configSel.Product, context, configSel.Configuration);
                        }
                        return ContextMenuActionResult.Cancelled();

                    // Actions without a case here, including any enum values added later, fall
                    // through to Cancelled and do nothing.
                    default:
                        return ContextMenuActionResult.Cancelled();
                }
            }
            catch (Exception ex)
            {
                // Only ex.Message reaches the result; the stack trace and inner exceptions are
                // dropped here.
                return ContextMenuActionResult.Failed(ex.Message);
            }
        }

        // ==================== SCCM Actions ====================

        private async Task<ContextMenuActionResult> OnManageSccmAppUpdateAndRetention(object selectedItem, ContextMenuActionContext context)
        {
            // Each branch below returns SuccessWithChanges only when its dialog returns true. A
            // dialog returning false or null, or a selection of any other type, falls through to
            // the final Cancelled.
            try
            {
                // A product node either opens the wizard or shows the retention dialog and writes
                // only the product overlay.
                if (selectedItem is TordeNia.Product product)
                {
                    // When the feature flag is on, delegate to the embedded wizard Retention tab.
                    bool wizardEnabled = await _featureManagerService.GetFeatureEnablement(PelbeFen.Enums.FeatureFlags.AllowMultipleConfigurations);
                    if (wizardEnabled)
                    {
                        // The null configuration opens the wizard at product level, on the
                        // ConfigMgr retention tab; the dialog path below is then skipped entirely.
                        return await OpenConfigurationWizard(product, configuration: null,
                            ConfigurationWizardTab.ConfigMgrRetention, context);
                    }
                    // The resolved rco is handed to the dialog, and the write below copies its
                    // fields back afterwards. The values stored are therefore whatever that object
                    // holds once the dialog closes.
                    var currentRco = ResolveProductRco(product, context);
                    // DelayAppUpgrade from core settings gives the dialog its default delay in
                    // days.
                    var delayDaysDefault = _coreSettingsService.GetCoreSettings().DelayAppUpgrade;
                    var view = _subFormFactory.CreateConfigMgrAppRetentionOptionsView(currentRco, delayDaysDefault);
                    // ShowDialog returns a nullable bool, and only an explicit true counts as
                    // accepted.
                    bool? result = view.ShowDialog();
                    if (result == true)
                    {
                        // The lambda reads currentRco when WriteProductOverlay runs it, not when
                        // it is created. The six update and retention fields are copied onto the
                        // overlay's rco.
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
                else if (selectedItem is TordeNia.Vendor vendor)
                {
                    // A vendor node has no wizard path; the dialog always edits the vendor-level
                    // rco.
                    var vendorRco = ResolveVendorRco(vendor, context);
                    var delayDaysDefault = _coreSettingsService.GetCoreSettings().DelayAppUpgrade;
                    var view = _subFormFactory.CreateConfigMgrAppRetentionOptionsView(vendorRco, delayDaysDefault);
                    bool? result = view.ShowDialog();
                    if (result == true)
                    {
                        // The six values are copied into locals before any overlay is written.
                        // Every lambda below then applies the same snapshot, even if writing an
                        // overlay changes the object vendorRco refers to.
                        var updateMode = vendorRco.SccmAppUpdateMode;
                        var retention = vendorRco.EnableSccmAppRetention;
                        var retentionRange = vendorRco.SccmAppRetentionRange;
                        var removeAdminCategories = vendorRco.SccmAppRetentionRemoveAdminCategories;
                        var deleteDeployments = vendorRco.SccmAppRetentionDeleteDeployments;
                        var upgradeDelay = vendorRco.SccmAppUpgradeDelay;

                        // The vendor overlay is written first, and then each product overlay
                        // receives the same values. A vendor with three products therefore causes
                        // four overlay writes, replacing earlier product-level choices.
                        WriteVendorOverlay(vendor, context, rco =>
                        {
                            rco.SccmAppUpdateMode = updateMode;
                            rco.EnableSccmAppRetention = retention;
                            rco.SccmAppRetentionRange = retentionRange;
                            rco.SccmAppRetentionRemoveAdminCategories = removeAdminCategories;
                            rco.SccmAppRetentionDeleteDeployments = deleteDeployments;
                            rco.SccmAppUpgradeDelay = upgradeDelay;
                        });

                        // A vendor with no products writes only the vendor overlay.
                        foreach (var prod in vendor.Products)
                        {
                            WriteProductOverlay(prod, context, rco =>
                            {
                                rco.SccmAppUpdateMode = updateMode;
                                rco.EnableSccmAppRetention = retention;
                                rco.SccmAppRetentionRange = retentionRange;
                                rco.SccmAppRetentionRemoveAdminCategories = removeAdminCategories;
                                rco.SccmAppRetentionDeleteDeployments = deleteDeployments;
                                rco.SccmAppUpgradeDelay = upgradeDelay;
                            });
                        }

                        return ContextMenuActionResult.SuccessWithChanges();
                    }
                }
                else if (selectedItem is TordeNia.AllVendors allVendors)
                {
                    // The all-vendors node cascades through three levels: its own overlay, each
                    // vendor, then each vendor's products. For two vendors with three and four
                    // products this makes 1 + 2 + 7 = 10 overlay writes, all with the same
                    // snapshot.
                    var allRco = ResolveAllVendorsRco(allVendors, context);
                    var delayDaysDefault = _coreSettingsService.GetCoreSettings().DelayAppUpgrade;
                    var view = _subFormFactory.CreateConfigMgrAppRetentionOptionsView(allRco, delayDaysDefault);
                    bool? result = view.ShowDialog();
                    if (result == true)
                    {
                        // As in the vendor branch, the values are captured into locals once, so
                        // every level gets identical settings.
                        var updateMode = allRco.SccmAppUpdateMode;
                        var retention = allRco.EnableSccmAppRetention;
                        var retentionRange = allRco.SccmAppRetentionRange;
                        var removeAdminCategories = allRco.SccmAppRetentionRemoveAdminCategories;
                        var deleteDeployments = allRco.SccmAppRetentionDeleteDeployments;
                        var upgradeDelay = allRco.SccmAppUpgradeDelay;

                        WriteAllVendorsOverlay(allVendors, context, rco =>
                        {
                            rco.SccmAppUpdateMode = updateMode;
                            rco.EnableSccmAppRetention = retention;
                            rco.SccmAppRetentionRange = retentionRange;
                            rco.SccmAppRetentionRemoveAdminCategories = removeAdminCategories;
                            rco.SccmAppRetentionDeleteDeployments = deleteDeployments;
                            rco.SccmAppUpgradeDelay = upgradeDelay;
                        });

                        // Each vendor overlay is written before its products' overlays, so within
                        // a vendor the order matches the vendor branch above.
                        foreach (var ven in allVendors.Vendors)
                        {
                            WriteVendorOverlay(ven, context, rco =>
                            {
                                rco.SccmAppUpdateMode = updateMode;
                                rco.EnableSccmAppRetention = retention;
                                rco.SccmAppRetentionRange = retentionRange;
                                rco.SccmAppRetentionRemoveAdminCategories = removeAdminCategories;
                                rco.SccmAppRetentionDeleteDeployments = deleteDeployments;
                                rco.SccmAppUpgradeDelay = upgradeDelay;
                            });
                            foreach (var prod in ven.Products)
                            {
                                WriteProductOverlay(prod, context, rco =>
                                {
                                    rco.SccmAppUpdateMode = updateMode;
                                    rco.EnableSccmAppRetention = retention;
                                    rco.SccmAppRetentionRange = retentionRange;
                                    rco.SccmAppRetentionRemoveAdminCategories = removeAdminCategories;
                                    rco.SccmAppRetentionDeleteDeployments = deleteDeployments;
                                    rco.SccmAppUpgradeDelay = upgradeDelay;
                                });
                            }
                        }

                        return ContextMenuActionResult.SuccessWithChanges();
                    }
                }
                else if (selectedItem is ProductConfigurationSelection configSelection)
                {
                    // When the feature flag is on, delegate to the embedded wizard Retention tab.
                    bool wizardEnabled = await _featureManagerService.GetFeatureEnablement(PelbeFen.Enums.FeatureFlags.AllowMultipleConfigurations);
                    if (wizardEnabled)
                    {
                        // This passes the selected configuration, so the wizard opens on that
                        // configuration's retention tab rather than at product level.
                        return await OpenConfigurationWizard(configSelection.Product,
                            configSelection.Configuration,
                            ConfigurationWizardTab.ConfigMgrRetention,
                            context);
                    }
                    var configProduct = configSelection.Product;
                    var configuration = configSelection.Configuration;
                    // The rco is resolved for this product and configuration pair, so the dialog
                    // edits configuration-level values.
                    var configRco = ResolveConfigurationRco(configProduct, configuration, context);
                    var delayDaysDefault = _coreSettingsService.GetCoreSettings().DelayAppUpgrade;
                    var view = _subFormFactory.CreateConfigMgrAppRetentionOptionsView(configRco, delayDaysDefault);
                    bool? result = view.ShowDialog();
                    if (result == true)
                    {
                        // Only the configuration overlay is written here; the product and vendor
                        // overlays are left unchanged.
                        WriteConfigurationOverlay(configProduct, configuration, context, rco =>
                        {
                            rco.SccmAppUpdateMode = configRco.SccmAppUpdateMode;
                            rco.EnableSccmAppRetention = configRco.EnableSccmAppRetention;
                            rco.SccmAppRetentionRange = configRco.SccmAppRetentionRange;
                            rco.SccmAppRetentionRemoveAdminCategories = configRco.SccmAppRetentionRemoveAdminCategories;
                            rco.SccmAppRetentionDeleteDeployments = configRco.SccmAppRetentionDeleteDeployments;
                            rco.SccmAppUpgradeDelay = configRco.SccmAppUpgradeDelay;
                        });
                        return ContextMenuActionResult.SuccessWithChanges();
                    }
                }

                // Reached when no selection type matched or when the chosen dialog was not
                // accepted with true.
                return ContextMenuActionResult.Cancelled();
            }
            catch (Exception ex)
            {
                // Unlike the dispatcher's catch, this handler also shows an error dialog before
                // returning Failed. The user therefore sees the message even though the exception
                // is not rethrown.
                _messageDialogService.ShowError(
                    $"Error managing app update and retention: {ex.Message}",
                    "Error", MessageDialogButton.OK);
                return ContextMenuActionResult.Failed(ex.Message);
            }
        }

        /// <summary>
        /// Shows the custom app properties dialog for a product, or hands a configuration node to
        /// ManageCustomAppPropertiesForConfiguration. The product's localized fields all come from
        /// DisplayInfoCollection[0], so an empty collection throws, and the catch below shows an
        /// error and returns Failed.
        /// </summary>
        private ContextMenuActionResult OnManageCustomAppProperties(object selectedItem, ContextMenuActionContext context)
        {
            try
            {
                if (selectedItem is TordeNia.Product product)
                {
                    // The view is seeded with the product-level custom name from
                    // RightClickOptions, the first display-info entry's custom values and
                    // description, the context's product type, and the product id as a string or
                    // null.
                    var view = _subFormFactory.CreateConfigMgrCustomAppPropertiesView(
                        product.RightClickOptions.CustomName,
                        product.DisplayInfoCollection[0].CustomLocalizedName,
                        product.DisplayInfoCollection[0].CustomLocalizedDescription,
                        product.DisplayInfoCollection[0].CustomLocalizedIcon,
                        product.DisplayInfoCollection[0].Description,
                        context.ProductType,
                        product.ProductId?.ToString());

                    bool? result = view.ShowDialog();
                    if (result == true)
                    {
                        // The cast assumes the view's DataContext is a
                        // CustomAppPropertiesViewModel; any other type throws
                        // InvalidCastException, which is caught below.
                        var viewModel = (CalteVan.ViewModel.CustomAppPropertiesViewModel)view.DataContext;

                        // Apply name changes to the product model immediately
                        viewModel.ApplyToConfigMgrProduct(product);

                        // Whitespace-only or null names become the empty string, and others are
                        // trimmed. For example, "  My App  " becomes "My App" and "   " becomes
                        // "".
                        var customName = string.IsNullOrWhiteSpace(viewModel.CustomName) ? string.Empty : viewModel.CustomName.Trim();
                        // Besides the changes applied to the product model above, the trimmed name
                        // is also stored in the product overlay.
                        WriteProductOverlay(product, context, rco => rco.CustomName = customName);

                        return ContextMenuActionResult.SuccessWithChanges();
                    }
                    return ContextMenuActionResult.Cancelled();
                }
                else if (selectedItem is ProductConfigurationSelection configSelection)
                {
                    // A configuration node takes a separate path that seeds the name from the
                    // configuration and keeps product-level names unchanged.
                    return ManageCustomAppPropertiesForConfiguration(configSelection, context);
                }

                return ContextMenuActionResult.Cancelled();
            }
            catch (Exception ex)
            {
                _messageDialogService.ShowError(
                    $"Error managing custom app properties: {ex.Message}",
                    "Error", MessageDialogButton.OK);
                return ContextMenuActionResult.Failed(ex.Message);
            }
        }

        /// <summary>
        /// Configuration variant of the custom properties dialog. It has no try/catch of its own,
        /// so exceptions, such as an empty DisplayInfoCollection or a failed DataContext cast,
        /// reach the catch in OnManageCustomAppProperties.
        /// </summary>
        private ContextMenuActionResult ManageCustomAppPropertiesForConfiguration(
            ProductConfigurationSelection selection, ContextMenuActionContext context)
        {
            var product = selection.Product;
            var configuration = selection.Configuration;

            // The custom name shown in the dialog comes from the configuration's resolved rco, not
            // from product.RightClickOptions. The display texts still come from the product's
            // first display-info entry.
            var currentRco = ResolveConfigurationRco(product, configuration, context);

            var view = _subFormFactory.CreateConfigMgrCustomAppPropertiesView(
                currentRco.CustomName,
                product.DisplayInfoCollection[0].CustomLocalizedName,
                product.DisplayInfoCollection[0].CustomLocalizedDescription,
                product.DisplayInfoCollection[0].CustomLocalizedIcon,
                product.DisplayInfoCollection[0].Description,
                context.ProductType,
                product.ProductId?.ToString());

            bool? result = view.ShowDialog();
            if (result == true)
            {
                var viewModel = (CalteVan.ViewModel.CustomAppPropertiesViewModel)view.DataContext;

                // Config-specific: apply only display info, not product-level name
                viewModel.ApplyDisplayInfoToConfigMgrProduct(product);

                // The same normalization as the product path: null or whitespace becomes the empty
                // string, and anything else is trimmed.
                var customName = string.IsNullOrWhiteSpace(viewModel.CustomName) ? string.Empty : viewModel.CustomName.Trim();
                // The name is set directly on the configuration's RightClickOptions and also
                // written to the configuration overlay on the next line.
                configuration.RightClickOptions.CustomName = customName;

                WriteConfigurationOverlay(product, configuration, context, rco => rco.CustomName = customName);

                return ContextMenuActionResult.SuccessWithChanges();
            }

            return ContextMenuActionResult.Cancelled();
        }

        /// <summary>
        /// Chooses a folder-setting helper from the selection type: product, vendor, all vendors,
        /// then configuration. Other node types return Cancelled. Exceptions from any helper are
        /// shown in an error dialog and returned as Failed.
        /// </summary>
        private ContextMenuActionResult OnMoveApplication(object selectedItem, ContextMenuActionContext context)
        {
            try
            {
                if (selectedItem is TordeNia.Product product)
                {
                    return SetSccmFolderForProduct(product, context);
                }
                else if (selectedItem is TordeNia.Vendor vendor)
                {
                    return SetSccmFolderForVendor(vendor, context);
                }
                else if (selectedItem is TordeNia.AllVendors allVendors)
                {
                    return SetSccmFolderForAllVendors(allVendors, context);
                }
                else if (selectedItem is ProductConfigurationSelection configSelection)
                {
                    return SetSccmFolderForConfiguration(configSelection, context);
                }

                return ContextMenuActionResult.Cancelled();
            }
            catch (Exception ex)
            {
                // Errors here are shown to the user and reported as Failed, matching the other
                // handlers in this file.
                _messageDialogService.ShowError(
                    $"Error moving application: {ex.Message}",
                    "Error", MessageDialogButton.OK);
                return ContextMenuActionResult.Failed(ex.Message);
            }
        }
    }
}
