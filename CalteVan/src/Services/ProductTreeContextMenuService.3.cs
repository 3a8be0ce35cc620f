/*
 * Routes product-tree context-menu actions either to the tabbed configuration wizard or to the
 * older single-purpose dialogs, depending on whether the settings-screen navigation feature flag
 * is enabled. Each gate method checks the runtime type of the selected tree item (a product
 * configuration selection, a product, a vendor or the All Vendors root) and picks the wizard tab
 * that matches the action. The All Vendors wizard path builds the dialog, shows it modally and,
 * when the user confirms with pending changes, hands the view model's commit plan to the commit
 * methods. The commit methods copy one shared base RCO onto the overlays at every level below the
 * selection. The flag is looked up asynchronously inside the branches, so a single call may query
 * it more than once.
 */
using System;
using System.ComponentModel.DataAnnotations;
using System.Linq;
using System.Threading.Tasks;
using System.Windows.Controls;
using evlaDex.Shared.Enums;
using AlroRex.Helpers;
using AlroRex.Helpers.Interfaces;
using AlroRex.Services.Interfaces;
using AlroRex.UI.Services;
using AlroRex.Utilities.Interfaces;
using static PelbeFen.Enums;
using TordeNia;
using TordeNia.Intune;
using CalteVan.DI;
using CalteVan.Services.Interfaces;
using CalteVan.View;
using CalteVan.View.ConfigurationWizard;
using CalteVan.View.Dialogs;
using CalteVan.View.Scripting;
using CalteVan.ViewModel;
using CalteVan.ViewModel.ConfigurationWizard;
using CalteVan.ViewModel.Dialogs;
using CalteVan.ViewModel.Scripting;

