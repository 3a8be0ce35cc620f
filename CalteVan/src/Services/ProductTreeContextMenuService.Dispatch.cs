using System;
using System.Collections.Generic;
using System.Linq;
using System.Threading;
using System.Threading.Tasks;
using CalteVan.ViewModel.ConfigMgr;
using CalteVan.ViewModel.ConfigurationWizard;
using AlroRex.UI.Services;
using TordeNia;
using static PelbeFen.Enums;

namespace CalteVan.Services
{
    /// <summary>
    /// The actions that apply to whatever node was right-clicked: each hands the node to the form
    /// of the action for its level (all vendors, a vendor, a product or one of its configurations);
    /// a node the action has no form for cancels.
    /// </summary>
    public partial class ProductTreeContextMenuService
    {
        private static bool IsIntuneProduct(ProductType productType)
        {
            return productType == ProductType.IntuneApp
                || productType == ProductType.IntuneUpdate
                || productType == ProductType.IntuneCustomApp
                || productType == ProductType.IntuneCustomUpdate
                || productType == ProductType.IntuneWinGetApp
                || productType == ProductType.IntuneWinGetUpdate;
        }

        private async Task<ContextMenuActionResult> ShowPackageInfo(object selectedItem, ContextMenuActionContext context)
        {
            switch (selectedItem)
            {
                case AllVendors allVendors:
                    return await ShowPackageInfoForAllVendors(allVendors, context);
                case Vendor vendor:
                    return await ShowPackageInfoForVendor(vendor, context);
                case Product product:
                    return await ShowPackageInfoForProduct(product, context);
                case ProductConfigurationSelection selection:
                    return await ShowPackageInfoForProduct(selection.Product, context);
                default:
                    return ContextMenuActionResult.Cancelled();
            }
        }

        private ContextMenuActionResult ManageRepublish(object selectedItem, ContextMenuActionContext context)
        {
            switch (selectedItem)
            {
                case AllVendors allVendors:
                    return ManageRepublishForAllVendors(allVendors, context);
                case Vendor vendor:
                    return ManageRepublishForVendor(vendor, context);
                case Product product:
                    return ManageRepublishForProduct(product, context);
                case ProductConfigurationSelection selection:
                    return ManageRepublishForConfiguration(selection, context);
                default:
                    return ContextMenuActionResult.Cancelled();
            }
        }

        /// <summary>
        /// A product or configuration toggles its own publish-now flag; a vendor or all vendors mark
        /// their products.
        /// </summary>
        private ContextMenuActionResult ManagePublishNow(object selectedItem, ContextMenuActionContext context)
        {
            switch (selectedItem)
            {
                case AllVendors allVendors:
                    return SetPublishNowForAllVendors(allVendors, true, context);
                case Vendor vendor:
                    return SetPublishNowForVendor(vendor, true, context);
                case Product product:
                {
                    var flags = _coreSettingsService.GetProductFlags(context.ProductType, context.PackageSource, product.ProductId, context.TenantId);
                    return SetPublishNowForProduct(product, !(flags?.PublishNow ?? false), context);
                }
                case ProductConfigurationSelection selection:
                {
                    var flags = _coreSettingsService.GetProductFlags(
                        context.ProductType, context.PackageSource, selection.Product.ProductId, context.TenantId, selection.Configuration.ConfigId);
                    return SetPublishNowForConfiguration(selection, !(flags?.PublishNow ?? false), context);
                }
                default:
                    return ContextMenuActionResult.Cancelled();
            }
        }

        private ContextMenuActionResult ManageRecreateDetection(object selectedItem, ContextMenuActionContext context)
        {
            switch (selectedItem)
            {
                case ProductConfigurationSelection selection:
                    return ManageRecreateDetectionForConfiguration(selection, context);
                case Product product:
                    return ManageRecreateDetectionForProduct(product, context);
                default:
                    return ContextMenuActionResult.Cancelled();
            }
        }

