/*
 * Implements the SCCM-related context-menu actions of the product tree: picking a console folder,
 * toggling install behavior, editing the app user experience, and editing role scope tags, plus a
 * dispatcher for categories. Each On... dispatcher switches on the runtime type of the selected
 * node and routes it to a handler for AllVendors, Vendor, Product or
 * ProductConfigurationSelection. Unknown types return Cancelled, and exceptions are shown in an
 * error dialog and returned as Failed. Most handlers read the node's current options through a
 * Resolve...Rco helper, open a sub-form from _subFormFactory seeded with those values, and, if the
 * dialog returns true, pass a mutation lambda to the matching Write...Overlay helper. Changes made
 * at AllVendors or Vendor level cascade to the vendors and products below but never to
 * configurations, and a dismissed dialog returns Cancelled without writing anything.
 */
using AlroRex.UI.Services;
using static PelbeFen.Enums;
using TordeNia;
using TordeNia.ConfigMgr;
using CalteVan.DI;
using CalteVan.ViewModel;
using CalteVan.ViewModel.ConfigMgr;
using System;
using System.Collections.Generic;
using System.Linq;
using System.Windows;

namespace CalteVan.Services
{
    /// <summary>
    /// Drives the product-tree context menu actions: gathers user input from sub-forms
    /// (folder browser, user experience, SCCM scope tags/categories) and applies the result
    /// to the right-click options of the selected node and its children.
    /// </summary>
    public partial class ProductTreeContextMenuService : IProductTreeContextMenuService
    {
        #region SCCM Folder Management

        /// <summary>
        /// Root-level folder action. The browser opens with a null starting path, while the lower
        /// levels seed it with their resolved SccmFolder. On OK the chosen folder is written to the
        /// AllVendors overlay and then to every vendor and every product beneath it, replacing any
        /// folder set lower down. Configurations are not visited.
        /// </summary>
        private ContextMenuActionResult SetSccmFolderForAllVendors(AllVendors allVendors, ContextMenuActionContext context)
        {
            var window = _subFormFactory.CreateConsoleFolderBrowserView(null);
            // The view model is captured before the dialog opens and read after it closes, so
            // SelectedFolderPath holds the user's final choice.
            var viewModel = window.DataContext as ConsoleFolderBrowserViewModel;

            if (window.ShowDialog() == true)
            {
                // Choosing the root itself stores an empty string rather than the root path. The
                // comparison ignores case, so with a root of "\Apps" a selection of "\APPS" also
                // becomes empty, while "\Apps\Tools" is stored as is.
                string sccmFolder = string.Compare(viewModel.SelectedFolderPath, viewModel.RootFolderPath, StringComparison.OrdinalIgnoreCase) != 0
                    ? viewModel.SelectedFolderPath : string.Empty;

                // Writes go parent first, then each vendor, then that vendor's products, all with
                // the same sccmFolder value.
                WriteAllVendorsOverlay(allVendors, context, rco => rco.SccmFolder = sccmFolder);
                foreach (var vendor in allVendors.Vendors)
                {
                    WriteVendorOverlay(vendor, context, rco => rco.SccmFolder = sccmFolder);
                    foreach (var product in vendor.Products)
                    {
                        WriteProductOverlay(product, context, rco => rco.SccmFolder = sccmFolder);
                    }
                }
                return ContextMenuActionResult.SuccessWithChanges();
            }
            return ContextMenuActionResult.Cancelled();
        }

        /// <summary>
        /// Vendor-level folder action. The browser is seeded with the vendor's resolved SccmFolder,
        /// and on OK the result is written to the vendor and to each of its products, but not to
        /// their configurations.
        /// </summary>
        private ContextMenuActionResult SetSccmFolderForVendor(Vendor vendor, ContextMenuActionContext context)
        {
            var rco = ResolveVendorRco(vendor, context);
            var window = _subFormFactory.CreateConsoleFolderBrowserView(rco.SccmFolder);
            var viewModel = window.DataContext as ConsoleFolderBrowserViewModel;

            if (window.ShowDialog() == true)
            {
                string sccmFolder = string.Compare(viewModel.SelectedFolderPath, viewModel.RootFolderPath, StringComparison.OrdinalIgnoreCase) != 0
                    ? viewModel.SelectedFolderPath : string.Empty;

                WriteVendorOverlay(vendor, context, c => c.SccmFolder = sccmFolder);
                foreach (var product in vendor.Products)
                {
                    WriteProductOverlay(product, context, c => c.SccmFolder = sccmFolder);
                }
                return ContextMenuActionResult.SuccessWithChanges();
            }
            return ContextMenuActionResult.Cancelled();
        }