namespace CalteVan.Services
{
    public partial class ProductTreeContextMenuService : IProductTreeContextMenuService
    {
        /// <summary>
        /// Opens the wizard for the All Vendors root and turns the dialog outcome into a result. A
        /// null root, a disabled flag or a dismissal with nothing applied gives Cancelled. A
        /// confirmation with no changes gives SuccessNoChanges. Pending or applied changes give
        /// SuccessWithChanges.
        /// </summary>
        private async Task<ContextMenuActionResult> OpenConfigurationWizardForAllVendors(AllVendors allVendors, ConfigurationWizardTab initialTab, ContextMenuActionContext context)
        {
            // Exceptions from the flag lookup, the settings read, the view factory, the dialog and
            // the commit are all caught below. They are reported to the user and returned as
            // Failed, so callers of this method never see a throw.
            try
            {
                // A null root cancels rather than throws, unlike the commit methods, which throw
                // ArgumentNullException.
                if (allVendors == null)
                {
                    return ContextMenuActionResult.Cancelled();
                }

                bool intuneFeatureAvailable;
                bool showConfigMgrTab;
                ConfigurationWizardView configurationWizardView;
                ConfigurationWizardViewModel viewModel;

                // The All Vendors wizard exists only behind this flag. When the flag is off the
                // action cancels and does not fall back to a legacy dialog.
                bool isNavigationEnabled = await _featureManagerService.GetFeatureEnablement(FeatureFlags.Feature274_Enable_SettingsScreenNavigation);
                if (!isNavigationEnabled)
                {
                    return ContextMenuActionResult.Cancelled();
                }

                // The core settings' app-upgrade delay is passed to the wizard as the global delay
                // for every vendor.
                var globalDelay = _coreSettingsService.GetCoreSettings().DelayAppUpgrade;
                // The ConfigMgr tab is shown for the three listed product types. The same boolean
                // also sets the PSADT default and the ConfigMgr collection-owner argument below.
                showConfigMgrTab = context.ProductType == ProductType.GeneralProductType
                    || context.ProductType == ProductType.KioskModeProductType
                    || context.ProductType == ProductType.KioskModeGeneralProductType;
                // The WSUS tab appears only for a WSUS target. The Intune tab appears for both
                // Intune and ConfigMgrNoDetect targets, so a General product type with a
                // ConfigMgrNoDetect target shows both the ConfigMgr and Intune tabs.
                bool showWsusTab = context.SupportedProductTarget == SupportedProductTarget.WSUS;
                bool showIntuneTab = context.SupportedProductTarget == SupportedProductTarget.Intune
                                || context.SupportedProductTarget == SupportedProductTarget.ConfigMgrNoDetect;

                // This ends up true only when the Intune tab is shown and the Intune management
                // flag is enabled. Because the second flag is read only when the tab is shown, a
                // WSUS target never queries it.
                intuneFeatureAvailable = showIntuneTab;
                if (intuneFeatureAvailable)
                {
                    intuneFeatureAvailable = await _featureManagerService.GetFeatureEnablement(FeatureFlags.Feature161_Enable_Intune_Management);
                }

                // A cloud package source forces the delete-shortcut, disable-self-update and
                // logging defaults to false, even when All Vendors reports support for them.
                var isCloudPackageSource = context.PackageSource == PackageSource.CloudPackages;
                configurationWizardView = _subFormFactory.CreateConfigurationWizardView(
                    allVendors: allVendors,
                    initialTab: initialTab,
                    configSnapshotCreator: (_) =>
                    {
                        // The snapshot creator ignores its argument and resolves the All Vendors
                        // RCO from the captured root and context each time the wizard invokes it.
                        var baseRco = ResolveAllVendorsRco(allVendors, context);
                        return baseRco;
                    },
                    successColorValidator: HtmlColorHelpers.IsValidColor,
                    globalDelay: globalDelay,
                    showConfigMgrTab: showConfigMgrTab,
                    showWsusTab: showWsusTab,
                    showIntuneTab: showIntuneTab,
                    useProgramDataForLogging: context.UseProgramDataForLogging,
                    productName: "All Vendors",
                    allowUserInstallOrDefault: allVendors.SupportsUserInstall,
                    appEnablePsadtDefault: showConfigMgrTab,
                    appSoftDeployMachineRebootDefault: false,
                    supportedProductTarget: context.SupportedProductTarget,
                    productType: context.ProductType,
                    currentTenant: context.CurrentTenant,
                    showAppSettingsTab: false,
                    configMgrCollectionOwner: showConfigMgrTab,
                    intuneCollectionOwner: showIntuneTab,
                    intuneCollectionOwnerFeatureAvailable: intuneFeatureAvailable,
                    isMultitenant: context.IsMultitenantEnabled,
                    supportDeleteDesktopShortcutDefault: allVendors.SupportDeleteDesktopShortcut && !isCloudPackageSource,
                    supportDisableSelfUpdateDefault: allVendors.SupportDisableSelfUpdate && !isCloudPackageSource,
                    supportsLoggingDefault: allVendors.SupportsLogging && !isCloudPackageSource
                );

                // The view's DataContext is cast directly to the wizard view model. Any other
                // DataContext type throws InvalidCastException, which the catch below reports as
                // Failed.
                viewModel = (ConfigurationWizardViewModel)configurationWizardView.DataContext;

                // ShowDialog blocks until the wizard closes. Only true counts as confirmation;
                // false and null both take the dismissal path at the end.
                bool? wizardResult = configurationWizardView.ShowDialog();
                if (wizardResult == true)
                {
                    // The user confirmed but nothing is pending and nothing was applied during the
                    // session, so no commit runs.
                    if (!viewModel.HasPendingChanges && !viewModel.HasAppliedChanges)
                    {
                        return ContextMenuActionResult.SuccessNoChanges();
                    }

                    // Only pending changes are committed here. Applied changes alone are not
                    // written again, but they still make the result SuccessWithChanges.
                    if (viewModel.HasPendingChanges)
                    {
                        var plan = viewModel.BuildCommitPlan();
                        CommitConfigurationWizardForAllVendors(allVendors, plan, context);
                    }

                    return ContextMenuActionResult.SuccessWithChanges();
                }

                // Even when the dialog is dismissed, changes already applied in the session are
                // reported as SuccessWithChanges rather than Cancelled.
                return viewModel.HasAppliedChanges
                    ? ContextMenuActionResult.SuccessWithChanges()
                    : ContextMenuActionResult.Cancelled();
            }
            catch (Exception exception)
            {
                // The raw exception message is shown in the dialog and also carried in the Failed
                // result.
                _messageDialogService.ShowError($"Error opening the configuration wizard for all vendors: {exception.Message}", "Error");
                return ContextMenuActionResult.Failed(exception.Message);
            }
        }