        /// <summary>
        /// Toggles the product's recreate-detection flag; a product selected but not yet saved asks
        /// for a save first.
        /// </summary>
        private ContextMenuActionResult ManageRecreateDetectionForProduct(Product product, ContextMenuActionContext context)
        {
            var flags = _coreSettingsService.GetProductFlags(context.ProductType, context.PackageSource, product.ProductId, context.TenantId);
            if (flags?.IsSelected != true)
            {
                var result = _messageDialogService.ShowQuestion(
                    "You must save before setting flags on a newly selected product. Would you like to save?",
                    "Save Settings?",
                    MessageDialogButton.YesNo);

                return result == MessageDialogResult.Yes
                    ? new ContextMenuActionResult { Success = false, HasChanges = false, ErrorMessage = "SAVE_REQUIRED" }
                    : ContextMenuActionResult.Cancelled();
            }

            _coreSettingsService.UpdateRecreateDetectionFlag(new RecreateDetectionFlag(
                product.ProductId, context.ProductType, context.PackageSource, !flags.RecreateDetection, context.TenantId));
            return ContextMenuActionResult.SuccessNoChanges();
        }

        /// <summary>
        /// Opens the pause dialog on the product's pause flag; a product selected but not yet saved
        /// asks for a save first. The dialog saves its own result.
        /// </summary>
        private ContextMenuActionResult ManageProductPause(Product product, ContextMenuActionContext context)
        {
            try
            {
                var flags = _coreSettingsService.GetProductFlags(context.ProductType, context.PackageSource, product.ProductId, context.TenantId);
                if (flags?.IsSelected != true)
                {
                    var result = _messageDialogService.ShowQuestion("You must save before changing settings on a newly selected product. Would you like to save?", "Save Settings?", MessageDialogButton.YesNo);
                    return result == MessageDialogResult.Yes
                        ? new ContextMenuActionResult { Success = false, HasChanges = false, ErrorMessage = "SAVE_REQUIRED" }
                        : ContextMenuActionResult.Cancelled();
                }

                if (flags.PauseFlag == null)
                {
                    flags.PauseFlag = new PauseFlag(product.ProductId, context.ProductType, context.PackageSource, null, context.TenantId);
                }

                var productPauseView = _subFormFactory.CreateProductPauseView(product, flags.PauseFlag, context.ProductType, context.PackageSource, context.TenantId);
                return productPauseView.ShowDialog() == true
                    ? ContextMenuActionResult.SuccessNoChanges()
                    : ContextMenuActionResult.Cancelled();
            }
            catch (Exception ex)
            {
                _messageDialogService.ShowError($"Error managing product pause: {ex.Message}", "Error");
                return ContextMenuActionResult.Failed(ex.Message);
            }
        }

        // ==================== ConfigMgr categories ====================
        // The chosen administrative and user categories replace those of the node and of every
        // node below it, as the Intune categories do.

        private ContextMenuActionResult ManageSccmCategoriesForAllVendors(AllVendors allVendors, ContextMenuActionContext context)
        {
            var rco = ResolveAllVendorsRco(allVendors, context);
            if (!PickSccmCategories("All Vendors", rco, out var admin, out var user))
                return ContextMenuActionResult.Cancelled();

            WriteAllVendorsOverlay(allVendors, context, r => SetSccmCategories(r, admin, user));
            foreach (var vendor in allVendors.Vendors)
            {
                WriteVendorOverlay(vendor, context, r => SetSccmCategories(r, admin, user));
                foreach (var product in vendor.Products)
                    WriteProductOverlay(product, context, r => SetSccmCategories(r, admin, user));
            }

            return ContextMenuActionResult.SuccessWithChanges();
        }

        private ContextMenuActionResult ManageSccmCategoriesForVendor(Vendor vendor, ContextMenuActionContext context)
        {
            var rco = ResolveVendorRco(vendor, context);
            if (!PickSccmCategories(vendor.Name, rco, out var admin, out var user))
                return ContextMenuActionResult.Cancelled();

            WriteVendorOverlay(vendor, context, r => SetSccmCategories(r, admin, user));
            foreach (var product in vendor.Products)
                WriteProductOverlay(product, context, r => SetSccmCategories(r, admin, user));

            return ContextMenuActionResult.SuccessWithChanges();
        }