        /// <summary>
        /// Product-level folder action. Only the product overlay is written; the folder values of
        /// its configurations stay unchanged.
        /// </summary>
        private ContextMenuActionResult SetSccmFolderForProduct(Product product, ContextMenuActionContext context)
        {
            var rco = ResolveProductRco(product, context);
            var window = _subFormFactory.CreateConsoleFolderBrowserView(rco.SccmFolder);
            var viewModel = window.DataContext as ConsoleFolderBrowserViewModel;

            if (window.ShowDialog() == true)
            {
                string sccmFolder = string.Compare(viewModel.SelectedFolderPath, viewModel.RootFolderPath, StringComparison.OrdinalIgnoreCase) != 0
                    ? viewModel.SelectedFolderPath : string.Empty;
                WriteProductOverlay(product, context, c => c.SccmFolder = sccmFolder);
                return ContextMenuActionResult.SuccessWithChanges();
            }
            return ContextMenuActionResult.Cancelled();
        }

        /// <summary>
        /// Configuration-level folder action. Both the resolve and the write need the owning
        /// product as well as the configuration taken from the selection.
        /// </summary>
        private ContextMenuActionResult SetSccmFolderForConfiguration(ProductConfigurationSelection selection, ContextMenuActionContext context)
        {
            var rco = ResolveConfigurationRco(selection.Product, selection.Configuration, context);
            var window = _subFormFactory.CreateConsoleFolderBrowserView(rco.SccmFolder);
            var viewModel = window.DataContext as ConsoleFolderBrowserViewModel;

            if (window.ShowDialog() == true)
            {
                string sccmFolder = string.Compare(viewModel.SelectedFolderPath, viewModel.RootFolderPath, StringComparison.OrdinalIgnoreCase) != 0
                    ? viewModel.SelectedFolderPath : string.Empty;
                WriteConfigurationOverlay(selection.Product, selection.Configuration, context, c => c.SccmFolder = sccmFolder);
                return ContextMenuActionResult.SuccessWithChanges();
            }
            return ContextMenuActionResult.Cancelled();
        }

        #endregion

        #region Install Behavior Management

        /// <summary>
        /// Dispatches the install-behavior toggle by node type. None of these handlers opens a
        /// dialog, so a known node type always yields SuccessWithChanges unless an exception is
        /// thrown.
        /// </summary>
        private ContextMenuActionResult OnSetInstallBehavior(object selectedItem, ContextMenuActionContext context)
        {
            try
            {
                if (selectedItem is AllVendors allVendors)
                    return SetInstallBehaviorForAllVendors(allVendors, context);
                if (selectedItem is Vendor vendor)
                    return SetInstallBehaviorForVendor(vendor, context);
                if (selectedItem is Product product)
                    return SetInstallBehaviorForProduct(product, context);
                if (selectedItem is ProductConfigurationSelection configSelection)
                    return SetInstallBehaviorForConfiguration(configSelection, context);
                // A node of any other type is reported as Cancelled, the same result a dismissed
                // dialog gives elsewhere in this class.
                return ContextMenuActionResult.Cancelled();
            }
            catch (Exception ex)
            {
                // The user sees the exception message in an error dialog, and the same text is
                // carried back in the Failed result.
                _messageDialogService.ShowError($"Error setting install behavior: {ex.Message}", "Error", MessageDialogButton.OK);
                return ContextMenuActionResult.Failed(ex.Message);
            }
        }