        /// <summary>
        /// Persists the bulk RCO assembled by <see cref="ConfigurationWizardViewModel.BuildCommitPlan"/>
        /// to a single vendor's overlay and to the overlay of every one of the vendor's products.
        /// Only wizard-managed fields are copied (see <see cref="CopyWizardManagedFields"/>).
        /// </summary>
        public void CommitConfigurationWizardForVendor(Vendor vendor, ConfigurationWizardCommitPlan plan, ContextMenuActionContext context)
        {
            // Null arguments throw here, whereas a null BaseRco below is treated as nothing to
            // write.
            if (vendor == null)
            {
                throw new ArgumentNullException(nameof(vendor));
            }

            if (plan == null)
            {
                throw new ArgumentNullException(nameof(plan));
            }

            // With no base RCO the method returns without touching any overlay, vendor or product.
            if (plan.BaseRco == null)
            {
                return;
            }

            // The vendor overlay is written first, then each product's overlay. Every write
            // receives a callback that copies the wizard-managed fields from the same base RCO
            // onto the target, so a vendor with three products gets four overlay writes.
            WriteVendorOverlay(vendor, context, target => CopyWizardManagedFields(plan.BaseRco, target));
            foreach (var product in vendor.Products)
            {
                WriteProductOverlay(product, context, target => CopyWizardManagedFields(plan.BaseRco, target));
            }
        }

        /// <summary>
        /// Applies a single shared bulk RCO assembled by <see cref="ConfigurationWizardViewModel.BuildCommitPlan"/>
        /// to every target under an All Vendors selection: the top-level overlay, each vendor overlay and
        /// each product overlay. Only wizard-managed fields are copied (see <see cref="CopyWizardManagedFields"/>).
        /// </summary>
        public void CommitConfigurationWizardForAllVendors(AllVendors allVendors, ConfigurationWizardCommitPlan plan, ContextMenuActionContext context)
        {
            // Null arguments throw here. A null BaseRco below silently skips all writes.
            if (allVendors == null)
            {
                throw new ArgumentNullException(nameof(allVendors));
            }

            if (plan == null)
            {
                throw new ArgumentNullException(nameof(plan));
            }

            if (plan.BaseRco == null)
            {
                return;
            }

            // Writes go top down: first the All Vendors overlay, then each vendor followed by that
            // vendor's products. Two vendors with three and one products produce 1 + 2 + 4 = 7
            // writes, all fed from the same base RCO.
            WriteAllVendorsOverlay(allVendors, context, target => CopyWizardManagedFields(plan.BaseRco, target));

            foreach (var vendor in allVendors.Vendors)
            {
                WriteVendorOverlay(vendor, context, target => CopyWizardManagedFields(plan.BaseRco, target));
                foreach (var product in vendor.Products)
                {
                    WriteProductOverlay(product, context, target => CopyWizardManagedFields(plan.BaseRco, target));
                }
            }
        }

        /// <summary>
        /// Pause has no dedicated wizard tab, so the wizard path opens the General tab, passing the
        /// selected configuration when there is one. Items other than a configuration selection or
        /// a product are cancelled.
        /// </summary>
        private async Task<ContextMenuActionResult> ManageProductPauseWithWizardGate(object selectedItem, ContextMenuActionContext context)
        {
            if (selectedItem is ProductConfigurationSelection configSelection &&
                await _featureManagerService.GetFeatureEnablement(FeatureFlags.Feature274_Enable_SettingsScreenNavigation))
            {
                return await OpenConfigurationWizard(configSelection.Product, configSelection.Configuration, ConfigurationWizardTab.General, context);
            }

            // This branch runs for a configuration selection only when the flag is off. When the
            // flag is on, the short-circuited check above has already returned.
            if (selectedItem is ProductConfigurationSelection selection)
            {
                return ManageProductPauseForConfiguration(selection, context);
            }

            if (selectedItem is Product product)
            {
                if (await _featureManagerService.GetFeatureEnablement(FeatureFlags.Feature274_Enable_SettingsScreenNavigation))
                {
                    return await OpenConfigurationWizard(product, null, ConfigurationWizardTab.General, context);
                }

                // A product with the flag off goes to the legacy product pause dialog.
                return ManageProductPause(product, context);
            }

            return ContextMenuActionResult.Cancelled();
        }

