/*
 * Routes product-tree context-menu commands either to the configuration wizard or to older
 * single-purpose dialogs, depending on the AllowMultipleConfigurations feature flag and on the
 * type of the selected tree item. Each gate method pattern-matches the selection
 * (ProductConfigurationSelection, Product, Vendor or AllVendors), asks the feature manager for the
 * flag, and opens the wizard on the tab that matches the command; otherwise it falls back to a
 * legacy handler or returns Cancelled. The all-vendors opener shows a modal dialog, reads its view
 * model afterwards and turns pending edits into a commit plan. The commit helpers push that plan's
 * base right-click options down the hierarchy, broadest overlay first.
 */
using AlroRex.Services.Interfaces;
using AlroRex.UI.Services;
using System;
using static PelbeFen.Enums;
using TordeNia.Intune;
using System.ServiceProcess;
using TordeNia;
using System.Threading.Tasks;
using evlaDex.Shared.Enums;
using System.Windows.Controls;
using CalteVan.View.ConfigurationWizard;
using CalteVan.ViewModel.ConfigurationWizard;
using CalteVan.ViewModel.Intune;

namespace CalteVan.Services;

/// <summary>
/// Runs the right-click command bodies for product-tree containers.
/// </summary>
public partial class ProductTreeContextMenuService : IProductTreeContextMenuService
{
    // ==================== Configuration Wizard Actions ====================
    private async Task<ContextMenuActionResult> OpenConfigurationWizardForAllVendors(AllVendors allVendors, CalteVan.ViewModel.ConfigurationWizard.ConfigurationWizardTab initialTab = CalteVan.ViewModel.ConfigurationWizard.ConfigurationWizardTab.General, ContextMenuActionContext context = null)
    {
        // Exceptions from the dialog, the view-model cast or the commit are caught below and
        // turned into an error dialog plus a Failed result, so callers get a result instead of an
        // exception.
        try
        {
            // A missing all-vendors node is treated as a cancel rather than as an error.
            if (allVendors == null)
            {
                return ContextMenuActionResult.Cancelled();
            }
            // The all-vendors wizard exists only under AllowMultipleConfigurations; with the flag
            // off the command does nothing and reports Cancelled, and there is no legacy fallback
            // at this level.
            bool isFeatureEnabled = await _featureManagerService.GetFeatureEnablement(FeatureFlags.AllowMultipleConfigurations);
            if (!isFeatureEnabled)
            {
                return ContextMenuActionResult.Cancelled();
            }
            // The application-wide upgrade delay is read from core settings each time the wizard
            // opens and passed in as its global value.
            int globalDelay = _coreSettingsService.GetCoreSettings().DelayAppUpgrade;
            // Tab visibility comes entirely from the context. For example, a target of
            // IntuneUpdates shows the Intune tab but not the WSUS tab, because showWsusTab needs
            // exactly WSUS.
            bool showConfigMgrTab = context.ProductType is ProductType.ConfigMgrApp or ProductType.ConfigMgrCustomApp or ProductType.ConfigMgrWinGetApp;
            bool showWsusTab = context.SupportedProductTarget == SupportedProductTarget.WSUS;
            bool showIntuneTab = context.SupportedProductTarget == SupportedProductTarget.IntuneApps || context.SupportedProductTarget == SupportedProductTarget.IntuneUpdates;
            // The Intune advanced tab needs both an Intune target and the AllowIntunePublishing
            // flag; the && short-circuits, so that second flag is queried only when showIntuneTab
            // is already true.
            var showIntuneAppTab = showIntuneTab
                               && await _featureManagerService.GetFeatureEnablement(FeatureFlags.AllowIntunePublishing);
            // For items from the VELVEREN package source, the delete-shortcut,
            // disable-self-updater and logging options are switched off below even when the node
            // supports them; for example, SupportsLogging true with this source gives
            // loggingApplicableOverride false.
            bool isAppDeployByAppCatalogue = context.PackageSource == PackageSource.VELVEREN;
            // The right-click-options resolver ignores the configuration id and always resolves
            // the all-vendors options. No configuration name is checked at this level, and MST
            // mode is turned off.
            ConfigurationWizardView configurationWizardView = _subFormFactory.CreateConfigurationWizardView(null!, null!, initialTab, resolveRco: (configId) => ResolveAllVendorsRco(allVendors, context), validateExistingName: (name) => null, globalDelayValue: globalDelay, showConfigMgrTab: showConfigMgrTab, isMstFileApplicable: false, showWsusTab: showWsusTab, showIntuneTab: showIntuneTab, useProgramDataForLogging: context.UseProgramDataForLogging, scopeDisplayName: "All Vendors", installationBehaviorOverride: allVendors.SupportsUserInstall, supportedProductTarget: context.SupportedProductTarget, productType: context.ProductType, currentTenant: context.CurrentTenant, showSccmAdvancedTab: showConfigMgrTab, showIntuneAdvancedTab: showIntuneAppTab, isMultitenantEnabled: context.IsMultitenantEnabled, deleteShortcutApplicableOverride: allVendors.SupportDeleteDesktopShortcut && !isAppDeployByAppCatalogue, disableSelfUpdaterApplicableOverride: allVendors.SupportDisableSelfUpdate && !isAppDeployByAppCatalogue, loggingApplicableOverride: allVendors.SupportsLogging && !isAppDeployByAppCatalogue);
            // The view model is taken from the view's DataContext, so the factory must have set a
            // ConfigurationWizardViewModel there; any other type throws InvalidCastException,
            // which the catch turns into Failed.
            ConfigurationWizardViewModel configWizardViewModel = (ConfigurationWizardViewModel)configurationWizardView.DataContext;
            // ShowDialog blocks until the wizard closes; true means the user applied, while false
            // or null covers cancelling or closing the window, which is handled after this if.
            bool? apply = configurationWizardView.ShowDialog();
            if (apply == true)
            {
                // Applying with nothing pending and nothing already applied inside the wizard
                // counts as success without changes, letting the caller skip any refresh.
                if (configWizardViewModel.HasPendingChanges == false &&
                    configWizardViewModel.HasAppliedChanges == false)
                {
                    return ContextMenuActionResult.SuccessNoChanges();
                }

                // Only pending edits are committed here; edits the wizard already applied show up
                // only through HasAppliedChanges, so applied-but-not-pending still reports
                // SuccessWithChanges without writing anything.
                if (configWizardViewModel.HasPendingChanges)
                {
                    // The plan captures the pending edits; a plan whose BaseRco is null makes the
                    // commit below a no-op.
                    ConfigurationWizardCommitPlan configPlan = configWizardViewModel.BuildCommitPlan();
                    CommitConfigurationWizardForAllVendors(allVendors, configPlan, context);
                }

                return ContextMenuActionResult.SuccessWithChanges();
            }

            // Closing without applying still reports changes when the wizard applied some before
            // the close; otherwise it is a plain cancel.
            return configWizardViewModel.HasAppliedChanges ? ContextMenuActionResult.SuccessWithChanges() : ContextMenuActionResult.Cancelled();
        }
        catch (Exception ex)
        {
            // The exception message is both shown to the user and carried back in the Failed
            // result.
            _messageDialogService.ShowError($"Error opening the configuration wizard for all vendors: {ex.Message}");
            return ContextMenuActionResult.Failed(ex.Message);
        }
    }
    