        /// <summary>
        /// The new value is the inverse of the root's resolved flag, computed once and written as a
        /// fixed value to every level. For example, if the root resolves to false and one product
        /// is already true, every vendor and product ends up true instead of each flipping its own
        /// value.
        /// </summary>
        private ContextMenuActionResult SetInstallBehaviorForAllVendors(AllVendors allVendors, ContextMenuActionContext context)
        {
            var rco = ResolveAllVendorsRco(allVendors, context);
            // newValue is taken before any overlay is written, so every lambda below applies the
            // same value even after the root overlay has changed.
            var newValue = !rco.EnableInstallBehavior;

            WriteAllVendorsOverlay(allVendors, context, c => c.EnableInstallBehavior = newValue);
            foreach (var vendor in allVendors.Vendors)
            {
                WriteVendorOverlay(vendor, context, c => c.EnableInstallBehavior = newValue);
                foreach (var product in vendor.Products)
                {
                    WriteProductOverlay(product, context, c => c.EnableInstallBehavior = newValue);
                }
            }
            return ContextMenuActionResult.SuccessWithChanges();
        }

        /// <summary>
        /// Same fixed-value toggle as the root version, based on the vendor's resolved flag and
        /// applied to the vendor and all of its products.
        /// </summary>
        private ContextMenuActionResult SetInstallBehaviorForVendor(Vendor vendor, ContextMenuActionContext context)
        {
            var rco = ResolveVendorRco(vendor, context);
            var newValue = !rco.EnableInstallBehavior;

            WriteVendorOverlay(vendor, context, c => c.EnableInstallBehavior = newValue);
            foreach (var product in vendor.Products)
            {
                WriteProductOverlay(product, context, c => c.EnableInstallBehavior = newValue);
            }
            return ContextMenuActionResult.SuccessWithChanges();
        }

        /// <summary>
        /// Here the lambda inverts the EnableInstallBehavior of the options object it is given, so
        /// the result depends on what WriteProductOverlay passes in rather than on a value resolved
        /// beforehand.
        /// </summary>
        private ContextMenuActionResult SetInstallBehaviorForProduct(Product product, ContextMenuActionContext context)
        {
            WriteProductOverlay(product, context, c => c.EnableInstallBehavior = !c.EnableInstallBehavior);
            return ContextMenuActionResult.SuccessWithChanges();
        }

        /// <summary>
        /// Same toggle as the product case, applied to the configuration's options through its
        /// owning product.
        /// </summary>
        private ContextMenuActionResult SetInstallBehaviorForConfiguration(ProductConfigurationSelection selection, ContextMenuActionContext context)
        {
            WriteConfigurationOverlay(selection.Product, selection.Configuration, context, c => c.EnableInstallBehavior = !c.EnableInstallBehavior);
            return ContextMenuActionResult.SuccessWithChanges();
        }

        #endregion

        #region App User Experience Management

        /// <summary>
        /// Dispatches the user-experience editor by node type, using the same type order and error
        /// handling as the install-behavior dispatcher.
        /// </summary>
        private ContextMenuActionResult OnManageAppExperience(object selectedItem, ContextMenuActionContext context)
        {
            try
            {
                if (selectedItem is AllVendors allVendors)
                    return ManageAppExperienceForAllVendors(allVendors, context);
                if (selectedItem is Vendor vendor)
                    return ManageAppExperienceForVendor(vendor, context);
                if (selectedItem is Product product)
                    return ManageAppExperienceForProduct(product, context);
                if (selectedItem is ProductConfigurationSelection configSelection)
                    return ManageAppExperienceForConfiguration(configSelection, context);
                return ContextMenuActionResult.Cancelled();
            }
            catch (Exception ex)
            {
                _messageDialogService.ShowError($"Error managing app experience: {ex.Message}", "Error", MessageDialogButton.OK);
                return ContextMenuActionResult.Failed(ex.Message);
            }
        }

