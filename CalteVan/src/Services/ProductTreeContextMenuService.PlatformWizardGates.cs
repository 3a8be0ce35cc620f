/*
 * Routes context-menu actions on product-tree items to either the configuration wizard or to
 * separate dialogs, based on the AllowMultipleConfigurations feature flag. Each gate method checks
 * the selected item's runtime type, such as ProductConfigurationSelection, Product, Vendor or
 * AllVendors. With the flag on, it opens the wizard on the tab for that action. With the flag off,
 * or for an unmatched type, it calls the matching non-wizard handler. The standalone content
 * distribution dialog is the one path that writes results here: it resolves the current override,
 * shows the dialog and writes the result into overlays, cascading from all vendors to vendors to
 * products.
 */
using System;
using System.Threading.Tasks;
using System.Windows;
using AlroRex.Services.Interfaces;
using AlroRex.UI.Services;
using static PelbeFen.Enums;
using TordeNia;
using CalteVan.DI;
using CalteVan.Properties;
using Microsoft.Extensions.DependencyInjection;
using AlroRex.Services;
using CalteVan.ViewModel;
using CalteVan.View;
using CalteVan.View.Intune;

namespace CalteVan.Services
{
    public partial class ProductTreeContextMenuService : IProductTreeContextMenuService
    {
        /// <summary>
        /// The flag is queried only when the item is a ProductConfigurationSelection, because
        /// &amp;&amp; short-circuits, and is queried again for every other item. Example: a Vendor
        /// with the flag on skips the first branch, passes the flag check and reaches the vendor
        /// wizard. The same Vendor with the flag off goes straight to OnManageSccmCategories.
        /// </summary>
        private async Task<ContextMenuActionResult> ManageSccmCategoriesWithWizardGate(object selectedItem, ContextMenuActionContext context)
        {
            // Handle ProductConfigurationSelection for multi-config
            if (selectedItem is ProductConfigurationSelection configSelection && await _featureManagerService.GetFeatureEnablement(FeatureFlags.AllowMultipleConfigurations))
            {
                // Passing the selection's own Configuration makes the wizard open on that
                // configuration rather than on the product as a whole.
                return await OpenConfigurationWizard(configSelection.Product, configSelection.Configuration, ViewModel.ConfigurationWizard.ConfigurationWizardTab.SccmCategories, context);
            }

            // With the flag off, every item type, including a ProductConfigurationSelection, is
            // handed to the non-wizard handler unchanged.
            if (!await _featureManagerService.GetFeatureEnablement(FeatureFlags.AllowMultipleConfigurations))
            {
                return OnManageSccmCategories(selectedItem, context);
            }

            if (selectedItem is TordeNia.Product product)
            {
                // A null configuration is passed here, where the selection branch passes a real
                // one, so the wizard is opened for the whole product rather than for one
                // configuration.
                return await OpenConfigurationWizard(product, null, ViewModel.ConfigurationWizard.ConfigurationWizardTab.SccmCategories, context);
            }

            if (selectedItem is TordeNia.Vendor vendor)
            {
                return await OpenConfigurationWizardForVendor(vendor, ViewModel.ConfigurationWizard.ConfigurationWizardTab.SccmCategories, context);
            }

            if (selectedItem is TordeNia.AllVendors allVendors)
            {
                return await OpenConfigurationWizardForAllVendors(allVendors, ViewModel.ConfigurationWizard.ConfigurationWizardTab.SccmCategories, context);
            }

            // Reached only with the flag on and an item of none of the four types; that item still
            // goes to the non-wizard handler rather than being cancelled.
            return OnManageSccmCategories(selectedItem, context);
        }