        /// <summary>
        /// The checks are ordered so that a wizard opens for a configuration selection or a product
        /// whenever the flag is on. The legacy product and configuration dialogs are reached only
        /// when it is off. Vendors, the root and other items are cancelled.
        /// </summary>
        private async Task<ContextMenuActionResult> ManageMstFileWithWizardGate(object selectedItem, ContextMenuActionContext context)
        {
            if (selectedItem is ProductConfigurationSelection configSelection &&
                await _featureManagerService.GetFeatureEnablement(FeatureFlags.Feature274_Enable_SettingsScreenNavigation))
            {
                return await OpenConfigurationWizard(configSelection.Product, configSelection.Configuration, ConfigurationWizardTab.MstFile, context);
            }

            if (selectedItem is Product product &&
                await _featureManagerService.GetFeatureEnablement(FeatureFlags.Feature274_Enable_SettingsScreenNavigation))
            {
                return await OpenConfigurationWizard(product, null, ConfigurationWizardTab.MstFile, context);
            }

            if (selectedItem is Product selectedProduct)
            {
                return ManageMstFile(selectedProduct, context);
            }

            if (selectedItem is ProductConfigurationSelection configSelectionMst)
            {
                return ManageMstFileForConfiguration(configSelectionMst, context);
            }

            return ContextMenuActionResult.Cancelled();
        }

        /// <summary>
        /// Configuration selections reach the wizard only with the flag on. With the flag off they
        /// fall through to Cancelled, because only products have a legacy return-code path.
        /// </summary>
        private async Task<ContextMenuActionResult> ManageReturnCodesWithWizardGate(object selectedItem, ContextMenuActionContext context)
        {
            if (selectedItem is ProductConfigurationSelection configSelection &&
                await _featureManagerService.GetFeatureEnablement(FeatureFlags.Feature274_Enable_SettingsScreenNavigation))
            {
                return await OpenConfigurationWizard(configSelection.Product, configSelection.Configuration, ConfigurationWizardTab.ReturnCodes, context);
            }

            if (selectedItem is Product product)
            {
                if (await _featureManagerService.GetFeatureEnablement(FeatureFlags.Feature274_Enable_SettingsScreenNavigation))
                {
                    return await OpenConfigurationWizard(product, null, ConfigurationWizardTab.ReturnCodes, context);
                }

                // The legacy dialog needs the catalog's default return codes. When they have not
                // loaded, the user sees an error and the action fails without opening the dialog.
                var (catalogLoaded, catalogReturnCodes) = await GetCatalogReturnCodesAsync(product, context);
                if (!catalogLoaded)
                {
                    _messageDialogService.ShowError(
                        $"The default return codes for {product.Name} could not be loaded from the catalog, so return codes cannot be changed right now. Try again once package data has finished loading.",
                        "Return Codes Unavailable");
                    return ContextMenuActionResult.Failed("Catalog return codes could not be loaded.");
                }

                return ManageReturnCodes(product, context, catalogReturnCodes);
            }

            return ContextMenuActionResult.Cancelled();
        }

        /// <summary>
        /// With the flag off, every item type, including a configuration selection, goes to the
        /// legacy logging handler with the raw item. With the flag on, products, vendors and the
        /// root each open their own wizard on the Logging tab.
        /// </summary>
        private async Task<ContextMenuActionResult> ManageLoggingWithWizardGate(object selectedItem, ContextMenuActionContext context)
        {
            if (selectedItem is ProductConfigurationSelection configSelection &&
                await _featureManagerService.GetFeatureEnablement(FeatureFlags.Feature274_Enable_SettingsScreenNavigation))
            {
                return await OpenConfigurationWizard(configSelection.Product, configSelection.Configuration, ConfigurationWizardTab.Logging, context);
            }

            // For a configuration selection with the flag off, this is the second flag query in
            // the same call.
            if (!await _featureManagerService.GetFeatureEnablement(FeatureFlags.Feature274_Enable_SettingsScreenNavigation))
            {
                return ManageLogging(selectedItem, context);
            }

            if (selectedItem is Product product)
            {
                var productResult = await OpenConfigurationWizard(product, null, ConfigurationWizardTab.Logging, context);
                return productResult;
            }

            if (selectedItem is Vendor vendor)
            {
                var vendorResult = await OpenConfigurationWizardForVendor(vendor, ConfigurationWizardTab.Logging, context);
                return vendorResult;
            }

            if (selectedItem is AllVendors allVendors)
            {
                var allVendorsResult = await OpenConfigurationWizardForAllVendors(allVendors, ConfigurationWizardTab.Logging, context);
                return allVendorsResult;
            }

            // Any other item type, with the flag on, still falls back to the legacy logging
            // handler.
            return ManageLogging(selectedItem, context);
        }