        /// <summary>
        /// Seeds the user-experience dialog with the root's resolved values and inherit flags. The
        /// root and vendor handlers pass true as the ninth argument, while the product and
        /// configuration handlers pass false.
        /// </summary>
        private ContextMenuActionResult ManageAppExperienceForAllVendors(AllVendors allVendors, ContextMenuActionContext context)
        {
            var rco = ResolveAllVendorsRco(allVendors, context);
            var window = _subFormFactory.CreateAppUserExperienceView(
                rco.AppInstallBehavior, allVendors.SupportsUserInstall, rco.ConfigMgrAppLogonRequirement, rco.ConfigMgrAppProgramVisibility,
                rco.ConfigMgrAppRestartBehavior, rco.ConfigMgrAllowUserInteraction, rco.MaxRuntime, rco.EstimatedRuntime, true,
                rco.InheritInstallationBehavior, rco.InheritLogonRequirement, rco.InheritProgramVisibility,
                rco.InheritUserInteraction, rco.InheritMaxRuntime, rco.InheritEstimatedRuntime, rco.InheritRestartBehavior
            );
            if (window.ShowDialog() == true)
            {
                // The view model is read only after OK, and its UserExperience.Model supplies
                // every value written below.
                var viewModel = window.DataContext as UserExperienceViewModel;

                // Root and vendor overlays use AlignAppExperience, which also copies the inherit
                // flags. Product overlays use SetAppExperience, which copies only the values and
                // leaves each product's inherit flags as they were.
                WriteAllVendorsOverlay(allVendors, context, c => AlignAppExperience(c, viewModel.UserExperience.Model));
                foreach (var vendor in allVendors.Vendors)
                {
                    WriteVendorOverlay(vendor, context, c => AlignAppExperience(c, viewModel.UserExperience.Model));
                    // The vendor's options are resolved after its overlay has been written and
                    // then updated with the model. SetAppExperience returns the same object it
                    // modified, so vendorRco is that updated instance, and it is shared by all of
                    // this vendor's products.
                    var vendorRco = SetAppExperience(ResolveVendorRco(vendor, context), viewModel.UserExperience.Model);
                    foreach (var product in vendor.Products)
                    {
                        WriteProductOverlay(product, context, c => SetAppExperience(c, viewModel.UserExperience.Model));
                        // Each product re-resolves its user experience from the vendor's updated
                        // options, and this happens only after its own overlay has been written.
                        product.ResolveUserExperience(vendorRco);
                    }
                }
                return ContextMenuActionResult.SuccessWithChanges();
            }
            return ContextMenuActionResult.Cancelled();
        }

        /// <summary>
        /// Vendor-level version of the root flow. The user-install argument comes from the vendor's
        /// SupportUserInstall() method rather than from a property.
        /// </summary>
        private ContextMenuActionResult ManageAppExperienceForVendor(Vendor vendor, ContextMenuActionContext context)
        {
            var rco = ResolveVendorRco(vendor, context);
            var window = _subFormFactory.CreateAppUserExperienceView(
                rco.AppInstallBehavior, vendor.SupportUserInstall(), rco.ConfigMgrAppLogonRequirement, rco.ConfigMgrAppProgramVisibility,
                rco.ConfigMgrAppRestartBehavior, rco.ConfigMgrAllowUserInteraction, rco.MaxRuntime, rco.EstimatedRuntime, true,
                rco.InheritInstallationBehavior, rco.InheritLogonRequirement, rco.InheritProgramVisibility,
                rco.InheritUserInteraction, rco.InheritMaxRuntime, rco.InheritEstimatedRuntime, rco.InheritRestartBehavior
            );
            if (window.ShowDialog() == true)
            {
                var viewModel = window.DataContext as UserExperienceViewModel;

                // AlignAppExperience copies the inherit flags into the vendor overlay too, so the
                // vendor's inherit settings follow the dialog.
                WriteVendorOverlay(vendor, context, c => AlignAppExperience(c, viewModel.UserExperience.Model));

                var vendorRco = SetAppExperience(ResolveVendorRco(vendor, context), viewModel.UserExperience.Model);
                foreach (var product in vendor.Products)
                {
                    WriteProductOverlay(product, context, c => SetAppExperience(c, viewModel.UserExperience.Model));
                    product.ResolveUserExperience(vendorRco);
                }
                return ContextMenuActionResult.SuccessWithChanges();
            }
            return ContextMenuActionResult.Cancelled();
        }