    // ==================== Configuration Wizard Action Helpers ====================

    public void CommitConfigurationWizardForVendor(Vendor vendor, ConfigurationWizardCommitPlan plan, ContextMenuActionContext context)
    {
        // Unlike the wizard opener, the commit helpers reject a null vendor or plan by throwing
        // instead of returning a result.
        if (vendor == null) throw new ArgumentNullException(nameof(vendor));
        if (plan == null) throw new ArgumentNullException(nameof(plan));

        // A plan without base options has nothing to copy, so nothing is written, not even the
        // vendor overlay.
        if (plan.BaseRco == null) return;

        // The vendor overlay is written before any product overlay; each write copies only the
        // wizard-managed fields from the same BaseRco into the target the overlay writer supplies.
        WriteVendorOverlay(vendor, context, target => CopyWizardManagedFields(plan.BaseRco, target));

        // Every product under the vendor receives the same values, so a vendor with three products
        // produces four overlay writes: one vendor and three products.
        foreach (Product product in vendor.Products)
        {
            WriteProductOverlay(product, context, target => CopyWizardManagedFields(plan.BaseRco, target));
        }
    }

    public void CommitConfigurationWizardForAllVendors(AllVendors allVendors, ConfigurationWizardCommitPlan plan, ContextMenuActionContext context)
    {
        if (allVendors == null) throw new ArgumentNullException(nameof(allVendors));
        if (plan == null) throw new ArgumentNullException(nameof(plan));

        if (plan.BaseRco == null) return;

        // The all-vendors overlay comes first, then each vendor followed by its products; two
        // vendors holding three and one products give 1 + 2 + 4 = 7 overlay writes, all copied
        // from one BaseRco.
        WriteAllVendorsOverlay(allVendors, context, target => CopyWizardManagedFields(plan.BaseRco, target));

        // Each vendor gets the same writes as CommitConfigurationWizardForVendor performs, done
        // inline, so the null-BaseRco test above is the only guard for the whole tree.
        foreach (Vendor vendor in allVendors.Vendors)
        {
            WriteVendorOverlay(vendor, context, target => CopyWizardManagedFields(plan.BaseRco, target));
            foreach (Product product in vendor.Products)
            {
                WriteProductOverlay(product, context, target => CopyWizardManagedFields(plan.BaseRco, target));
            }
        }
    }