        private ContextMenuActionResult ManageSccmCategoriesForProduct(Product product, ContextMenuActionContext context)
        {
            var rco = ResolveProductRco(product, context);
            if (!PickSccmCategories(product.Name, rco, out var admin, out var user))
                return ContextMenuActionResult.Cancelled();

            WriteProductOverlay(product, context, r => SetSccmCategories(r, admin, user));
            return ContextMenuActionResult.SuccessWithChanges();
        }

        private ContextMenuActionResult ManageSccmCategoriesForConfiguration(ProductConfigurationSelection selection, ContextMenuActionContext context)
        {
            var rco = ResolveConfigurationRco(selection.Product, selection.Configuration, context);
            if (!PickSccmCategories(selection.Configuration.Name, rco, out var admin, out var user))
                return ContextMenuActionResult.Cancelled();

            WriteConfigurationOverlay(selection.Product, selection.Configuration, context, r => SetSccmCategories(r, admin, user));
            return ContextMenuActionResult.SuccessWithChanges();
        }

        private bool PickSccmCategories(string target, RightClickOptions current, out List<string> admin, out List<string> user)
        {
            admin = null;
            user = null;
            var view = _subFormFactory.CreateConfigMgrCategorySelectorView(target, current.SccmAdminCategories, current.SccmUserCategories);
            if (view.ShowDialog() != true)
                return false;

            var vm = (ConfigMgrCategorySelectorViewModel)view.DataContext;
            admin = vm.SelectedAdminCategoryIds?.ToList() ?? new List<string>();
            user = vm.SelectedUserCategoryIds?.ToList() ?? new List<string>();
            return true;
        }

        private static void SetSccmCategories(RightClickOptions rco, List<string> admin, List<string> user)
        {
            rco.SccmAdminCategories = new List<string>(admin);
            rco.SccmUserCategories = new List<string>(user);
        }

        // ==================== Information dialogs ====================

        /// <summary>Lists the products the product needs installed first, by name where the tree knows them.</summary>
        private ContextMenuActionResult ShowDependencies(Product product, ContextMenuActionContext context)
        {
            var names = product.DependencyIds
                .Select(id => context.Vendors?.SelectMany(v => v.Products).FirstOrDefault(p => p.ProductId == id)?.Name ?? id.ToString())
                .ToList();
            var view = _subFormFactory.CreateProductListDialogView(
                $"Dependencies of {product.Name}",
                names.Count == 0 ? $"{product.Name} depends on no other product." : $"{product.Name} needs these products:",
                names);
            view.ShowDialog();
            return ContextMenuActionResult.SuccessNoChanges();
        }

        /// <summary>Shows the detection and applicability rules of the product's newest package.</summary>
        private async Task<ContextMenuActionResult> ShowApplicabilityRules(Product product, ContextMenuActionContext context)
        {
            var packages = await _packageRepository.GetPackageDtos(context.ProductType, product.VendorId?.ToString(), product.ProductId?.ToString());
            var newest = packages?.OrderByDescending(p => p.CreationDate).FirstOrDefault();
            if (newest == null)
            {
                _messageDialogService.ShowInformation($"No package of {product.Name} is available.", "Applicability Rules", MessageDialogButton.OK);
                return ContextMenuActionResult.Cancelled();
            }

            _subFormFactory.CreateApplicabilityRulesView(newest).ShowDialog();
            return ContextMenuActionResult.SuccessNoChanges();
        }

        /// <summary>Opens the list of the local content repository's files.</summary>
        private Task<ContextMenuActionResult> ShowLocalContentRepoAsync(ContextMenuActionContext context)
        {
            _subFormFactory.CreateLocalContentListDialogView(allowOpenFolder: true).ShowDialog();
            return Task.FromResult(ContextMenuActionResult.SuccessNoChanges());
        }

        // ==================== Configuration wizard ====================