        /// <summary>
        /// Unlike the other gates, this one blocks read-only sessions before doing anything else.
        /// With the flag on, an unmatched item type is cancelled instead of being sent to a
        /// fallback handler.
        /// </summary>
        private async Task<ContextMenuActionResult> ManageSccmContentDistributionWithWizardGate(object selectedItem, ContextMenuActionContext context)
        {
            // When BlockIfReadOnly returns true, the action ends as Cancelled, so the flag is
            // never queried and no dialog opens.
            if (ReadOnlySessionGuard.BlockIfReadOnly(_messageDialogService, "manage content distribution", _subFormFactory))
                return ContextMenuActionResult.Cancelled();

            // Gate off → standalone dialog (no wizard)
            if (!await _featureManagerService.GetFeatureEnablement(FeatureFlags.AllowMultipleConfigurations))
            {
                // With the flag off, every item type goes to the standalone dialog, which handles
                // the same four types itself.
                return ManageSccmContentDistributionStandalone(selectedItem, context);
            }

            if (selectedItem is ProductConfigurationSelection configSelection)
            {
                return await OpenConfigurationWizard(configSelection.Product, configSelection.Configuration, ViewModel.ConfigurationWizard.ConfigurationWizardTab.SccmContentDistribution, context);
            }

            if (selectedItem is TordeNia.Product product)
            {
                return await OpenConfigurationWizard(product, null, ViewModel.ConfigurationWizard.ConfigurationWizardTab.SccmContentDistribution, context);
            }

            if (selectedItem is TordeNia.Vendor vendor)
            {
                return await OpenConfigurationWizardForVendor(vendor, ViewModel.ConfigurationWizard.ConfigurationWizardTab.SccmContentDistribution, context);
            }

            if (selectedItem is TordeNia.AllVendors allVendors)
            {
                return await OpenConfigurationWizardForAllVendors(allVendors, ViewModel.ConfigurationWizard.ConfigurationWizardTab.SccmContentDistribution, context);
            }

            // With the flag on, any item type other than the four above ends here without opening
            // any dialog.
            return ContextMenuActionResult.Cancelled();
        }

