/*
 * Handles four context-menu actions on the product tree: setting an SCCM folder, toggling install
 * behavior, editing the app user experience and editing SCCM role scope tags. Each works on an
 * all-vendors node, a vendor, a product or a product configuration selection. Each action has an
 * On dispatcher that picks a handler by the selected item's runtime type, and turns any exception
 * into an error dialog and a Failed result. Handlers read the node's resolved options, mostly show
 * a dialog built by _subFormFactory, and write changes through the Write...Overlay helpers with a
 * lambda that edits a RightClickOptions. Changes at the all-vendors or vendor level cascade: the
 * node's overlay first, then each vendor, then each product beneath, while configurations are
 * written only when selected directly. A confirmed dialog or a toggle returns SuccessWithChanges;
 * a dismissed dialog or an unlisted item returns Cancelled.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using AlroRex.UI.Services;
using static PelbeFen.Enums;
using TordeNia;
using CalteVan.DI;
using CalteVan.View;
using CalteVan.ViewModel;
using CalteVan.ViewModel.ConfigMgr;

namespace CalteVan.Services
{
    public partial class ProductTreeContextMenuService : IProductTreeContextMenuService
    {
        /// <summary>
        /// Routes the move-to-SCCM-folder action by the runtime type of the selected item. A null
        /// item matches no type pattern, so it falls to default just like any unlisted type and
        /// returns Cancelled without showing a dialog.
        /// </summary>
        private ContextMenuActionResult OnMoveApplication(object selectedItem, ContextMenuActionContext context)
        {
            try
            {
                switch (selectedItem)
                {
                    case Product product:
                        return SetSccmFolderForProduct(product, context);
                    case Vendor vendor:
                        return SetSccmFolderForVendor(vendor, context);
                    case AllVendors allVendors:
                        return SetSccmFolderForAllVendors(allVendors, context);
                    case ProductConfigurationSelection configSelection:
                        return SetSccmFolderForConfiguration(configSelection, context);
                    default:
                        return ContextMenuActionResult.Cancelled();
                }
            }
            catch (Exception ex)
            {
                // Any exception from a handler lands here, including an InvalidCastException if a
                // dialog's DataContext is not the expected view model. Overlays already written
                // before the throw are not reverted in this method.
                _messageDialogService.ShowError($"Error moving application: {ex.Message}", "Error", MessageDialogButton.OK);
                return ContextMenuActionResult.Failed(ex.Message);
            }
        }
        /// <summary>
        /// Lets the user pick one folder and writes it to the all-vendors overlay and to every
        /// vendor and product overlay beneath it.
        /// </summary>
        private ContextMenuActionResult SetSccmFolderForAllVendors(AllVendors allVendors, ContextMenuActionContext context)
        {
            // Passes null as the starting folder, whereas the vendor, product and configuration
            // handlers pass the SccmFolder from their resolved options.
            var folderBrowserWindow = _subFormFactory.CreateConsoleFolderBrowserView(null);
            var folderBrowserViewModel = (ConsoleFolderBrowserViewModel)folderBrowserWindow.DataContext;

            // ShowDialog returns a nullable bool, so both false and null fall through to
            // Cancelled; only an explicit true applies the choice.
            if (folderBrowserWindow.ShowDialog() == true)
            {
                // Picking the root itself stores an empty string instead of the root path, using
                // an ordinal, case-insensitive comparison. For example, a root of Apps with a
                // selection of APPS stores an empty string, while Apps\Office is stored as given.
                string sccmFolder = string.Compare(folderBrowserViewModel.SelectedFolderPath, folderBrowserViewModel.RootFolderPath, StringComparison.OrdinalIgnoreCase) != 0
                    ? folderBrowserViewModel.SelectedFolderPath
                    : string.Empty;

                // The single captured sccmFolder is written at every level, so all overlays in the
                // cascade end up with the same folder. Configuration overlays are not touched by
                // this cascade.
                WriteAllVendorsOverlay(allVendors, context, rco => rco.SccmFolder = sccmFolder);

                foreach (var vendor in allVendors.Vendors)
                {
                    WriteVendorOverlay(vendor, context, rco => rco.SccmFolder = sccmFolder);

                    foreach (var product in vendor.Products)
                        WriteProductOverlay(product, context, rco => rco.SccmFolder = sccmFolder);
                }

                return ContextMenuActionResult.SuccessWithChanges();
            }

            return ContextMenuActionResult.Cancelled();
        }
        /// <summary>
        /// Same flow as the all-vendors handler, but it starts the browser at the vendor's resolved
        /// folder and cascades only to the vendor's own products.
        /// </summary>
        private ContextMenuActionResult SetSccmFolderForVendor(Vendor vendor, ContextMenuActionContext context)
        {
            // Resolved options are read only to seed the dialog; the write below uses the user's
            // pick, not this value.
            var resolvedRco = ResolveVendorRco(vendor, context);
            var folderBrowserWindow = _subFormFactory.CreateConsoleFolderBrowserView(resolvedRco.SccmFolder);
            var folderBrowserViewModel = (ConsoleFolderBrowserViewModel)folderBrowserWindow.DataContext;

            if (folderBrowserWindow.ShowDialog() == true)
            {
                string sccmFolder = string.Compare(folderBrowserViewModel.SelectedFolderPath, folderBrowserViewModel.RootFolderPath, StringComparison.OrdinalIgnoreCase) != 0
                    ? folderBrowserViewModel.SelectedFolderPath
                    : string.Empty;

                // The vendor's overlay is written before its products, matching the top-down order
                // used in every cascade here.
                WriteVendorOverlay(vendor, context, rco => rco.SccmFolder = sccmFolder);

                foreach (var product in vendor.Products)
                    WriteProductOverlay(product, context, rco => rco.SccmFolder = sccmFolder);

                return ContextMenuActionResult.SuccessWithChanges();
            }

            return ContextMenuActionResult.Cancelled();
        }
        /// <summary>
        /// Writes the chosen folder to the product's overlay alone; vendors and sibling products
        /// are left as they are.
        /// </summary>
        private ContextMenuActionResult SetSccmFolderForProduct(Product product, ContextMenuActionContext context)
        {
            var resolvedRco = ResolveProductRco(product, context);
            var folderBrowserWindow = _subFormFactory.CreateConsoleFolderBrowserView(resolvedRco.SccmFolder);
            var folderBrowserViewModel = (ConsoleFolderBrowserViewModel)folderBrowserWindow.DataContext;

            if (folderBrowserWindow.ShowDialog() == true)
            {
                string sccmFolder = string.Compare(folderBrowserViewModel.SelectedFolderPath, folderBrowserViewModel.RootFolderPath, StringComparison.OrdinalIgnoreCase) != 0
                    ? folderBrowserViewModel.SelectedFolderPath
                    : string.Empty;

                WriteProductOverlay(product, context, rco => rco.SccmFolder = sccmFolder);

                return ContextMenuActionResult.SuccessWithChanges();
            }

            return ContextMenuActionResult.Cancelled();
        }
        /// <summary>
        /// Same as the product handler, but resolves and writes at the level of the selection's
        /// Product and Configuration pair, with no cascade.
        /// </summary>
        private ContextMenuActionResult SetSccmFolderForConfiguration(ProductConfigurationSelection selection, ContextMenuActionContext context)
        {
            var resolvedRco = ResolveConfigurationRco(selection.Product, selection.Configuration, context);
            var folderBrowserWindow = _subFormFactory.CreateConsoleFolderBrowserView(resolvedRco.SccmFolder);
            var folderBrowserViewModel = (ConsoleFolderBrowserViewModel)folderBrowserWindow.DataContext;

            if (folderBrowserWindow.ShowDialog() == true)
            {
                string sccmFolder = string.Compare(folderBrowserViewModel.SelectedFolderPath, folderBrowserViewModel.RootFolderPath, StringComparison.OrdinalIgnoreCase) != 0
                    ? folderBrowserViewModel.SelectedFolderPath
                    : string.Empty;

                WriteConfigurationOverlay(selection.Product, selection.Configuration, context, rco => rco.SccmFolder = sccmFolder);

                return ContextMenuActionResult.SuccessWithChanges();
            }

            return ContextMenuActionResult.Cancelled();
        }
        /// <summary>
        /// Dispatches the install-behavior toggle by item type, with the same null, default and
        /// exception handling as the move action.
        /// </summary>
        private ContextMenuActionResult OnSetInstallBehavior(object selectedItem, ContextMenuActionContext context)
        {
            try
            {
                switch (selectedItem)
                {
                    case AllVendors allVendors:
                        return SetInstallBehaviorForAllVendors(allVendors, context);
                    case Vendor vendor:
                        return SetInstallBehaviorForVendor(vendor, context);
                    case Product product:
                        return SetInstallBehaviorForProduct(product, context);
                    case ProductConfigurationSelection configSelection:
                        return SetInstallBehaviorForConfiguration(configSelection, context);
                    default:
                        return ContextMenuActionResult.Cancelled();
                }
            }
            catch (Exception ex)
            {
                _messageDialogService.ShowError($"Error setting install behavior: {ex.Message}", "Error", MessageDialogButton.OK);
                return ContextMenuActionResult.Failed(ex.Message);
            }
        }
        /// <summary>
        /// Computes the new flag once from the all-vendors resolved value and pushes that exact
        /// value down, so every descendant is set to it rather than flipped on its own. For
        /// example, a resolved true gives false for all vendors and products, even one whose
        /// overlay already held false.
        /// </summary>
        private ContextMenuActionResult SetInstallBehaviorForAllVendors(AllVendors allVendors, ContextMenuActionContext context)
        {
            var resolvedRco = ResolveAllVendorsRco(allVendors, context);
            bool newValue = !resolvedRco.EnableInstallBehavior;

            // The lambdas capture newValue, not the resolved object, so each overlay receives a
            // plain bool.
            WriteAllVendorsOverlay(allVendors, context, rco => rco.EnableInstallBehavior = newValue);

            foreach (var vendor in allVendors.Vendors)
            {
                WriteVendorOverlay(vendor, context, rco => rco.EnableInstallBehavior = newValue);

                foreach (var product in vendor.Products)
                    WriteProductOverlay(product, context, rco => rco.EnableInstallBehavior = newValue);
            }

            return ContextMenuActionResult.SuccessWithChanges();
        }
        /// <summary>
        /// Same fixed-value cascade as the all-vendors toggle, seeded from the vendor's resolved
        /// value and limited to its products.
        /// </summary>
        private ContextMenuActionResult SetInstallBehaviorForVendor(Vendor vendor, ContextMenuActionContext context)
        {
            var resolvedRco = ResolveVendorRco(vendor, context);
            bool newValue = !resolvedRco.EnableInstallBehavior;

            WriteVendorOverlay(vendor, context, rco => rco.EnableInstallBehavior = newValue);

            foreach (var product in vendor.Products)
                WriteProductOverlay(product, context, rco => rco.EnableInstallBehavior = newValue);

            return ContextMenuActionResult.SuccessWithChanges();
        }
        /// <summary>
        /// No dialog is shown. The flip reads the value on the object handed to the lambda rather
        /// than a resolved value, so the product ends up with the opposite of whatever that object
        /// held when WriteProductOverlay invoked the lambda.
        /// </summary>
        private ContextMenuActionResult SetInstallBehaviorForProduct(Product product, ContextMenuActionContext context)
        {
            WriteProductOverlay(product, context, rco => rco.EnableInstallBehavior = !rco.EnableInstallBehavior);
            return ContextMenuActionResult.SuccessWithChanges();
        }
        /// <summary>
        /// Flips the configuration overlay's own value in the same way as the product toggle, with
        /// no cascade.
        /// </summary>
        private ContextMenuActionResult SetInstallBehaviorForConfiguration(ProductConfigurationSelection selection, ContextMenuActionContext context)
        {
            WriteConfigurationOverlay(selection.Product, selection.Configuration, context, rco => rco.EnableInstallBehavior = !rco.EnableInstallBehavior);
            return ContextMenuActionResult.SuccessWithChanges();
        }
        /// <summary>
        /// Dispatches the user-experience editor by item type, with the same null, default and
        /// exception handling as the other actions.
        /// </summary>
        private ContextMenuActionResult OnManageAppExperience(object selectedItem, ContextMenuActionContext context)
        {
            try
            {
                switch (selectedItem)
                {
                    case AllVendors allVendors:
                        return ManageAppExperienceForAllVendors(allVendors, context);
                    case Vendor vendor:
                        return ManageAppExperienceForVendor(vendor, context);
                    case Product product:
                        return ManageAppExperienceForProduct(product, context);
                    case ProductConfigurationSelection configSelection:
                        return ManageAppExperienceForConfiguration(configSelection, context);
                    default:
                        return ContextMenuActionResult.Cancelled();
                }
            }
            catch (Exception ex)
            {
                _messageDialogService.ShowError($"Error managing app experience: {ex.Message}", "Error", MessageDialogButton.OK);
                return ContextMenuActionResult.Failed(ex.Message);
            }
        }
        /// <summary>
        /// Opens the user-experience dialog with the all-vendors resolved values and Inherit flags,
        /// then cascades the result to vendors and products.
        /// </summary>
        private ContextMenuActionResult ManageAppExperienceForAllVendors(AllVendors allVendors, ContextMenuActionContext context)
        {
            var resolvedRco = ResolveAllVendorsRco(allVendors, context);
            // The second argument comes from AllVendors.SupportsUserInstall here, from
            // Vendor.SupportUserInstall() at vendor level and from Product.InstallationBehavior
            // for products and configurations. The ninth argument is true for the two group levels
            // and false for the other two.
            var appUserExperienceWindow = _subFormFactory.CreateAppUserExperienceView(
                resolvedRco.AppInstallBehavior,
                allVendors.SupportsUserInstall,
                resolvedRco.ConfigMgrAppLogonRequirement,
                resolvedRco.ConfigMgrAppProgramVisibility,
                resolvedRco.ConfigMgrAppRestartBehavior,
                resolvedRco.ConfigMgrAllowUserInteraction,
                resolvedRco.MaxRuntime,
                resolvedRco.EstimatedRuntime,
                true,
                resolvedRco.InheritInstallationBehavior,
                resolvedRco.InheritLogonRequirement,
                resolvedRco.InheritProgramVisibility,
                resolvedRco.InheritUserInteraction,
                resolvedRco.InheritMaxRuntime,
                resolvedRco.InheritEstimatedRuntime,
                resolvedRco.InheritRestartBehavior);

            if (appUserExperienceWindow.ShowDialog() == true)
            {
                // The view model is cast only after a confirmed dialog. Its UserExperience.Model
                // is read inside each lambda, so every write sees the dialog's final state.
                var userExperience = (UserExperienceViewModel)appUserExperienceWindow.DataContext;

                // AlignAppExperience copies both the seven values and the seven Inherit flags onto
                // the all-vendors overlay.
                WriteAllVendorsOverlay(allVendors, context, rco =>
                    AlignAppExperience(rco, userExperience.UserExperience.Model));

                foreach (var vendor in allVendors.Vendors)
                {
                    // Vendor overlays also get AlignAppExperience, so they take the dialog's
                    // Inherit flags as well as its values.
                    WriteVendorOverlay(vendor, context, rco =>
                        AlignAppExperience(rco, userExperience.UserExperience.Model));

                    // The vendor is resolved after its overlay has been written, and the dialog's
                    // values are then stamped onto the result. This one object, not each product's
                    // own options, is what every product of this vendor resolves its user
                    // experience against.
                    var resolvedVendorRco = SetAppExperience(ResolveVendorRco(vendor, context), userExperience.UserExperience.Model);
                    foreach (var product in vendor.Products)
                    {
                        // Products get SetAppExperience, which copies only the values, so each
                        // product overlay keeps its own Inherit flags.
                        WriteProductOverlay(product, context, rco =>
                            SetAppExperience(rco, userExperience.UserExperience.Model));
                        // Runs after the product's overlay write, with the vendor-level object
                        // built above.
                        product.ResolveUserExperience(resolvedVendorRco);
                    }
                }

                return ContextMenuActionResult.SuccessWithChanges();
            }

            return ContextMenuActionResult.Cancelled();
        }
        /// <summary>
        /// Vendor-level version of the all-vendors flow: Align on the vendor overlay, values only
        /// on each product, then each product resolves against the stamped vendor options.
        /// </summary>
        private ContextMenuActionResult ManageAppExperienceForVendor(Vendor vendor, ContextMenuActionContext context)
        {
            var resolvedRco = ResolveVendorRco(vendor, context);
            var appUserExperienceWindow = _subFormFactory.CreateAppUserExperienceView(
                resolvedRco.AppInstallBehavior,
                vendor.SupportUserInstall(),
                resolvedRco.ConfigMgrAppLogonRequirement,
                resolvedRco.ConfigMgrAppProgramVisibility,
                resolvedRco.ConfigMgrAppRestartBehavior,
                resolvedRco.ConfigMgrAllowUserInteraction,
                resolvedRco.MaxRuntime,
                resolvedRco.EstimatedRuntime,
                true,
                resolvedRco.InheritInstallationBehavior,
                resolvedRco.InheritLogonRequirement,
                resolvedRco.InheritProgramVisibility,
                resolvedRco.InheritUserInteraction,
                resolvedRco.InheritMaxRuntime,
                resolvedRco.InheritEstimatedRuntime,
                resolvedRco.InheritRestartBehavior);

            if (appUserExperienceWindow.ShowDialog() == true)
            {
                var userExperience = (UserExperienceViewModel)appUserExperienceWindow.DataContext;

                WriteVendorOverlay(vendor, context, rco =>
                    AlignAppExperience(rco, userExperience.UserExperience.Model));

                // Resolved after WriteVendorOverlay, so the vendor's resolution is read once the
                // new overlay is in place, then overwritten with the dialog's values.
                var resolvedRcoVendor = SetAppExperience(ResolveVendorRco(vendor, context), userExperience.UserExperience.Model);
                foreach (var product in vendor.Products)
                {
                    WriteProductOverlay(product, context, rco =>
                        SetAppExperience(rco, userExperience.UserExperience.Model));
                    product.ResolveUserExperience(resolvedRcoVendor);
                }

                return ContextMenuActionResult.SuccessWithChanges();
            }

            return ContextMenuActionResult.Cancelled();
        }
        /// <summary>
        /// Edits a single product; the ninth argument is false and the second is the product's
        /// InstallationBehavior.
        /// </summary>
        private ContextMenuActionResult ManageAppExperienceForProduct(Product product, ContextMenuActionContext context)
        {
            var resolvedRco = ResolveProductRco(product, context);
            var appUserExperienceWindow = _subFormFactory.CreateAppUserExperienceView(
                resolvedRco.AppInstallBehavior,
                product.InstallationBehavior,
                resolvedRco.ConfigMgrAppLogonRequirement,
                resolvedRco.ConfigMgrAppProgramVisibility,
                resolvedRco.ConfigMgrAppRestartBehavior,
                resolvedRco.ConfigMgrAllowUserInteraction,
                resolvedRco.MaxRuntime,
                resolvedRco.EstimatedRuntime,
                false,
                resolvedRco.InheritInstallationBehavior,
                resolvedRco.InheritLogonRequirement,
                resolvedRco.InheritProgramVisibility,
                resolvedRco.InheritUserInteraction,
                resolvedRco.InheritMaxRuntime,
                resolvedRco.InheritEstimatedRuntime,
                resolvedRco.InheritRestartBehavior);

            if (appUserExperienceWindow.ShowDialog() == true)
            {
                var userExperience = (UserExperienceViewModel)appUserExperienceWindow.DataContext;

                // ResolveUserExperience runs inside the lambda, on the options object that
                // SetAppExperience has just filled. The product is therefore resolved against that
                // object, not against a vendor's options.
                WriteProductOverlay(product, context, rco =>
                {
                    var options = SetAppExperience(rco, userExperience.UserExperience.Model);
                    product.ResolveUserExperience(options);
                });

                return ContextMenuActionResult.SuccessWithChanges();
            }

            return ContextMenuActionResult.Cancelled();
        }
        /// <summary>
        /// Seeds the dialog from the configuration's resolved options, but the second argument
        /// still comes from the owning product.
        /// </summary>
        private ContextMenuActionResult ManageAppExperienceForConfiguration(ProductConfigurationSelection selection, ContextMenuActionContext context)
        {
            var product = selection.Product;
            var configuration = selection.Configuration;
            var resolvedRco = ResolveConfigurationRco(product, configuration, context);
            var appUserExperienceWindow = _subFormFactory.CreateAppUserExperienceView(
                resolvedRco.AppInstallBehavior,
                product.InstallationBehavior,
                resolvedRco.ConfigMgrAppLogonRequirement,
                resolvedRco.ConfigMgrAppProgramVisibility,
                resolvedRco.ConfigMgrAppRestartBehavior,
                resolvedRco.ConfigMgrAllowUserInteraction,
                resolvedRco.MaxRuntime,
                resolvedRco.EstimatedRuntime,
                false,
                resolvedRco.InheritInstallationBehavior,
                resolvedRco.InheritLogonRequirement,
                resolvedRco.InheritProgramVisibility,
                resolvedRco.InheritUserInteraction,
                resolvedRco.InheritMaxRuntime,
                resolvedRco.InheritEstimatedRuntime,
                resolvedRco.InheritRestartBehavior);

            if (appUserExperienceWindow.ShowDialog() == true)
            {
                var userExperience = (UserExperienceViewModel)appUserExperienceWindow.DataContext;

                // Only the values are written for a configuration. Unlike the product handler, no
                // ResolveUserExperience call follows.
                WriteConfigurationOverlay(product, configuration, context, rco =>
                    SetAppExperience(rco, userExperience.UserExperience.Model));

                return ContextMenuActionResult.SuccessWithChanges();
            }

            return ContextMenuActionResult.Cancelled();
        }
        /// <summary>
        /// Copies the dialog model onto an options object in place, including all seven Inherit
        /// flags; used only for the all-vendors and vendor overlays.
        /// </summary>
        private void AlignAppExperience(RightClickOptions options, TordeNia.ConfigMgr.UserExperience userExperience)
        {
            options.AppInstallBehavior = userExperience.InstallationBehavior;
            options.ConfigMgrAppLogonRequirement = userExperience.LogonRequirement;
            options.ConfigMgrAppProgramVisibility = userExperience.ProgramVisibility;
            options.ConfigMgrAppRestartBehavior = userExperience.RestartBehavior;
            options.ConfigMgrAllowUserInteraction = userExperience.AllowUserInteraction;
            options.MaxRuntime = userExperience.MaxRuntime;
            options.EstimatedRuntime = userExperience.EstimatedRuntime;

            options.InheritInstallationBehavior = userExperience.InheritInstallationBehavior;
            options.InheritLogonRequirement = userExperience.InheritLogonRequirement;
            options.InheritProgramVisibility = userExperience.InheritProgramVisibility;
            // The option's InheritUserInteraction is fed from the model's
            // InheritAllowUserInteraction; the names differ.
            options.InheritUserInteraction = userExperience.InheritAllowUserInteraction;
            options.InheritMaxRuntime = userExperience.InheritMaxRuntime;
            options.InheritEstimatedRuntime = userExperience.InheritEstimatedRuntime;
            options.InheritRestartBehavior = userExperience.InheritRestartBehavior;
        }
        /// <summary>
        /// Copies the same seven values as AlignAppExperience but none of the Inherit flags. It
        /// returns the instance it was given so the call can be chained, and it modifies that
        /// argument instead of making a copy.
        /// </summary>
        private RightClickOptions SetAppExperience(RightClickOptions options, TordeNia.ConfigMgr.UserExperience userExperience)
        {
            options.AppInstallBehavior = userExperience.InstallationBehavior;
            options.ConfigMgrAppLogonRequirement = userExperience.LogonRequirement;
            options.ConfigMgrAppProgramVisibility = userExperience.ProgramVisibility;
            options.ConfigMgrAppRestartBehavior = userExperience.RestartBehavior;
            options.ConfigMgrAllowUserInteraction = userExperience.AllowUserInteraction;
            options.MaxRuntime = userExperience.MaxRuntime;
            options.EstimatedRuntime = userExperience.EstimatedRuntime;
            return options;
        }
        /// <summary>
        /// Dispatches the role-scope-tag editor by item type, with the same null, default and
        /// exception handling as the other actions.
        /// </summary>
        private ContextMenuActionResult OnManageSccmRoleScopeTags(object selectedItem, ContextMenuActionContext context)
        {
            try
            {
                switch (selectedItem)
                {
                    case Product product:
                        return ManageSccmScopeTagsForProduct(product, context);
                    case Vendor vendor:
                        return ManageSccmScopeTagsForVendor(vendor, context);
                    case AllVendors allVendors:
                        return ManageSccmScopeTagsForAllVendors(allVendors, context);
                    case ProductConfigurationSelection configSelection:
                        return ManageSccmScopeTagsForConfiguration(configSelection, context);
                    default:
                        return ContextMenuActionResult.Cancelled();
                }
            }
            catch (Exception ex)
            {
                _messageDialogService.ShowError($"Error managing SCCM role scope tags: {ex.Message}", "Error", MessageDialogButton.OK);
                return ContextMenuActionResult.Failed(ex.Message);
            }
        }
        /// <summary>
        /// Shows the tag dialog seeded with the product's resolved tag IDs and enforce flag, and
        /// writes the user's choice to the product overlay only.
        /// </summary>
        private ContextMenuActionResult ManageSccmScopeTagsForProduct(Product product, ContextMenuActionContext context)
        {
            var resolvedRco = ResolveProductRco(product, context);
            // The first argument is the product's name; the vendor and all-vendors handlers pass
            // their own name or a fixed label in this position.
            var view = _subFormFactory.CreateSmsSecuredCategoryView(product.Name, resolvedRco.SccmRoleScopeTagIDs, resolvedRco.SccmEnforceRoleScopeTags);

            if (view.ShowDialog() == true)
            {
                var viewModel = (SmsSecuredCategoryViewModel)view.DataContext;
                // ToList materializes the selected IDs once after the dialog closes, so later
                // changes to the view model cannot change what is written.
                var selectedIds = viewModel.GetSelectedItemIds().ToList();
                var enforce = viewModel.Enforce;

                WriteProductOverlay(product, context, rco =>
                {
                    // Only one overlay is written here, so the list instance is handed over
                    // directly without a copy.
                    rco.SccmRoleScopeTagIDs = selectedIds;
                    rco.SccmEnforceRoleScopeTags = enforce;
                });

                return ContextMenuActionResult.SuccessWithChanges();
            }

            return ContextMenuActionResult.Cancelled();
        }
        /// <summary>
        /// Same as the product handler, but resolves and writes at configuration level and passes
        /// the configuration's name to the dialog.
        /// </summary>
        private ContextMenuActionResult ManageSccmScopeTagsForConfiguration(ProductConfigurationSelection selection, ContextMenuActionContext context)
        {
            var product = selection.Product;
            var configuration = selection.Configuration;
            var resolvedRco = ResolveConfigurationRco(product, configuration, context);
            var view = _subFormFactory.CreateSmsSecuredCategoryView(configuration.Name, resolvedRco.SccmRoleScopeTagIDs, resolvedRco.SccmEnforceRoleScopeTags);

            if (view.ShowDialog() == true)
            {
                var viewModel = (SmsSecuredCategoryViewModel)view.DataContext;
                var selectedIds = viewModel.GetSelectedItemIds().ToList();
                var enforce = viewModel.Enforce;

                WriteConfigurationOverlay(product, configuration, context, rco =>
                {
                    // As in the product case, the one materialized list instance goes straight to
                    // the single configuration overlay.
                    rco.SccmRoleScopeTagIDs = selectedIds;
                    rco.SccmEnforceRoleScopeTags = enforce;
                });

                return ContextMenuActionResult.SuccessWithChanges();
            }

            return ContextMenuActionResult.Cancelled();
        }
        /// <summary>
        /// Writes the chosen tags and enforce flag to the vendor overlay and then to every product
        /// of that vendor.
        /// </summary>
        private ContextMenuActionResult ManageSccmScopeTagsForVendor(Vendor vendor, ContextMenuActionContext context)
        {
            var resolvedRco = ResolveVendorRco(vendor, context);
            var view = _subFormFactory.CreateSmsSecuredCategoryView(vendor.Name, resolvedRco.SccmRoleScopeTagIDs, resolvedRco.SccmEnforceRoleScopeTags);

            if (view.ShowDialog() == true)
            {
                var viewModel = (SmsSecuredCategoryViewModel)view.DataContext;
                var selectedIds = viewModel.GetSelectedItemIds().ToList();
                var enforce = viewModel.Enforce;

                WriteVendorOverlay(vendor, context, rco =>
                {
                    // Each overlay gets its own new List copy, so a later edit to one overlay's
                    // tag list cannot show up in another. The vendor and all its products still
                    // receive identical IDs and the same enforce flag.
                    rco.SccmRoleScopeTagIDs = new List<string>(selectedIds);
                    rco.SccmEnforceRoleScopeTags = enforce;
                });

                foreach (var product in vendor.Products)
                {
                    WriteProductOverlay(product, context, rco =>
                    {
                        rco.SccmRoleScopeTagIDs = new List<string>(selectedIds);
                        rco.SccmEnforceRoleScopeTags = enforce;
                    });
                }

                return ContextMenuActionResult.SuccessWithChanges();
            }

            return ContextMenuActionResult.Cancelled();
        }
        /// <summary>
        /// Top-level tag editor: one dialog choice is cascaded to the all-vendors overlay, every
        /// vendor and every product, but not to configurations.
        /// </summary>
        private ContextMenuActionResult ManageSccmScopeTagsForAllVendors(AllVendors allVendors, ContextMenuActionContext context)
        {
            var resolvedRco = ResolveAllVendorsRco(allVendors, context);
            // No single node name exists at this level, so the fixed label All Vendors is passed
            // where the other handlers pass a name.
            var view = _subFormFactory.CreateSmsSecuredCategoryView("All Vendors", resolvedRco.SccmRoleScopeTagIDs, resolvedRco.SccmEnforceRoleScopeTags);

            if (view.ShowDialog() == true)
            {
                var viewModel = (SmsSecuredCategoryViewModel)view.DataContext;
                var selectedIds = viewModel.GetSelectedItemIds().ToList();
                var enforce = viewModel.Enforce;

                // The enforce value and ID list were captured before any write, so every level in
                // the cascade receives the same snapshot.
                WriteAllVendorsOverlay(allVendors, context, rco =>
                {
                    rco.SccmRoleScopeTagIDs = new List<string>(selectedIds);
                    rco.SccmEnforceRoleScopeTags = enforce;
                });

                // Vendors are visited in the order AllVendors.Vendors yields them, and each
                // vendor's products are written right after that vendor's overlay.
                foreach (var vendor in allVendors.Vendors)
                {
                    WriteVendorOverlay(vendor, context, rco =>
                    {
                        rco.SccmRoleScopeTagIDs = new List<string>(selectedIds);
                        rco.SccmEnforceRoleScopeTags = enforce;
                    });

                    foreach (var product in vendor.Products)
                    {
                        WriteProductOverlay(product, context, rco =>
                        {
                            rco.SccmRoleScopeTagIDs = new List<string>(selectedIds);
                            rco.SccmEnforceRoleScopeTags = enforce;
                        });
                    }
                }

                return ContextMenuActionResult.SuccessWithChanges();
            }

            return ContextMenuActionResult.Cancelled();
        }
    }
}