        /// <summary>
        /// Product-level editor. Its second argument is the product's own InstallationBehavior, and
        /// the ninth argument is false.
        /// </summary>
        private ContextMenuActionResult ManageAppExperienceForProduct(Product product, ContextMenuActionContext context)
        {
            var rco = ResolveProductRco(product, context);
            var window = _subFormFactory.CreateAppUserExperienceView(
                rco.AppInstallBehavior, product.InstallationBehavior, rco.ConfigMgrAppLogonRequirement, rco.ConfigMgrAppProgramVisibility,
                rco.ConfigMgrAppRestartBehavior, rco.ConfigMgrAllowUserInteraction, rco.MaxRuntime, rco.EstimatedRuntime, false,
                rco.InheritInstallationBehavior, rco.InheritLogonRequirement, rco.InheritProgramVisibility,
                rco.InheritUserInteraction, rco.InheritMaxRuntime, rco.InheritEstimatedRuntime, rco.InheritRestartBehavior
            );
            if (window.ShowDialog() == true)
            {
                var viewModel = window.DataContext as UserExperienceViewModel;

                // Inside the lambda the product's options are updated, and the same object is
                // passed to ResolveUserExperience. The product therefore resolves from its own new
                // values rather than from its vendor's.
                WriteProductOverlay(product, context, c =>
                {
                    var productRco = SetAppExperience(c, viewModel.UserExperience.Model);
                    product.ResolveUserExperience(productRco);
                });
                return ContextMenuActionResult.SuccessWithChanges();
            }
            return ContextMenuActionResult.Cancelled();
        }

        /// <summary>
        /// Configuration-level editor, seeded from the configuration's resolved options but with
        /// the owning product's InstallationBehavior as the second argument.
        /// </summary>
        private ContextMenuActionResult ManageAppExperienceForConfiguration(ProductConfigurationSelection selection, ContextMenuActionContext context)
        {
            var product = selection.Product;
            var config = selection.Configuration;
            var rco = ResolveConfigurationRco(product, config, context);
            var window = _subFormFactory.CreateAppUserExperienceView(
                rco.AppInstallBehavior,
                product.InstallationBehavior,
                rco.ConfigMgrAppLogonRequirement,
                rco.ConfigMgrAppProgramVisibility,
                rco.ConfigMgrAppRestartBehavior,
                rco.ConfigMgrAllowUserInteraction,
                rco.MaxRuntime, 
                rco.EstimatedRuntime, 
                false,
                rco.InheritInstallationBehavior,
                rco.InheritLogonRequirement,
                rco.InheritProgramVisibility,
                rco.InheritUserInteraction,
                rco.InheritMaxRuntime,
                rco.InheritEstimatedRuntime,
                rco.InheritRestartBehavior
            );
            if (window.ShowDialog() == true)
            {
                var viewModel = window.DataContext as UserExperienceViewModel;

                // Only the values are written, through SetAppExperience. Unlike the product case,
                // ResolveUserExperience is not called here and the inherit flags are not written.
                WriteConfigurationOverlay(product, config, context, c => SetAppExperience(c, viewModel.UserExperience.Model));
                return ContextMenuActionResult.SuccessWithChanges();
            }
            return ContextMenuActionResult.Cancelled();
        }

        /// <summary>
        /// Copies the seven experience values and their seven inherit flags from the model into the
        /// options. The model's InheritAllowUserInteraction maps to the options'
        /// InheritUserInteraction.
        /// </summary>
        private void AlignAppExperience(RightClickOptions options, UserExperience userExperience)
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
            options.InheritUserInteraction = userExperience.InheritAllowUserInteraction;
            options.InheritMaxRuntime = userExperience.InheritMaxRuntime;
            options.InheritEstimatedRuntime = userExperience.InheritEstimatedRuntime;
            options.InheritRestartBehavior = userExperience.InheritRestartBehavior;
        }