        /// <summary>Standalone content distribution dialog — writes DistributionOverride directly to RCO via ManageSccmContentDistributionViewDataContext.</summary>
        private ContextMenuActionResult ManageSccmContentDistributionStandalone(object selectedItem, ContextMenuActionContext context)
        {
            // Every branch follows the same sequence: resolve the current override object, show a
            // modal dialog seeded with the item's name and existing DistributionOverride, and
            // write only if the dialog returns true. Any exception in resolving, showing or
            // writing is reported once by the catch below.
            try
            {
                // Handle ProductConfigurationSelection
                if (selectedItem is ProductConfigurationSelection sel)
                {
                    var product = sel.Product;
                    var config = sel.Configuration;
                    // The configuration's override object is resolved first, so the dialog opens
                    // showing the override currently stored for that configuration.
                    var rco = ResolveConfigurationRco(product, config, context);
                    var view = _subFormFactory.CreateManageSccmContentDistributionView(config.Name, rco.DistributionOverride);
                    // ShowDialog returns a nullable bool, and only an exact true counts as
                    // confirmation; false or null leads to Cancelled with nothing written.
                    var result = view.ShowDialog();
                    if (result == true)
                    {
                        // The cast assumes the factory-built view's DataContext is this view
                        // model; if it is not, the InvalidCastException is caught below and
                        // returned as Failed.
                        var vm = (ViewModel.ConfigMgr.ManageSccmContentDistributionViewModel)view.DataContext;
                        var overrideValue = vm.BuildDistributionOverride();
                        // Only the chosen configuration's overlay is written; the product and
                        // other configurations are left as they are.
                        WriteConfigurationOverlay(product, config, context, rco => rco.DistributionOverride = overrideValue);
                        return ContextMenuActionResult.SuccessWithChanges();
                    }
                    return ContextMenuActionResult.Cancelled();
                }

                if (selectedItem is TordeNia.Product selectedProduct)
                {
                    // The product-level override seeds the dialog, and only that product's overlay
                    // receives the result.
                    var rco = ResolveProductRco(selectedProduct, context);
                    var view = _subFormFactory.CreateManageSccmContentDistributionView(selectedProduct.Name, rco.DistributionOverride);
                    var result = view.ShowDialog();
                    if (result == true)
                    {
                        var vm = (ViewModel.ConfigMgr.ManageSccmContentDistributionViewModel)view.DataContext;
                        var overrideValue = vm.BuildDistributionOverride();
                        // Both this branch and the configuration branch assign overrideValue
                        // itself, with no Clone call; the vendor and all-vendors branches below do
                        // call Clone.
                        WriteProductOverlay(selectedProduct, context, rco => rco.DistributionOverride = overrideValue);
                        return ContextMenuActionResult.SuccessWithChanges();
                    }
                    return ContextMenuActionResult.Cancelled();
                }

                if (selectedItem is TordeNia.Vendor vendor)
                {
                    // The dialog is seeded from the vendor's override only. The products' own
                    // overrides are not shown, even though they are overwritten below.
                    var rco = ResolveVendorRco(vendor, context);
                    var view = _subFormFactory.CreateManageSccmContentDistributionView(vendor.Name, rco.DistributionOverride);
                    var result = view.ShowDialog();
                    if (result == true)
                    {
                        var vm = (ViewModel.ConfigMgr.ManageSccmContentDistributionViewModel)view.DataContext;
                        var overrideValue = vm.BuildDistributionOverride();
                        // Each overlay lambda calls Clone when it runs, so each target gets the
                        // result of its own Clone call. A null override stays null through the ?.
                        // operator.
                        WriteVendorOverlay(vendor, context, rco => rco.DistributionOverride = overrideValue?.Clone());
                        // Confirming at vendor level writes the same override to every product of
                        // the vendor, replacing any product-specific value. Example: a vendor with
                        // 3 products gets 4 writes in total.
                        foreach (var product in vendor.Products)
                        {
                            WriteProductOverlay(product, context, rco => rco.DistributionOverride = overrideValue?.Clone());
                        }
                        return ContextMenuActionResult.SuccessWithChanges();
                    }
                    return ContextMenuActionResult.Cancelled();
                }

                if (selectedItem is TordeNia.AllVendors allVendors)
                {
                    var rco = ResolveAllVendorsRco(allVendors, context);
                    // The dialog is titled with the fixed text "All Vendors", since this node has
                    // no Name used here.
                    var view = _subFormFactory.CreateManageSccmContentDistributionView("All Vendors", rco.DistributionOverride);
                    var result = view.ShowDialog();
                    if (result == true)
                    {
                        var vm = (ViewModel.ConfigMgr.ManageSccmContentDistributionViewModel)view.DataContext;
                        var overrideValue = vm.BuildDistributionOverride();
                        // The write cascades over three levels: the all-vendors overlay, then each
                        // vendor, then each product of that vendor. Example: 2 vendors with 3 and
                        // 5 products give 1 + 2 + 8 = 11 overlay writes.
                        WriteAllVendorsOverlay(allVendors, context, rco => rco.DistributionOverride = overrideValue?.Clone());
                        foreach (var childVendor in allVendors.Vendors)
                        {
                            WriteVendorOverlay(childVendor, context, rco => rco.DistributionOverride = overrideValue?.Clone());
                            foreach (var product in childVendor.Products)
                            {
                                WriteProductOverlay(product, context, rco => rco.DistributionOverride = overrideValue?.Clone());
                            }
                        }
                        return ContextMenuActionResult.SuccessWithChanges();
                    }
                    return ContextMenuActionResult.Cancelled();
                }

                // An item of any other type opens no dialog and reports Cancelled rather than
                // Failed.
                return ContextMenuActionResult.Cancelled();
            }
            catch (Exception ex)
            {
                // The error dialog is shown here, and the same message is returned in the Failed
                // result, so the caller receives the text as well.
                _messageDialogService.ShowError($"Error managing content distribution: {ex.Message}", "Error");
                return ContextMenuActionResult.Failed(ex.Message);
            }
        }