    // ==================== Configuration Wizard Action Bodies ====================

    private async Task<ContextMenuActionResult> ManageProductPauseWithWizardGate(object selectedItem, ContextMenuActionContext context)
    {
        // With the flag on, a selected configuration opens the wizard on its General tab, scoped
        // to that configuration.
        if (selectedItem is ProductConfigurationSelection configSelection &&
            await _featureManagerService.GetFeatureEnablement(FeatureFlags.AllowMultipleConfigurations))
        {
            return await OpenConfigurationWizard(configSelection.Product, configSelection.Configuration, CalteVan.ViewModel.ConfigurationWizard.ConfigurationWizardTab.General, context: context);
        }

        // Reached for a configuration only when the flag is off; the type is matched again because
        // the first test also required the flag.
        if (selectedItem is ProductConfigurationSelection configinSelectionection)
        {
            return ManageProductPauseForConfiguration(configinSelectionection, context);
        }

        // The flag is queried here separately because the first branch failed its type test and
        // short-circuited before asking; with it on, the wizard opens for the product with a null
        // configuration, otherwise the older pause dialog runs.
        if (selectedItem is Product product)
        {
            if (await _featureManagerService.GetFeatureEnablement(FeatureFlags.AllowMultipleConfigurations))
            {
                return await OpenConfigurationWizard(product, null, CalteVan.ViewModel.ConfigurationWizard.ConfigurationWizardTab.General, context: context);
            }

            return ManageProductPause(product, context);
        }

        // Vendor, AllVendors and any other item have no pause action here.
        return ContextMenuActionResult.Cancelled();
    }

    private async Task<ContextMenuActionResult> ManageMstFileWithWizardGate(object selectedItem, ContextMenuActionContext context)
    {
        // Both flag-on branches come before the legacy ones, so with the flag on a Product or
        // ProductConfigurationSelection never reaches ManageMstFile or
        // ManageMstFileForConfiguration.
        if (selectedItem is ProductConfigurationSelection config &&
            await _featureManagerService.GetFeatureEnablement(FeatureFlags.AllowMultipleConfigurations))
        {
            return await OpenConfigurationWizard(config.Product, config.Configuration, CalteVan.ViewModel.ConfigurationWizard.ConfigurationWizardTab.MstFile, context: context);
        }

        if (selectedItem is Product product &&
            await _featureManagerService.GetFeatureEnablement(FeatureFlags.AllowMultipleConfigurations))
        {
            return await OpenConfigurationWizard(product, null, CalteVan.ViewModel.ConfigurationWizard.ConfigurationWizardTab.MstFile, context: context);
        }

        // Flag off: a product goes to the older MST dialog and a configuration to its
        // per-configuration variant; any other item is cancelled.
        if (selectedItem is Product productSelection)
        {
            return ManageMstFile(productSelection, context);
        }

        if (selectedItem is ProductConfigurationSelection configSelection)
        {
            return ManageMstFileForConfiguration(configSelection, context);
        }

        return ContextMenuActionResult.Cancelled();
    }