        /// <summary>
        /// Opens the configuration wizard on a product, or on one of its configurations, at the given
        /// tab; applying commits the wizard's plan to the product's pending options.
        /// </summary>
        private async Task<ContextMenuActionResult> OpenConfigurationWizard(Product product, ProductConfiguration configuration, ConfigurationWizardTab initialTab, ContextMenuActionContext context)
        {
            if (product == null)
                return ContextMenuActionResult.Cancelled();

            try
            {
                ResolveWizardTabs(context, out var showConfigMgrTab, out var showWsusTab, out var showIntuneTab);
                var view = _subFormFactory.CreateConfigurationWizardView(
                    product,
                    configuration,
                    initialTab,
                    configId => configId.HasValue
                        ? ResolveConfigurationRco(product, product.AdditionalConfigurations.FirstOrDefault(c => c.ConfigId == configId.Value) ?? configuration, context)
                        : ResolveProductRco(product, context),
                    name => ValidateConfigurationName(name, product),
                    _coreSettingsService.GetCoreSettings().DelayAppUpgrade,
                    showConfigMgrTab,
                    product.InstallerType == Product.InstallerTypeOptions.MSI,
                    showWsusTab,
                    showIntuneTab,
                    context.UseProgramDataForLogging,
                    quickFlagCallbacksFactory: configId => BuildConfigurationWizardQuickFlagCallbacks(
                        product, configId, context, showIntuneTab, false, showWsusTab, showConfigMgrTab, showIntuneTab, null),
                    supportedProductTarget: context.SupportedProductTarget,
                    productType: context.ProductType,
                    currentTenant: context.CurrentTenant,
                    isMultitenantEnabled: context.IsMultitenantEnabled);

                return await Task.FromResult(FinishConfigurationWizard(view, plan => CommitConfigurationWizard(product, plan, context)));
            }
            catch (Exception ex)
            {
                _messageDialogService.ShowError($"Error opening the configuration wizard for {product.Name}: {ex.Message}", "Error");
                return ContextMenuActionResult.Failed(ex.Message);
            }
        }

        /// <summary>
        /// Opens the configuration wizard on a vendor at the given tab; applying commits the plan to
        /// the vendor and its products.
        /// </summary>
        private async Task<ContextMenuActionResult> OpenConfigurationWizardForVendor(Vendor vendor, ConfigurationWizardTab initialTab, ContextMenuActionContext context)
        {
            if (vendor == null)
                return ContextMenuActionResult.Cancelled();

            try
            {
                ResolveWizardTabs(context, out var showConfigMgrTab, out var showWsusTab, out var showIntuneTab);
                var view = _subFormFactory.CreateConfigurationWizardView(
                    null,
                    null,
                    initialTab,
                    _ => ResolveVendorRco(vendor, context),
                    name => null,
                    _coreSettingsService.GetCoreSettings().DelayAppUpgrade,
                    showConfigMgrTab,
                    false,
                    showWsusTab,
                    showIntuneTab,
                    context.UseProgramDataForLogging,
                    scopeDisplayName: vendor.Name,
                    supportedProductTarget: context.SupportedProductTarget,
                    productType: context.ProductType,
                    currentTenant: context.CurrentTenant,
                    isMultitenantEnabled: context.IsMultitenantEnabled);

                return await Task.FromResult(FinishConfigurationWizard(view, plan => CommitConfigurationWizardForVendor(vendor, plan, context)));
            }
            catch (Exception ex)
            {
                _messageDialogService.ShowError($"Error opening the configuration wizard for {vendor.Name}: {ex.Message}", "Error");
                return ContextMenuActionResult.Failed(ex.Message);
            }
        }

        /// <summary>
        /// The configuration manager is the configuration wizard, opened on the product's general
        /// tab, on the given configuration when one is given.
        /// </summary>
        private Task<ContextMenuActionResult> ManageConfigurations(Product product, ContextMenuActionContext context, ProductConfiguration configuration)
        {
            return OpenConfigurationWizard(product, configuration, ConfigurationWizardTab.General, context);
        }

        private static void ResolveWizardTabs(ContextMenuActionContext context, out bool showConfigMgrTab, out bool showWsusTab, out bool showIntuneTab)
        {
            showConfigMgrTab = context.ProductType == ProductType.ConfigMgrApp
                || context.ProductType == ProductType.ConfigMgrCustomApp
                || context.ProductType == ProductType.ConfigMgrWinGetApp;
            showWsusTab = context.ProductType == ProductType.WsusUpdate || context.ProductType == ProductType.WsusCustomUpdate;
            showIntuneTab = IsIntuneProduct(context.ProductType);
        }