        /// <summary>
        /// Follows the same order as the SCCM categories gate: first a configuration selection with
        /// the flag on, then the flag check, then Product, Vendor and AllVendors. A flag-on item of
        /// any other type still falls back to OnManageSccmRoleScopeTags.
        /// </summary>
        private async Task<ContextMenuActionResult> ManageSccmRoleScopeTagsWithWizardGate(object selectedItem, ContextMenuActionContext context)
        {
            // Handle ProductConfigurationSelection for multi-config
            if (selectedItem is ProductConfigurationSelection configSelection && await _featureManagerService.GetFeatureEnablement(FeatureFlags.AllowMultipleConfigurations))
            {
                return await OpenConfigurationWizard(configSelection.Product, configSelection.Configuration, ViewModel.ConfigurationWizard.ConfigurationWizardTab.SccmRoleScopeTags, context);
            }

            if (!await _featureManagerService.GetFeatureEnablement(FeatureFlags.AllowMultipleConfigurations))
            {
                return OnManageSccmRoleScopeTags(selectedItem, context);
            }

            if (selectedItem is TordeNia.Product product)
            {
                return await OpenConfigurationWizard(product, null, ViewModel.ConfigurationWizard.ConfigurationWizardTab.SccmRoleScopeTags, context);
            }

            if (selectedItem is TordeNia.Vendor vendor)
            {
                return await OpenConfigurationWizardForVendor(vendor, ViewModel.ConfigurationWizard.ConfigurationWizardTab.SccmRoleScopeTags, context);
            }

            if (selectedItem is TordeNia.AllVendors allVendors)
            {
                return await OpenConfigurationWizardForAllVendors(allVendors, ViewModel.ConfigurationWizard.ConfigurationWizardTab.SccmRoleScopeTags, context);
            }

            return OnManageSccmRoleScopeTags(selectedItem, context);
        }

        /// <summary>
        /// Same routing as the other gates, but the non-wizard path is ManageIntuneCategories, used
        /// both with the flag off and for unmatched item types when the flag is on.
        /// </summary>
        private async Task<ContextMenuActionResult> ManageIntuneCategoriesWithWizardGate(object selectedItem, ContextMenuActionContext context)
        {
            // Handle ProductConfigurationSelection for multi-config
            if (selectedItem is ProductConfigurationSelection configSelection && await _featureManagerService.GetFeatureEnablement(FeatureFlags.AllowMultipleConfigurations))
            {
                return await OpenConfigurationWizard(configSelection.Product, configSelection.Configuration, ViewModel.ConfigurationWizard.ConfigurationWizardTab.IntuneCategories, context);
            }

            if (!await _featureManagerService.GetFeatureEnablement(FeatureFlags.AllowMultipleConfigurations))
            {
                return ManageIntuneCategories(selectedItem, context);
            }

            if (selectedItem is TordeNia.Product product)
            {
                return await OpenConfigurationWizard(product, null, ViewModel.ConfigurationWizard.ConfigurationWizardTab.IntuneCategories, context);
            }

            if (selectedItem is TordeNia.Vendor vendor)
            {
                return await OpenConfigurationWizardForVendor(vendor, ViewModel.ConfigurationWizard.ConfigurationWizardTab.IntuneCategories, context);
            }

            if (selectedItem is TordeNia.AllVendors allVendors)
            {
                return await OpenConfigurationWizardForAllVendors(allVendors, ViewModel.ConfigurationWizard.ConfigurationWizardTab.IntuneCategories, context);
            }

            return ManageIntuneCategories(selectedItem, context);
        }

        /// <summary>
        /// Opens the wizard on the IntuneAppEsp tab for the four known item types when the flag is
        /// on. Otherwise it uses ManageIntuneAppEsp, including for unmatched types.
        /// </summary>
        private async Task<ContextMenuActionResult> ManageIntuneAppEspWithWizardGate(object selectedItem, ContextMenuActionContext context)
        {
            // Handle ProductConfigurationSelection for multi-config
            if (selectedItem is ProductConfigurationSelection configSelection && await _featureManagerService.GetFeatureEnablement(FeatureFlags.AllowMultipleConfigurations))
            {
                return await OpenConfigurationWizard(configSelection.Product, configSelection.Configuration, ViewModel.ConfigurationWizard.ConfigurationWizardTab.IntuneAppEsp, context);
            }

            if (!await _featureManagerService.GetFeatureEnablement(FeatureFlags.AllowMultipleConfigurations))
            {
                return ManageIntuneAppEsp(selectedItem, context);
            }

            if (selectedItem is TordeNia.Product product)
            {
                return await OpenConfigurationWizard(product, null, ViewModel.ConfigurationWizard.ConfigurationWizardTab.IntuneAppEsp, context);
            }

            if (selectedItem is TordeNia.Vendor vendor)
            {
                return await OpenConfigurationWizardForVendor(vendor, ViewModel.ConfigurationWizard.ConfigurationWizardTab.IntuneAppEsp, context);
            }

            if (selectedItem is TordeNia.AllVendors allVendors)
            {
                return await OpenConfigurationWizardForAllVendors(allVendors, ViewModel.ConfigurationWizard.ConfigurationWizardTab.IntuneAppEsp, context);
            }

            return ManageIntuneAppEsp(selectedItem, context);
        }