    private async Task<ContextMenuActionResult> ManageReturnCodesWithWizardGate(object selectedItem, ContextMenuActionContext context)
    {
        // Only products have a legacy return-codes path; a configuration selection with the flag
        // off falls through to Cancelled.
        if (selectedItem is ProductConfigurationSelection config &&
            await _featureManagerService.GetFeatureEnablement(FeatureFlags.AllowMultipleConfigurations))
        {
            return await OpenConfigurationWizard(config.Product, config.Configuration, CalteVan.ViewModel.ConfigurationWizard.ConfigurationWizardTab.ReturnCodes, context: context);
        }

        if (selectedItem is Product product)
        {
            if (await _featureManagerService.GetFeatureEnablement(FeatureFlags.AllowMultipleConfigurations))
            {
                return await OpenConfigurationWizard(product, null, CalteVan.ViewModel.ConfigurationWizard.ConfigurationWizardTab.ReturnCodes, context: context);
            }

            // Flag off: the product goes to the older return-codes dialog.
            return ManageReturnCodes(product, context);
        }

        return ContextMenuActionResult.Cancelled();
    }

    private async Task<ContextMenuActionResult> ManageLoggingWithWizardGate(object selectedItem, ContextMenuActionContext context)
    {
        if (selectedItem is ProductConfigurationSelection config &&
            await _featureManagerService.GetFeatureEnablement(FeatureFlags.AllowMultipleConfigurations))
        {
            return await OpenConfigurationWizard(config.Product, config.Configuration, CalteVan.ViewModel.ConfigurationWizard.ConfigurationWizardTab.Logging, context: context);
        }

        // With the flag off, every selection, configurations included, goes to the older logging
        // handler, which receives the raw item.
        if (!await _featureManagerService.GetFeatureEnablement(FeatureFlags.AllowMultipleConfigurations))
        {
            return ManageLogging(selectedItem, context);
        }

        // With the flag on, each tree level has its own wizard entry point (product, vendor, all
        // vendors), each opening on the Logging tab.
        if (selectedItem is Product product)
        {
            return await OpenConfigurationWizard(product, null, CalteVan.ViewModel.ConfigurationWizard.ConfigurationWizardTab.Logging, context: context);
        }

        if (selectedItem is Vendor vendor)
        {
            return await OpenConfigurationWizardForVendor(vendor, CalteVan.ViewModel.ConfigurationWizard.ConfigurationWizardTab.Logging, context: context);
        }

        if (selectedItem is AllVendors allVendors)
        {
            return await OpenConfigurationWizardForAllVendors(allVendors, CalteVan.ViewModel.ConfigurationWizard.ConfigurationWizardTab.Logging, context: context);
        }

        // Other item types still fall back to the older logging handler even with the flag on.
        return ManageLogging(selectedItem, context);
    }

    private async Task<ContextMenuActionResult> ManageWsusNamingConventionWithWizardGate(object selectedItem, ContextMenuActionContext context)
    {
        // Only configurations and products can open the wizard on the WSUS tab.
        if (selectedItem is ProductConfigurationSelection config &&
            await _featureManagerService.GetFeatureEnablement(FeatureFlags.AllowMultipleConfigurations))
        {
            return await OpenConfigurationWizard(config.Product, config.Configuration, CalteVan.ViewModel.ConfigurationWizard.ConfigurationWizardTab.Wsus, context: context);
        }

        if (selectedItem is Product product &&
            await _featureManagerService.GetFeatureEnablement(FeatureFlags.AllowMultipleConfigurations))
        {
            return await OpenConfigurationWizard(product, null, CalteVan.ViewModel.ConfigurationWizard.ConfigurationWizardTab.Wsus, context: context);
        }

        // Everything else goes to the older naming-convention handler with the raw item, including
        // vendors, all vendors and any selection while the flag is off.
        return ManageWsusNamingConvention(selectedItem, context);
    }