        /// <summary>
        /// Copies the same seven values as AlignAppExperience but no inherit flags. It returns the
        /// object it was given, so a call can be used inline, as the vendor handlers do to build
        /// vendorRco.
        /// </summary>
        private RightClickOptions SetAppExperience(RightClickOptions options, UserExperience userExperience)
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

        #endregion

        #region SCCM Role Scope Tags Management

        /// <summary>
        /// Dispatches the scope-tag editor. This dispatcher tests Product first, while the others
        /// in this class start with AllVendors, but each type still reaches its own handler.
        /// </summary>
        private ContextMenuActionResult OnManageSccmRoleScopeTags(object selectedItem, ContextMenuActionContext context)
        {
            try
            {
                if (selectedItem is Product product)
                    return ManageSccmScopeTagsForProduct(product, context);
                if (selectedItem is Vendor vendor)
                    return ManageSccmScopeTagsForVendor(vendor, context);
                if (selectedItem is AllVendors allVendors)
                    return ManageSccmScopeTagsForAllVendors(allVendors, context);
                if (selectedItem is ProductConfigurationSelection configSelection)
                    return ManageSccmScopeTagsForConfiguration(configSelection, context);
                return ContextMenuActionResult.Cancelled();
            }
            catch (Exception ex)
            {
                _messageDialogService.ShowError($"Error managing SCCM role scope tags: {ex.Message}", "Error", MessageDialogButton.OK);
                return ContextMenuActionResult.Failed(ex.Message);
            }
        }

        /// <summary>
        /// The dialog is titled with the product name and preselected with the product's resolved
        /// tag IDs and enforce flag.
        /// </summary>
        private ContextMenuActionResult ManageSccmScopeTagsForProduct(Product product, ContextMenuActionContext context)
        {
            var rco = ResolveProductRco(product, context);
            var window = _subFormFactory.CreateSmsSecuredCategoryView(product.Name, rco.SccmRoleScopeTagIDs, rco.SccmEnforceRoleScopeTags);
            if (window.ShowDialog() == true)
            {
                var viewModel = window.DataContext as SmsSecuredCategoryViewModel;
                // ToList reads the selection once, after the dialog has closed. At product level
                // that list object is assigned directly to the overlay.
                var selectedIds = viewModel.GetSelectedItemIds().ToList();
                var enforce = viewModel.Enforce;

                WriteProductOverlay(product, context, c =>
                {
                    c.SccmRoleScopeTagIDs = selectedIds;
                    c.SccmEnforceRoleScopeTags = enforce;
                });
                return ContextMenuActionResult.SuccessWithChanges();
            }
            return ContextMenuActionResult.Cancelled();
        }

        private ContextMenuActionResult ManageSccmScopeTagsForConfiguration(ProductConfigurationSelection selection, ContextMenuActionContext context)
        {
            var product = selection.Product;
            var config = selection.Configuration;
            var rco = ResolveConfigurationRco(product, config, context);
            // The configuration's own name, not the product's, is used as the dialog title.
            var window = _subFormFactory.CreateSmsSecuredCategoryView(config.Name, rco.SccmRoleScopeTagIDs, rco.SccmEnforceRoleScopeTags);
            if (window.ShowDialog() == true)
            {
                var viewModel = window.DataContext as SmsSecuredCategoryViewModel;
                var selectedIds = viewModel.GetSelectedItemIds().ToList();
                var enforce = viewModel.Enforce;

                WriteConfigurationOverlay(product, config, context, c =>
                {
                    c.SccmRoleScopeTagIDs = selectedIds;
                    c.SccmEnforceRoleScopeTags = enforce;
                });
                return ContextMenuActionResult.SuccessWithChanges();
            }
            return ContextMenuActionResult.Cancelled();
        }