        /// <summary>
        /// Same routing pattern, targeting the IntuneAppRoleScopeTag wizard tab, with
        /// ManageIntuneAppRoleScopeTag as the non-wizard and fallback handler.
        /// </summary>
        private async Task<ContextMenuActionResult> ManageIntuneAppRoleScopeTagWithWizardGate(object selectedItem, ContextMenuActionContext context)
        {
            // Handle ProductConfigurationSelection for multi-config
            if (selectedItem is ProductConfigurationSelection configSelection && await _featureManagerService.GetFeatureEnablement(FeatureFlags.AllowMultipleConfigurations))
            {
                return await OpenConfigurationWizard(configSelection.Product, configSelection.Configuration, ViewModel.ConfigurationWizard.ConfigurationWizardTab.IntuneAppRoleScopeTag, context);
            }

            if (!await _featureManagerService.GetFeatureEnablement(FeatureFlags.AllowMultipleConfigurations))
            {
                return ManageIntuneAppRoleScopeTag(selectedItem, context);
            }

            if (selectedItem is TordeNia.Product product)
            {
                return await OpenConfigurationWizard(product, null, ViewModel.ConfigurationWizard.ConfigurationWizardTab.IntuneAppRoleScopeTag, context);
            }

            if (selectedItem is TordeNia.Vendor vendor)
            {
                return await OpenConfigurationWizardForVendor(vendor, ViewModel.ConfigurationWizard.ConfigurationWizardTab.IntuneAppRoleScopeTag, context);
            }

            if (selectedItem is TordeNia.AllVendors allVendors)
            {
                return await OpenConfigurationWizardForAllVendors(allVendors, ViewModel.ConfigurationWizard.ConfigurationWizardTab.IntuneAppRoleScopeTag, context);
            }

            return ManageIntuneAppRoleScopeTag(selectedItem, context);
        }

        private async Task<ContextMenuActionResult> ManageAssignmentsWithWizardGate(object selectedItem, ContextMenuActionContext context)
        {
            // Without a current tenant, the action is cancelled before the feature flag is read
            // and before any wizard or dialog opens, whatever the item type.
            if (context.CurrentTenant == null)
            {
                return ContextMenuActionResult.Cancelled();
            }

            // Handle ProductConfigurationSelection for multi-config
            if (selectedItem is ProductConfigurationSelection configSelection && await _featureManagerService.GetFeatureEnablement(FeatureFlags.AllowMultipleConfigurations))
            {
                return await OpenConfigurationWizard(configSelection.Product, configSelection.Configuration, ViewModel.ConfigurationWizard.ConfigurationWizardTab.IntuneAssignments, context);
            }

            if (!await _featureManagerService.GetFeatureEnablement(FeatureFlags.AllowMultipleConfigurations))
            {
                // The non-wizard assignments handler is asynchronous, so it is awaited, unlike the
                // synchronous fallbacks in the other gates.
                return await ManageIntuneAssignments(selectedItem, context);
            }

            if (selectedItem is TordeNia.Product product)
            {
                return await OpenConfigurationWizard(product, null, ViewModel.ConfigurationWizard.ConfigurationWizardTab.IntuneAssignments, context);
            }

            if (selectedItem is TordeNia.Vendor vendor)
            {
                return await OpenConfigurationWizardForVendor(vendor, ViewModel.ConfigurationWizard.ConfigurationWizardTab.IntuneAssignments, context);
            }

            if (selectedItem is TordeNia.AllVendors allVendors)
            {
                return await OpenConfigurationWizardForAllVendors(allVendors, ViewModel.ConfigurationWizard.ConfigurationWizardTab.IntuneAssignments, context);
            }

            return await ManageIntuneAssignments(selectedItem, context);
        }