        /// <summary>
        /// Only configuration selections and products can open the wizard here. Vendors and the
        /// root go to the legacy WSUS naming handler whether or not the flag is on.
        /// </summary>
        private async Task<ContextMenuActionResult> ManageWsusNamingConventionWithWizardGate(object selectedItem, ContextMenuActionContext context)
        {
            if (selectedItem is ProductConfigurationSelection configSelection &&
                await _featureManagerService.GetFeatureEnablement(FeatureFlags.Feature274_Enable_SettingsScreenNavigation))
            {
                return await OpenConfigurationWizard(configSelection.Product, configSelection.Configuration, ConfigurationWizardTab.Wsus, context);
            }

            if (selectedItem is Product product &&
                await _featureManagerService.GetFeatureEnablement(FeatureFlags.Feature274_Enable_SettingsScreenNavigation))
            {
                var productResult = await OpenConfigurationWizard(product, null, ConfigurationWizardTab.Wsus, context);
                return productResult;
            }

            return ManageWsusNamingConvention(selectedItem, context);
        }

        private async Task<ContextMenuActionResult> ManageIntuneNamingConventionWithWizardGate(object selectedItem, ContextMenuActionContext context)
        {
            // An Intune target selects the Intune tab and every other target selects the ConfigMgr
            // tab. This choice applies to products and configuration selections only.
            var namingConventionTab = context.SupportedProductTarget == SupportedProductTarget.Intune
                ? ConfigurationWizardTab.Intune
                : ConfigurationWizardTab.ConfigMgr;

            if (selectedItem is ProductConfigurationSelection configSelection &&
                await _featureManagerService.GetFeatureEnablement(FeatureFlags.Feature274_Enable_SettingsScreenNavigation))
            {
                return await OpenConfigurationWizard(configSelection.Product, configSelection.Configuration, namingConventionTab, context);
            }

            if (!await _featureManagerService.GetFeatureEnablement(FeatureFlags.Feature274_Enable_SettingsScreenNavigation))
            {
                return ManageIntuneNamingConvention(selectedItem, context);
            }

            if (selectedItem is Product product)
            {
                var productResult = await OpenConfigurationWizard(product, null, namingConventionTab, context);
                return productResult;
            }

            if (selectedItem is Vendor vendor)
            {
                // Vendor and All Vendors selections open the Intune tab regardless of the target,
                // unlike the product paths above.
                var vendorResult = await OpenConfigurationWizardForVendor(vendor, ConfigurationWizardTab.Intune, context);
                return vendorResult;
            }

            if (selectedItem is AllVendors allVendors)
            {
                var allVendorsResult = await OpenConfigurationWizardForAllVendors(allVendors, ConfigurationWizardTab.Intune, context);
                return allVendorsResult;
            }

            // Any other item type, with the flag on, falls back to the legacy naming handler.
            return ManageIntuneNamingConvention(selectedItem, context);
        }

        /// <summary>
        /// Follows the logging gate's pattern. With the flag off everything goes to the legacy
        /// app-experience handler; with it on, each tree level opens its wizard on the App
        /// Experience tab.
        /// </summary>
        private async Task<ContextMenuActionResult> ManageAppExperienceWithWizardGate(object selectedItem, ContextMenuActionContext context)
        {
            if (selectedItem is ProductConfigurationSelection configSelection &&
                await _featureManagerService.GetFeatureEnablement(FeatureFlags.Feature274_Enable_SettingsScreenNavigation))
            {
                return await OpenConfigurationWizard(configSelection.Product, configSelection.Configuration, ConfigurationWizardTab.AppExperience, context);
            }

            if (!await _featureManagerService.GetFeatureEnablement(FeatureFlags.Feature274_Enable_SettingsScreenNavigation))
            {
                return OnManageAppExperience(selectedItem, context);
            }

            if (selectedItem is Product product)
            {
                var productResult = await OpenConfigurationWizard(product, null, ConfigurationWizardTab.AppExperience, context);
                return productResult;
            }

            if (selectedItem is Vendor vendor)
            {
                var vendorResult = await OpenConfigurationWizardForVendor(vendor, ConfigurationWizardTab.AppExperience, context);
                return vendorResult;
            }

            if (selectedItem is AllVendors allVendors)
            {
                var allVendorsResult = await OpenConfigurationWizardForAllVendors(allVendors, ConfigurationWizardTab.AppExperience, context);
                return allVendorsResult;
            }

            return OnManageAppExperience(selectedItem, context);
        }