    private async Task<ContextMenuActionResult> ManageIntuneNamingConventionWithWizardGate(object selectedItem, ContextMenuActionContext context)
    {
        // A target of IntuneApps opens on the Intune app properties tab (the wizard's other
        // editor of the Intune naming convention), and every other target opens on the Intune tab. Vendor and AllVendors selections below always use the Intune
        // tab, whatever the target.
        var namingConventionTab = context.SupportedProductTarget == SupportedProductTarget.IntuneApps
            ? CalteVan.ViewModel.ConfigurationWizard.ConfigurationWizardTab.IntuneCustomAppProperties
            : CalteVan.ViewModel.ConfigurationWizard.ConfigurationWizardTab.Intune;

        if (selectedItem is ProductConfigurationSelection config &&
            await _featureManagerService.GetFeatureEnablement(FeatureFlags.AllowMultipleConfigurations))
        {
            return await OpenConfigurationWizard(config.Product, config.Configuration, namingConventionTab, context: context);
        }

        // With the flag off, every selection, configurations included, goes to the older Intune
        // naming handler.
        if (!await _featureManagerService.GetFeatureEnablement(FeatureFlags.AllowMultipleConfigurations))
        {
            return ManageIntuneNamingConvention(selectedItem, context);
        }

        if (selectedItem is Product product)
        {
            // Only product and configuration selections use the target-dependent tab computed
            // above.
            return await OpenConfigurationWizard(product, null, namingConventionTab, context: context);
        }

        if (selectedItem is Vendor vendor)
        {
            // A vendor opens on the Intune tab even for an IntuneApps target, unlike a product.
            return await OpenConfigurationWizardForVendor(vendor, CalteVan.ViewModel.ConfigurationWizard.ConfigurationWizardTab.Intune, context: context);
        }

        if (selectedItem is AllVendors allVendors)
        {
            return await OpenConfigurationWizardForAllVendors(allVendors, CalteVan.ViewModel.ConfigurationWizard.ConfigurationWizardTab.Intune, context: context);
        }

        // Other item types fall back to the older handler even with the flag on.
        return ManageIntuneNamingConvention(selectedItem, context);
    }
    
    private async Task<ContextMenuActionResult> ManageAppExperienceWithWizardGate(object selectedItem, ContextMenuActionContext context)
    {
        // Routing matches the logging gate: configurations and, with the flag on, products,
        // vendors and all vendors open the AppExperience tab, and everything else goes to
        // OnManageAppExperience.
        if (selectedItem is ProductConfigurationSelection config &&
            await _featureManagerService.GetFeatureEnablement(FeatureFlags.AllowMultipleConfigurations))
        {
            return await OpenConfigurationWizard(config.Product, config.Configuration, CalteVan.ViewModel.ConfigurationWizard.ConfigurationWizardTab.AppExperience, context: context);
        }

        if (!await _featureManagerService.GetFeatureEnablement(FeatureFlags.AllowMultipleConfigurations))
        {
            return OnManageAppExperience(selectedItem, context);
        }

        if (selectedItem is Product product)
        {
            return await OpenConfigurationWizard(product, null, CalteVan.ViewModel.ConfigurationWizard.ConfigurationWizardTab.AppExperience, context: context);
        }

        if (selectedItem is Vendor vendor)
        {
            return await OpenConfigurationWizardForVendor(vendor, CalteVan.ViewModel.ConfigurationWizard.ConfigurationWizardTab.AppExperience, context: context);
        }

        if (selectedItem is AllVendors allVendors)
        {
            return await OpenConfigurationWizardForAllVendors(allVendors, CalteVan.ViewModel.ConfigurationWizard.ConfigurationWizardTab.AppExperience, context: context);
        }

        return OnManageAppExperience(selectedItem, context);
    }
    