        /// <summary>
        /// Shows the wizard; an apply with pending changes commits its plan. Changes the wizard
        /// already saved count as changes even when it is closed without applying.
        /// </summary>
        private static ContextMenuActionResult FinishConfigurationWizard(CalteVan.View.ConfigurationWizard.ConfigurationWizardView view, Action<ConfigurationWizardCommitPlan> commit)
        {
            var viewModel = (ConfigurationWizardViewModel)view.DataContext;
            if (view.ShowDialog() == true)
            {
                if (!viewModel.HasPendingChanges && !viewModel.HasAppliedChanges)
                    return ContextMenuActionResult.SuccessNoChanges();

                if (viewModel.HasPendingChanges)
                    commit(viewModel.BuildCommitPlan());

                return ContextMenuActionResult.SuccessWithChanges();
            }

            return viewModel.HasAppliedChanges ? ContextMenuActionResult.SuccessWithChanges() : ContextMenuActionResult.Cancelled();
        }

        // ==================== Help, new configuration, waits and comparisons ====================

        /// <summary>
        /// Opens the help page on custom right-click options in the default browser.
        /// </summary>
        private void LearnMoreAboutRightClick()
        {
            try
            {
                System.Diagnostics.Process.Start(new System.Diagnostics.ProcessStartInfo("https://docs.example/ui-doc-custom-right-click-options") { UseShellExecute = true });
            }
            catch (Exception ex)
            {
                _messageDialogService.ShowError(ex.Message, "Error");
            }
        }

        /// <summary>
        /// Asks for a name and adds a new, empty configuration under the product.
        /// </summary>
        private Task<ContextMenuActionResult> NewConfiguration(Product product, ContextMenuActionContext context)
        {
            try
            {
                if (product == null)
                    return Task.FromResult(ContextMenuActionResult.Cancelled());

                var name = _messageDialogService.ShowInput(
                    "New Configuration",
                    "Enter a name for the new configuration. This name is also used as the published display name for this variant.",
                    string.Empty,
                    value => ValidateConfigurationName(value, product));

                // An empty result means the prompt was cancelled.
                if (string.IsNullOrEmpty(name))
                    return Task.FromResult(ContextMenuActionResult.Cancelled());

                _productConfigurationService.CreateConfiguration(product, name);
                return Task.FromResult(ContextMenuActionResult.SuccessWithChanges());
            }
            catch (Exception ex)
            {
                _messageDialogService.ShowError("Error creating configuration: " + ex.Message);
                return Task.FromResult(ContextMenuActionResult.Failed(ex.Message));
            }
        }

        /// <summary>
        /// Waits until the package repository has loaded its packages, with the progress dialog up
        /// while it waits.
        /// </summary>
        private async Task WaitForPackagesWithProgress(CancellationToken cancellationToken)
        {
            using (_progressService?.BeginScope())
            {
                _progressService?.SetMessage("Waiting for packages to be ready...");
                await _packageRepository.WaitForPackagesToBeReady(cancellationToken);
            }
        }

        /// <summary>
        /// The publishing and pause flags of a product or configuration can be set only once it is
        /// saved, that is once the settings hold a flags record for it.
        /// </summary>
        private static bool AreConfigurationWizardQuickFlagsAvailable(Product product, Guid? configId, ProductFlags flags, ContextMenuActionContext context)
        {
            return product?.ProductId != null && flags != null;
        }

        private static bool AreApplicableArchitecturesEqual(ApplicableArchitectures first, ApplicableArchitectures second)
        {
            if (first == null || second == null)
                return first == null && second == null;

            return first.SupportedArchitectures == second.SupportedArchitectures
                && first.DefinedApplicableArchitectures == second.DefinedApplicableArchitectures
                && first.RequirementArchitecture == second.RequirementArchitecture
                && first.OSRequirement == second.OSRequirement;
        }

        private static bool AreLoggingOptionsEqual(LoggingOptions first, LoggingOptions second)
        {
            return first == null ? second == null : first.Equals(second);
        }
    }
}