        /// <summary>
        /// Only configuration selections and products can open the ConfigMgr custom properties tab.
        /// All other items, and all items when the flag is off, go to the legacy handler with the
        /// raw item.
        /// </summary>
        private async Task<ContextMenuActionResult> CustomAppPropertiesWithWizardGate(object selectedItem, ContextMenuActionContext context)
        {
            if (selectedItem is ProductConfigurationSelection configSelection &&
                await _featureManagerService.GetFeatureEnablement(FeatureFlags.Feature274_Enable_SettingsScreenNavigation))
            {
                return await OpenConfigurationWizard(configSelection.Product, configSelection.Configuration, ConfigurationWizardTab.ConfigMgrCustomAppProperties, context);
            }

            if (selectedItem is Product product &&
                await _featureManagerService.GetFeatureEnablement(FeatureFlags.Feature274_Enable_SettingsScreenNavigation))
            {
                var productResult = await OpenConfigurationWizard(product, null, ConfigurationWizardTab.ConfigMgrCustomAppProperties, context);
                return productResult;
            }

            return OnManageCustomAppProperties(selectedItem, context);
        }

        /// <summary>
        /// Wizard checks come first, so the legacy command-line dialogs for products and
        /// configurations run only when the flag is off. Other item types are cancelled.
        /// </summary>
        private async Task<ContextMenuActionResult> ModifyCommandLineWithWizardGate(object selectedItem, ContextMenuActionContext context)
        {
            if (selectedItem is ProductConfigurationSelection configSelection &&
                await _featureManagerService.GetFeatureEnablement(FeatureFlags.Feature274_Enable_SettingsScreenNavigation))
            {
                return await OpenConfigurationWizard(configSelection.Product, configSelection.Configuration, ConfigurationWizardTab.CommandLine, context);
            }

            if (selectedItem is Product product &&
                await _featureManagerService.GetFeatureEnablement(FeatureFlags.Feature274_Enable_SettingsScreenNavigation))
            {
                var productResult = await OpenConfigurationWizard(product, null, ConfigurationWizardTab.CommandLine, context);
                return productResult;
            }

            if (selectedItem is Product selectedProduct)
            {
                return ModifyCommandLine(selectedProduct, context);
            }

            if (selectedItem is ProductConfigurationSelection configSelectionCmd)
            {
                return ModifyCommandLineForConfiguration(configSelectionCmd, context);
            }

            return ContextMenuActionResult.Cancelled();
        }

        /// <summary>
        /// Only products are handled. A configuration selection is cancelled even with the flag on,
        /// since neither the wizard branch nor the legacy branch matches it.
        /// </summary>
        private async Task<ContextMenuActionResult> SetApplicationRequirementsWithWizardGate(object selectedItem, ContextMenuActionContext context)
        {
            if (selectedItem is Product product &&
                await _featureManagerService.GetFeatureEnablement(FeatureFlags.Feature274_Enable_SettingsScreenNavigation))
            {
                var productResult = await OpenConfigurationWizard(product, null, ConfigurationWizardTab.Requirements, context);
                return productResult;
            }

            if (selectedItem is Product selectedProduct)
            {
                return SetApplicationRequirements(selectedProduct, context);
            }

            return ContextMenuActionResult.Cancelled();
        }

        /// <summary>
        /// Same ordering as the command-line gate. The wizard opens on the Scripts tab when the
        /// flag is on, and the legacy scripts dialogs are used otherwise.
        /// </summary>
        private async Task<ContextMenuActionResult> ManageScriptsWithWizardGate(object selectedItem, ContextMenuActionContext context)
        {
            if (selectedItem is ProductConfigurationSelection configSelection &&
                await _featureManagerService.GetFeatureEnablement(FeatureFlags.Feature274_Enable_SettingsScreenNavigation))
            {
                return await OpenConfigurationWizard(configSelection.Product, configSelection.Configuration, ConfigurationWizardTab.Scripts, context);
            }

            if (selectedItem is Product product &&
                await _featureManagerService.GetFeatureEnablement(FeatureFlags.Feature274_Enable_SettingsScreenNavigation))
            {
                return await OpenConfigurationWizard(product, null, ConfigurationWizardTab.Scripts, context);
            }

            if (selectedItem is Product selectedProduct)
            {
                return ManageScripts(selectedProduct, context);
            }

            if (selectedItem is ProductConfigurationSelection configSelectionScripts)
            {
                return ManageScriptsForConfiguration(configSelectionScripts, context);
            }

            return ContextMenuActionResult.Cancelled();
        }