    private async Task<ContextMenuActionResult> CustomAppPropertiesWithWizardGate(object selectedItem, ContextMenuActionContext context)
    {
        // The ConfigMgr custom app properties tab is used only for configurations and products
        // with the flag on; vendors, all vendors and flag-off selections go to
        // OnManageCustomAppProperties.
        if (selectedItem is ProductConfigurationSelection config &&
            await _featureManagerService.GetFeatureEnablement(FeatureFlags.AllowMultipleConfigurations))
        {
            return await OpenConfigurationWizard(config.Product, config.Configuration, CalteVan.ViewModel.ConfigurationWizard.ConfigurationWizardTab.ConfigMgrCustomAppProperties, context: context);
        }

        if (selectedItem is Product product &&
            await _featureManagerService.GetFeatureEnablement(FeatureFlags.AllowMultipleConfigurations))
        {
            return await OpenConfigurationWizard(product, null, CalteVan.ViewModel.ConfigurationWizard.ConfigurationWizardTab.ConfigMgrCustomAppProperties, context: context);
        }

        return OnManageCustomAppProperties(selectedItem, context);
    }
    
    private async Task<ContextMenuActionResult> ModifyCommandLineWithWizardGate(object selectedItem, ContextMenuActionContext context)
    {
        if (selectedItem is ProductConfigurationSelection config &&
            await _featureManagerService.GetFeatureEnablement(FeatureFlags.AllowMultipleConfigurations))
        {
            return await OpenConfigurationWizard(config.Product, config.Configuration, CalteVan.ViewModel.ConfigurationWizard.ConfigurationWizardTab.CommandLine, context: context);
        }

        if (selectedItem is Product product &&
            await _featureManagerService.GetFeatureEnablement(FeatureFlags.AllowMultipleConfigurations))
        {
            return await OpenConfigurationWizard(product, null, CalteVan.ViewModel.ConfigurationWizard.ConfigurationWizardTab.CommandLine, context: context);
        }

        // Legacy command-line path; a configuration gets the per-configuration dialog, with
        // CommandLineDialogSection.None passed as the section.
        if (selectedItem is Product productSelection)
        {
            return ModifyCommandLine(productSelection, context);
        }

        if (selectedItem is ProductConfigurationSelection configSelection)
        {
            return ModifyCommandLineForConfiguration(configSelection, context, CommandLineDialogSection.None);
        }

        return ContextMenuActionResult.Cancelled();
    }

    private async Task<ContextMenuActionResult> SetApplicationRequirementsWithWizardGate(object selectedItem, ContextMenuActionContext context)
    {
        // Requirements apply only to products; a configuration selection is cancelled whether or
        // not the flag is on, since neither branch matches it.
        if (selectedItem is Product product &&
            await _featureManagerService.GetFeatureEnablement(FeatureFlags.AllowMultipleConfigurations))
        {
            return await OpenConfigurationWizard(product, null, CalteVan.ViewModel.ConfigurationWizard.ConfigurationWizardTab.Requirements, context: context);
        }

        return selectedItem is Product productSelection ? SetApplicationRequirements(productSelection, context) : ContextMenuActionResult.Cancelled();
    }

    private async Task<ContextMenuActionResult> ManageScriptsWithWizardGate(object selectedItem, ContextMenuActionContext context)
    {
        // Scripts follow the same order as the MST gate: the flag-on wizard branches first, then
        // the older product and per-configuration script dialogs.
        if (selectedItem is ProductConfigurationSelection configSelection &&
            await _featureManagerService.GetFeatureEnablement(FeatureFlags.AllowMultipleConfigurations))
        {
            return await OpenConfigurationWizard(configSelection.Product, configSelection.Configuration, CalteVan.ViewModel.ConfigurationWizard.ConfigurationWizardTab.Scripts, context: context);
        }

        if (selectedItem is Product product &&
            await _featureManagerService.GetFeatureEnablement(FeatureFlags.AllowMultipleConfigurations))
        {
            return await OpenConfigurationWizard(product, null, CalteVan.ViewModel.ConfigurationWizard.ConfigurationWizardTab.Scripts, context: context);
        }

        if (selectedItem is Product productSelection)
        {
            return ManageScripts(productSelection, context);
        }

        if (selectedItem is ProductConfigurationSelection configSel)
        {
            return ManageScriptsForConfiguration(configSel, context);
        }

        return ContextMenuActionResult.Cancelled();
    }