        /// <summary>
        /// The vendor and each of its products receive their own new List copy of selectedIds, so
        /// the nodes never share one list instance, and changing one node's tags later cannot
        /// change another's. The enforce flag is applied alongside the IDs.
        /// </summary>
        private ContextMenuActionResult ManageSccmScopeTagsForVendor(Vendor vendor, ContextMenuActionContext context)
        {
            var rco = ResolveVendorRco(vendor, context);
            var window = _subFormFactory.CreateSmsSecuredCategoryView(vendor.Name, rco.SccmRoleScopeTagIDs, rco.SccmEnforceRoleScopeTags);
            if (window.ShowDialog() == true)
            {
                var viewModel = window.DataContext as SmsSecuredCategoryViewModel;
                var selectedIds = viewModel.GetSelectedItemIds().ToList();
                var enforce = viewModel.Enforce;

                WriteVendorOverlay(vendor, context, c =>
                {
                    c.SccmRoleScopeTagIDs = new List<string>(selectedIds);
                    c.SccmEnforceRoleScopeTags = enforce;
                });
                foreach (var product in vendor.Products)
                {
                    WriteProductOverlay(product, context, c =>
                    {
                        c.SccmRoleScopeTagIDs = new List<string>(selectedIds);
                        c.SccmEnforceRoleScopeTags = enforce;
                    });
                }
                return ContextMenuActionResult.SuccessWithChanges();
            }
            return ContextMenuActionResult.Cancelled();
        }

        /// <summary>
        /// Root-level tags. The dialog title is the literal "All Vendors", and the chosen tags and
        /// enforce flag cascade to every vendor and product, each with its own list copy.
        /// </summary>
        private ContextMenuActionResult ManageSccmScopeTagsForAllVendors(AllVendors allVendors, ContextMenuActionContext context)
        {
            var rco = ResolveAllVendorsRco(allVendors, context);
            var window = _subFormFactory.CreateSmsSecuredCategoryView("All Vendors", rco.SccmRoleScopeTagIDs, rco.SccmEnforceRoleScopeTags);
            if (window.ShowDialog() == true)
            {
                var viewModel = window.DataContext as SmsSecuredCategoryViewModel;
                var selectedIds = viewModel.GetSelectedItemIds().ToList();
                var enforce = viewModel.Enforce;

                WriteAllVendorsOverlay(allVendors, context, c =>
                {
                    c.SccmRoleScopeTagIDs = new List<string>(selectedIds);
                    c.SccmEnforceRoleScopeTags = enforce;
                });
                foreach (var vendor in allVendors.Vendors)
                {
                    WriteVendorOverlay(vendor, context, c =>
                    {
                        c.SccmRoleScopeTagIDs = new List<string>(selectedIds);
                        c.SccmEnforceRoleScopeTags = enforce;
                    });
                    foreach (var product in vendor.Products)
                    {
                        WriteProductOverlay(product, context, c =>
                        {
                            c.SccmRoleScopeTagIDs = new List<string>(selectedIds);
                            c.SccmEnforceRoleScopeTags = enforce;
                        });
                    }
                }
                return ContextMenuActionResult.SuccessWithChanges();
            }
            return ContextMenuActionResult.Cancelled();
        }

        #endregion

        #region SCCM Categories Management

        /// <summary>
        /// Dispatches category management by node type, following the same order, Cancelled
        /// fallback and error handling as the install-behavior dispatcher.
        /// </summary>
        private ContextMenuActionResult OnManageSccmCategories(object selectedItem, ContextMenuActionContext context)
        {
            try
            {
                if (selectedItem is AllVendors allVendors)
                    return ManageSccmCategoriesForAllVendors(allVendors, context);
                if (selectedItem is Vendor vendor)
                    return ManageSccmCategoriesForVendor(vendor, context);
                if (selectedItem is Product product)
                    return ManageSccmCategoriesForProduct(product, context);
                if (selectedItem is ProductConfigurationSelection configSelection)
                    return ManageSccmCategoriesForConfiguration(configSelection, context);
                return ContextMenuActionResult.Cancelled();
            }
            catch (Exception ex)
            {
                _messageDialogService.ShowError($"Error managing SCCM categories: {ex.Message}", "Error", MessageDialogButton.OK);
                return ContextMenuActionResult.Failed(ex.Message);
            }
        }
        #endregion
    }
}