        /// <summary>
        /// Opens the configuration wizard on its Scripts tab when settings-screen navigation is enabled;
        /// otherwise falls back to the predefined scripts dialog.
        /// </summary>
        private async Task<ContextMenuActionResult> PredefinedScriptsWithWizardGate(Product product, ContextMenuActionContext context)
        {
            // Predefined scripts share the wizard's Scripts tab with the general scripts action.
            // No configuration is passed, because this action takes a product only.
            if (await _featureManagerService.GetFeatureEnablement(FeatureFlags.Feature274_Enable_SettingsScreenNavigation))
            {
                return await OpenConfigurationWizard(product, null, ConfigurationWizardTab.Scripts, context);
            }

            return ManagePredefinedScripts(product, context);
        }

        private async Task<ContextMenuActionResult> CustomIntuneAppPropertiesWithWizardGate(object selectedItem, ContextMenuActionContext context)
        {
            // The wizard is considered only for an Intune target. Other targets skip the flag
            // lookup entirely and go straight to the legacy custom Intune property dialogs.
            if (context.SupportedProductTarget == SupportedProductTarget.Intune)
            {
                if (selectedItem is ProductConfigurationSelection configSelection &&
                    await _featureManagerService.GetFeatureEnablement(FeatureFlags.Feature274_Enable_SettingsScreenNavigation))
                {
                    return await OpenConfigurationWizard(configSelection.Product, configSelection.Configuration, ConfigurationWizardTab.IntuneCustomAppProperties, context);
                }

                if (selectedItem is Product product &&
                    await _featureManagerService.GetFeatureEnablement(FeatureFlags.Feature274_Enable_SettingsScreenNavigation))
                {
                    return await OpenConfigurationWizard(product, null, ConfigurationWizardTab.IntuneCustomAppProperties, context);
                }
            }

            // This is reached for an Intune target only when the flag is off, or for any
            // non-Intune target.
            if (selectedItem is Product selectedProduct)
            {
                return ManageCustomIntuneAppProperties(selectedProduct, context);
            }

            if (selectedItem is ProductConfigurationSelection configSelectionIntune)
            {
                return ManageCustomIntuneAppPropertiesForConfiguration(configSelectionIntune, context);
            }

            // Vendors, the root and other items have no custom Intune property handling and are
            // cancelled.
            return ContextMenuActionResult.Cancelled();
        }

        /// <summary>
        /// Follows the logging gate's pattern on the ConfigMgr move-application tab. With the flag
        /// off, every item goes to the legacy move handler.
        /// </summary>
        private async Task<ContextMenuActionResult> MoveApplicationWithWizardGate(object selectedItem, ContextMenuActionContext context)
        {
            if (selectedItem is ProductConfigurationSelection configSelection &&
                await _featureManagerService.GetFeatureEnablement(FeatureFlags.Feature274_Enable_SettingsScreenNavigation))
            {
                return await OpenConfigurationWizard(configSelection.Product, configSelection.Configuration, ConfigurationWizardTab.SccmMoveApplication, context);
            }

            if (!await _featureManagerService.GetFeatureEnablement(FeatureFlags.Feature274_Enable_SettingsScreenNavigation))
            {
                return OnMoveApplication(selectedItem, context);
            }

            if (selectedItem is Product product)
            {
                var productResult = await OpenConfigurationWizard(product, null, ConfigurationWizardTab.SccmMoveApplication, context);
                return productResult;
            }

            if (selectedItem is Vendor vendor)
            {
                var vendorResult = await OpenConfigurationWizardForVendor(vendor, ConfigurationWizardTab.SccmMoveApplication, context);
                return vendorResult;
            }

            if (selectedItem is AllVendors allVendors)
            {
                var allVendorsResult = await OpenConfigurationWizardForAllVendors(allVendors, ConfigurationWizardTab.SccmMoveApplication, context);
                return allVendorsResult;
            }

            // Any other item type, with the flag on, falls back to the legacy move handler with
            // the raw item.
            return OnMoveApplication(selectedItem, context);
        }
    }
}