    private async Task<ContextMenuActionResult> PredefinedScriptsWithWizardGate(Product product, ContextMenuActionContext context)
    {
        // This command receives a product directly; with the flag on it opens the same Scripts tab
        // as the general scripts command, with no configuration, so both commands lead to one
        // wizard page.
        if (await _featureManagerService.GetFeatureEnablement(FeatureFlags.AllowMultipleConfigurations))
        {
            return await OpenConfigurationWizard(product, null, CalteVan.ViewModel.ConfigurationWizard.ConfigurationWizardTab.Scripts, context: context);
        }

        return ManagePredefinedScripts(product, context);
    }

    private async Task<ContextMenuActionResult> CustomIntuneAppPropertiesWithWizardGate(object selectedItem, ContextMenuActionContext context)
    {
        // The wizard is used for Intune custom properties only when the target is IntuneApps.
        // IntuneUpdates and other targets fall through to the older dialogs even when the flag is
        // on.
        if (context.SupportedProductTarget == SupportedProductTarget.IntuneApps &&
            selectedItem is ProductConfigurationSelection configSelection &&
            await _featureManagerService.GetFeatureEnablement(FeatureFlags.AllowMultipleConfigurations))
        {
            return await OpenConfigurationWizard(configSelection.Product, configSelection.Configuration, CalteVan.ViewModel.ConfigurationWizard.ConfigurationWizardTab.IntuneCustomAppProperties, context: context);
        }

        // A product with an IntuneApps target and the flag on opens the wizard without a
        // configuration.
        if (context.SupportedProductTarget == SupportedProductTarget.IntuneApps &&
            selectedItem is Product product &&
            await _featureManagerService.GetFeatureEnablement(FeatureFlags.AllowMultipleConfigurations))
        {
            return await OpenConfigurationWizard(product, null, CalteVan.ViewModel.ConfigurationWizard.ConfigurationWizardTab.IntuneCustomAppProperties, context: context);
        }

        // Every other case, including IntuneUpdates targets with the flag on, uses the older
        // custom-property dialogs.
        if (selectedItem is Product productSelection)
        {
            return ManageCustomIntuneAppProperties(productSelection, context);
        }

        if (selectedItem is ProductConfigurationSelection configSel)
        {
            return ManageCustomIntuneAppPropertiesForConfiguration(configSel, context);
        }

        return ContextMenuActionResult.Cancelled();
    }

    private async Task<ContextMenuActionResult> MoveApplicationWithWizardGate(object selectedItem, ContextMenuActionContext context)
    {
        // With the flag on, a configuration opens the wizard on the SCCM move-application tab,
        // scoped to that configuration.
        if (selectedItem is ProductConfigurationSelection config &&
            await _featureManagerService.GetFeatureEnablement(FeatureFlags.AllowMultipleConfigurations))
        {
            return await OpenConfigurationWizard(config.Product, config.Configuration, CalteVan.ViewModel.ConfigurationWizard.ConfigurationWizardTab.SccmMoveApplication, context: context);
        }

        // With the flag off, every selection goes to OnMoveApplication, configurations included.
        if (!await _featureManagerService.GetFeatureEnablement(FeatureFlags.AllowMultipleConfigurations))
        {
            return OnMoveApplication(selectedItem, context);
        }

        if (selectedItem is Product product)
        {
            return await OpenConfigurationWizard(product, null, CalteVan.ViewModel.ConfigurationWizard.ConfigurationWizardTab.SccmMoveApplication, context: context);
        }

        // Vendor and all-vendors selections get the wizard variant for their own level, both
        // opened on the move-application tab.
        if (selectedItem is Vendor vendor)
        {
            return await OpenConfigurationWizardForVendor(vendor, CalteVan.ViewModel.ConfigurationWizard.ConfigurationWizardTab.SccmMoveApplication, context: context);
        }

        if (selectedItem is AllVendors allVendors)
        {
            return await OpenConfigurationWizardForAllVendors(allVendors, CalteVan.ViewModel.ConfigurationWizard.ConfigurationWizardTab.SccmMoveApplication, context: context);
        }

        // Other item types also fall back to OnMoveApplication when the flag is on.
        return OnMoveApplication(selectedItem, context);
    }
}