        /// <summary>
        /// With the flag off or for an unmatched type, control passes to
        /// OverrideWin32OptionsFallback, which does its own type dispatch.
        /// </summary>
        private async Task<ContextMenuActionResult> OverrideWin32OptionsWithWizardGate(object selectedItem, ContextMenuActionContext context)
        {
            // Handle ProductConfigurationSelection for multi-config
            if (selectedItem is ProductConfigurationSelection configSelection && await _featureManagerService.GetFeatureEnablement(FeatureFlags.AllowMultipleConfigurations))
            {
                return await OpenConfigurationWizard(configSelection.Product, configSelection.Configuration, ViewModel.ConfigurationWizard.ConfigurationWizardTab.IntuneWin32Overrides, context);
            }

            if (!await _featureManagerService.GetFeatureEnablement(FeatureFlags.AllowMultipleConfigurations))
            {
                return OverrideWin32OptionsFallback(selectedItem, context);
            }

            if (selectedItem is TordeNia.Product product)
            {
                return await OpenConfigurationWizard(product, null, ViewModel.ConfigurationWizard.ConfigurationWizardTab.IntuneWin32Overrides, context);
            }

            if (selectedItem is TordeNia.Vendor vendor)
            {
                return await OpenConfigurationWizardForVendor(vendor, ViewModel.ConfigurationWizard.ConfigurationWizardTab.IntuneWin32Overrides, context);
            }

            if (selectedItem is TordeNia.AllVendors allVendors)
            {
                return await OpenConfigurationWizardForAllVendors(allVendors, ViewModel.ConfigurationWizard.ConfigurationWizardTab.IntuneWin32Overrides, context);
            }

            return OverrideWin32OptionsFallback(selectedItem, context);
        }

        /// <summary>
        /// Dispatches to a type-specific Win32 override handler. Products, vendors and all-vendors
        /// are tested before configuration selections, and any other type gives Cancelled.
        /// </summary>
        private ContextMenuActionResult OverrideWin32OptionsFallback(object selectedItem, ContextMenuActionContext context)
        {
            if (selectedItem is TordeNia.Product product)
            {
                return OverrideWin32Options(product, context);
            }

            if (selectedItem is TordeNia.Vendor vendor)
            {
                return OverrideWin32OptionsForVendor(vendor, context);
            }

            if (selectedItem is TordeNia.AllVendors allVendors)
            {
                return OverrideWin32OptionsForAllVendors(allVendors, context);
            }

            if (selectedItem is ProductConfigurationSelection configSelection)
            {
                // This branch is reached when the flag is off and a configuration is selected,
                // because the gate sends configuration selections here in that case.
                return OverrideWin32OptionsForConfiguration(configSelection, context);
            }

            return ContextMenuActionResult.Cancelled();
        }


        /// <summary>
        /// Only configuration selections and products are routed by the flag here. Vendors,
        /// all-vendors, other types, and configuration selections with the flag off all go to
        /// ManageBlockingProcesses.
        /// </summary>
        private async Task<ContextMenuActionResult> ManageBlockingProcessesWithWizardGate(
    object selectedItem,
    ContextMenuActionContext context)
        {
            if (selectedItem is ProductConfigurationSelection configSelection &&
                await _featureManagerService.GetFeatureEnablement(FeatureFlags.AllowMultipleConfigurations))
            {
                if (!await _featureManagerService.GetFeatureEnablement(FeatureFlags.AllowMultipleConfigurations))
                {
                    return ManageBlockingProcessesForConfiguration(configSelection, context);
                }

                // The wizard opens on the ConflictingProcesses tab, which serves this
                // blocking-processes action.
                return await OpenConfigurationWizard(
                    configSelection.Product,
                    configSelection.Configuration,
                    ViewModel.ConfigurationWizard.ConfigurationWizardTab.ConflictingProcesses,
                    context);
            }

            if (selectedItem is TordeNia.Product product)
            {
                // For a product, the flag decides between the product-specific dialog and the
                // wizard opened with a null configuration.
                if (!await _featureManagerService.GetFeatureEnablement(FeatureFlags.AllowMultipleConfigurations))
                {
                    return ManageBlockingProcessesForProduct(product, context);
                }

                return await OpenConfigurationWizard(
                    product,
                    null,
                    ViewModel.ConfigurationWizard.ConfigurationWizardTab.ConflictingProcesses,
                    context);
            }

            // Example: a Vendor with the flag on does not open the wizard, unlike in the other
            // gates; it reaches this general handler.
            return ManageBlockingProcesses(selectedItem, context);
        }
    }
}
