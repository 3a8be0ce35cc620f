/*
 * Handles product-tree context-menu actions that change per-level settings: blocking-process
 * policy, the delete-shortcut, self-updater and auto-enroll toggles, logging options, and Intune
 * category and ESP id lists. Each action reads the current settings for the clicked level through
 * a ResolveXRco call, usually shows a modal dialog seeded with them, and on confirmation writes
 * through the matching WriteXOverlay call. Actions started at the all-vendors or vendor level then
 * repeat the write for the vendors and products beneath, sometimes skipping products that lack the
 * needed capability. Closing a dialog without confirming returns before anything is written.
 * Toggles take their new value by inverting the resolved current value, not from the dialog.
 */
using AlroRex.Services.Interfaces;
using AlroRex.UI.Services;
using static PelbeFen.Enums;
using TordeNia;
using TordeNia.Intune;
using CalteVan.Properties;
using CalteVan.DI;
using CalteVan.View;
using CalteVan.View.ConflictingProcess;
using CalteVan.View.Intune;
using CalteVan.ViewModel;
using CalteVan.ViewModel.ConflictingProcess;
using CalteVan.ViewModel.Intune;
using evlaDex.Shared.Enums;
using System;
using System.Collections.Generic;
using System.Linq;
using System.Windows;

namespace CalteVan.Services
{
    public partial class ProductTreeContextMenuService : IProductTreeContextMenuService
    {
        /// <summary>
        /// Shows one blocking-process dialog seeded from the all-vendors policy, then writes the
        /// chosen policy to the all-vendors level and to every vendor, and hands each product to
        /// ApplyBlockingProcessPolicyToProduct for its own rules. Once the dialog is confirmed the
        /// result is always SuccessWithChanges, even if the policy chosen equals the old one.
        /// </summary>
        private ContextMenuActionResult ManageBlockingProcessesForAllVendors(AllVendors allVendors, ContextMenuActionContext context)
        {
            var coreSettings = _coreSettingsService.GetCoreSettings();

            ConflictingProcessOptionsView conflictingProcessOptionsView = _subFormFactory.CreateConflictingProcessOptionsView(
                ResolveAllVendorsRco(allVendors, context).BlockingProcessManagementPolicy,
                coreSettings.CompanyLogoImagePath,
                coreSettings.OrganizationName,
                context.CurrentTenant,
                context.IsMultitenantEnabled,
                productType: context.ProductType,
                allowProcessBlock: true,
                isUserBasedApp: false);

            bool? dialogResult = conflictingProcessOptionsView.ShowDialog();
            // ShowDialog yields null or false when the window is closed without confirming, so
            // only an explicit true goes on to the writes.
            if (dialogResult != true) return ContextMenuActionResult.Cancelled();

            var viewmodel = conflictingProcessOptionsView.DataContext as ConflictingProcessOptionsViewModel;
            // The logo path and organization name edited in the dialog are copied onto the core
            // settings object fetched at the start of the method.
            coreSettings.CompanyLogoImagePath = viewmodel.CompanyLogoPath;
            coreSettings.OrganizationName = viewmodel.OrganizationName;

            // Clone is called inside each lambda, so each level receives the result of its own
            // Clone call rather than one shared policy reference.
            WriteAllVendorsOverlay(allVendors, context,
                rco => rco.BlockingProcessManagementPolicy = viewmodel.Policy.Model.Clone());

            foreach (var vendor in allVendors.Vendors)
            {
                WriteVendorOverlay(vendor, context,
                    rco => rco.BlockingProcessManagementPolicy = viewmodel.Policy.Model.Clone());

                foreach (var product in vendor.Products)
                    ApplyBlockingProcessPolicyToProduct(product, viewmodel, context);
            }
            return ContextMenuActionResult.SuccessWithChanges();
        }
        /// <summary>
        /// Beyond the list check described below, the runtime step only ever raises a runtime,
        /// never lowers it: ConfigMgr product types raise MaxRuntime, and Intune product types
        /// raise the publishing override's MaxRunTime. Other product types receive only the policy.
        /// </summary>
        private void ApplyBlockingProcessPolicyToProduct(Product product, ConflictingProcessOptionsViewModel viewmodel, ContextMenuActionContext context)
        {
            // A product flagged McpDefaultEnabled is set back to None (following the MCP default,
            // Skip) whenever the chosen policy is that default or None. It then returns early and never receives
            // the full policy clone or the runtime adjustment below.
            if (product.McpDefaultEnabled)
            {
                // A McpDefaultEnabled product whose chosen policy is neither Skip nor None falls
                // through to the list check below like any other product.
                if (viewmodel.Policy.Policy == ScriptRunnerEnums.BlockingProcessMgmtPolicy.Skip ||
                    viewmodel.Policy.Policy == ScriptRunnerEnums.BlockingProcessMgmtPolicy.None)
                {
                    // Only the Policy value of the product's existing policy object is changed, so
                    // any other settings held in that object stay as they were.
                    WriteProductOverlay(product, context,
                        rco => rco.BlockingProcessManagementPolicy.Policy = ScriptRunnerEnums.BlockingProcessMgmtPolicy.None);
                    return;
                }
            }
            // Products with neither a kill list nor a skip list are left untouched: they get
            // neither the policy nor the runtime change. A product with only one of the two lists
            // is still updated.
            if (!string.IsNullOrEmpty(product.KillProcessList) || !string.IsNullOrEmpty(product.SkipProcessList))
            {
                // The clone and the runtime are taken outside the lambda, so the write uses values
                // fixed at this point, with one clone per product.
                BlockingProcessManagementPolicy policyClone = viewmodel.Policy.Model.Clone();
                int adjustedMaxRuntime = viewmodel.AdjustedMaxRuntime;

                WriteProductOverlay(product, context, rco =>
                {
                    rco.BlockingProcessManagementPolicy = policyClone;
                    // An adjusted runtime of zero or less skips the runtime step entirely, leaving
                    // only the policy replaced.
                    if (adjustedMaxRuntime > 0)
                    {
                        if (context.ProductType is ProductType.ConfigMgrApp or ProductType.ConfigMgrCustomApp or ProductType.ConfigMgrWinGetApp)
                        {
                            // Raise only: with an adjusted runtime of 90 and a MaxRuntime of 60
                            // the result is 90, while a MaxRuntime of 120 stays 120.
                            if (adjustedMaxRuntime > rco.MaxRuntime)
                                rco.MaxRuntime = adjustedMaxRuntime;
                        }
                        else if (IsIntuneProduct(context.ProductType))
                        {
                            // A product with no publishing override of its own is first given a
                            // clone of the dialog's override, so the runtime has somewhere to go.
                            // If both are null, the runtime step does nothing.
                            if (rco.PublishingOptionsOverride == null && viewmodel.PublishingOptionsOverride != null)
                                rco.PublishingOptionsOverride = viewmodel.PublishingOptionsOverride.Clone();

                            // Same raise-only rule as above: with an adjusted runtime of 90, an
                            // override MaxRunTime of 45 becomes 90.
                            if (rco.PublishingOptionsOverride != null && adjustedMaxRuntime > rco.PublishingOptionsOverride.MaxRunTime)
                                rco.PublishingOptionsOverride.MaxRunTime = adjustedMaxRuntime;
                        }
                    }
                });
            }
        }
        /// <summary>
        /// Flips the delete-shortcut setting for the whole tree. The dialog only lists the affected
        /// products and asks for confirmation. The new value is the inverse of the all-vendors
        /// value, and vendors get it unchanged. Products get it only if they have a
        /// ShortcutFileName, otherwise false. Disabling therefore turns the setting off everywhere,
        /// while enabling turns it on only for products with a shortcut.
        /// </summary>
        private void SetDeleteShortcutForAllVendors(AllVendors allVendors, ContextMenuActionContext context)
        {
            var productList = allVendors.GetProductListWithDeleteShortcutSupport();
            bool currentlyEnabled = ResolveAllVendorsRco(allVendors, context).IsDeleteShortCutEnabled;

            InformationDialogView informationView = _subFormFactory.CreateProductListDialogView(
                "Delete Desktop Shortcuts",
                $"The following products support deleting desktop shortcuts. The feature is currently {(currentlyEnabled ? "enabled" : "disabled")}. Would you like to {(currentlyEnabled ? "disable" : "enable")} it?",
                productList);

            // Cancelling leaves every level untouched; this method reports nothing back to its
            // caller.
            if (informationView.ShowDialog() != true) return;

            bool newEnabled = !currentlyEnabled;
            WriteAllVendorsOverlay(allVendors, context, rco => rco.IsDeleteShortCutEnabled = newEnabled);

            foreach (var vendor in allVendors.Vendors)
            {
                WriteVendorOverlay(vendor, context, rco => rco.IsDeleteShortCutEnabled = newEnabled);
                foreach (var prod in vendor.Products)
                {
                    // Worked per product before the lambda, so each lambda captures that product's
                    // own flag: a product with no ShortcutFileName gets false even when newEnabled
                    // is true.
                    bool hasShortcut = !string.IsNullOrEmpty(prod.ShortcutFileName);
                    WriteProductOverlay(prod, context, rco => rco.IsDeleteShortCutEnabled = hasShortcut && newEnabled);
                }
            }
        }
        /// <summary>
        /// Same toggle scoped to one vendor. The state shown and inverted is the vendor's resolved
        /// value, so products that held mixed values all end up following the one new value.
        /// </summary>
        private void SetDeleteShortcutForVendor(Vendor vendor, ContextMenuActionContext context)
        {
            var productList = vendor.GetProductListWithDeleteShortcutSupport();
            bool currentlyEnabled = ResolveVendorRco(vendor, context).IsDeleteShortCutEnabled;

            InformationDialogView informationView = _subFormFactory.CreateProductListDialogView(
                "Delete Desktop Shortcuts",
                $"The following products support deleting desktop shortcuts. The feature is currently {(currentlyEnabled ? "enabled" : "disabled")}. Would you like to {(currentlyEnabled ? "disable" : "enable")} it?",
                productList);

            if (informationView.ShowDialog() != true) return;

            bool newEnabled = !currentlyEnabled;
            WriteVendorOverlay(vendor, context, rco => rco.IsDeleteShortCutEnabled = newEnabled);

            foreach (var prod in vendor.Products)
            {
                bool hasShortcut = !string.IsNullOrEmpty(prod.ShortcutFileName);
                WriteProductOverlay(prod, context, rco => rco.IsDeleteShortCutEnabled = hasShortcut && newEnabled);
            }
        }
        /// <summary>
        /// Toggles one product without a dialog. A product with no ShortcutFileName is ignored, so
        /// its setting cannot be changed here.
        /// </summary>
        private void SetDeleteShortcutForProduct(Product product, ContextMenuActionContext context)
        {
            if (string.IsNullOrEmpty(product.ShortcutFileName)) return;

            var rco = ResolveProductRco(product, context);
            bool newValue = !rco.IsDeleteShortCutEnabled;

            WriteProductOverlay(product, context, prco => prco.IsDeleteShortCutEnabled = newValue);
        }
        /// <summary>
        /// Flips the disable-self-updater setting for the whole tree, deriving the new value from
        /// the all-vendors level. Unlike the delete-shortcut cascade, products with no self-updater
        /// actions are skipped rather than written false, so they keep whatever value they held.
        /// </summary>
        private void SetDisableSelfUpdaterForAllVendors(AllVendors allVendors, ContextMenuActionContext context)
        {
            var productList = allVendors.GetProductListWithSelfUpdaterSupport();
            bool currentlyEnabled = ResolveAllVendorsRco(allVendors, context).IsDisableSelfUpdaterEnabled;

            InformationDialogView informationView = _subFormFactory.CreateProductListDialogView(
                "Disable Self-Updater",
                $"The following products support disabling the self-updater. The feature is currently {(currentlyEnabled ? "enabled" : "disabled")}. Would you like to {(currentlyEnabled ? "disable" : "enable")} it?",
                productList);

            if (informationView.ShowDialog() != true) return;

            bool newEnabled = !currentlyEnabled;
            WriteAllVendorsOverlay(allVendors, context, rco => rco.IsDisableSelfUpdaterEnabled = newEnabled);

            foreach (var vendor in allVendors.Vendors)
            {
                WriteVendorOverlay(vendor, context, rco => rco.IsDisableSelfUpdaterEnabled = newEnabled);
                foreach (var prod in vendor.Products)
                {
                    // Skipped products receive no overlay write at all, in either direction of the
                    // toggle.
                    if (prod.SelfUpdaterActions.Count == 0) continue;
                    WriteProductOverlay(prod, context, rco => rco.IsDisableSelfUpdaterEnabled = newEnabled);
                }
            }
        }
        /// <summary>
        /// Vendor-scoped form of the self-updater toggle. It reads and inverts the vendor's
        /// resolved value and writes it to the vendor and to each of its products that has
        /// self-updater actions.
        /// </summary>
        private void SetDisableSelfUpdaterForVendor(Vendor vendor, ContextMenuActionContext context)
        {
            var productList = vendor.GetProductListWithSelfUpdaterSupport();
            bool currentlyEnabled = ResolveVendorRco(vendor, context).IsDisableSelfUpdaterEnabled;

            InformationDialogView informationView = _subFormFactory.CreateProductListDialogView(
                "Disable Self-Updater",
                $"The following products support disabling the self-updater. The feature is currently {(currentlyEnabled ? "enabled" : "disabled")}. Would you like to {(currentlyEnabled ? "disable" : "enable")} it?",
                productList);

            if (informationView.ShowDialog() != true) return;

            bool newEnabled = !currentlyEnabled;
            WriteVendorOverlay(vendor, context, rco => rco.IsDisableSelfUpdaterEnabled = newEnabled);

            foreach (var prod in vendor.Products)
            {
                if (prod.SelfUpdaterActions.Count == 0) continue;
                WriteProductOverlay(prod, context, rco => rco.IsDisableSelfUpdaterEnabled = newEnabled);
            }
        }
        private void SetDisableSelfUpdaterForProduct(Product product, ContextMenuActionContext context)
        {
            // A count cannot be negative, so this matches exactly the products with no
            // self-updater actions, which are left unchanged.
            if (product.SelfUpdaterActions.Count <= 0) return;

            var rco = ResolveProductRco(product, context);
            bool newValue = !rco.IsDisableSelfUpdaterEnabled;

            WriteProductOverlay(product, context, prco => prco.IsDisableSelfUpdaterEnabled = newValue);
        }
        /// <summary>
        /// Flips the vendor's auto-enroll exclusion and pushes the new value to every product's
        /// overlay, to its RightClickOptions when present, and to its Enabled flag. Enabled becomes
        /// the opposite of the exclusion, so excluding disables every product of the vendor and
        /// re-including enables every one of them.
        /// </summary>
        private void SetAutoEnrollPermissionForVendor(Vendor vendor, ContextMenuActionContext context)
        {
            var rco = ResolveVendorRco(vendor, context);
            bool newExcluded = !rco.ExcludedFromAutoEnroll;

            WriteVendorOverlay(vendor, context, vrco => vrco.ExcludedFromAutoEnroll = newExcluded);

            foreach (var product in vendor.Products)
            {
                WriteProductOverlay(product, context, prco => prco.ExcludedFromAutoEnroll = newExcluded);
                if (product.RightClickOptions != null)
                    product.RightClickOptions.ExcludedFromAutoEnroll = newExcluded;
                product.Enabled = !newExcluded;
            }

            // The notice appears only when excluding; re-including finishes silently.
            if (newExcluded)
                _messageDialogService.Show("Note: This exclusion is a point-in-time operation. Products will not be automatically enrolled in future syncs, but manual changes can still be made.", "Notice", MessageDialogButton.OK);
        }
        /// <summary>
        /// Product-level exclusion toggle. Unlike the vendor form, re-including does not set
        /// Enabled back to true: a product that was excluded and so disabled stays disabled after
        /// the second toggle.
        /// </summary>
        private void SetAutoEnrollPermissionForProduct(Product product, ContextMenuActionContext context)
        {
            var rco = ResolveProductRco(product, context);
            bool newValue = !rco.ExcludedFromAutoEnroll;

            WriteProductOverlay(product, context, prco => prco.ExcludedFromAutoEnroll = newValue);
            if (product.RightClickOptions != null)
                product.RightClickOptions.ExcludedFromAutoEnroll = newValue;
            if (newValue)
                product.Enabled = false;
        }
        /// <summary>
        /// Configuration-level form of the product toggle. The value is resolved from, and written
        /// to, the configuration's own overlay. Its RightClickOptions are mirrored when present,
        /// and excluding disables the configuration while re-including leaves Enabled unchanged.
        /// </summary>
        private void SetAutoEnrollPermissionForConfiguration(ProductConfigurationSelection selection, ContextMenuActionContext context)
        {
            var product = selection.Product;
            var configuration = selection.Configuration;

            var rco = ResolveConfigurationRco(product, configuration, context);
            bool newValue = !rco.ExcludedFromAutoEnroll;

            WriteConfigurationOverlay(product, configuration, context, iRco => iRco.ExcludedFromAutoEnroll = newValue);

            if (configuration.RightClickOptions != null)
                configuration.RightClickOptions.ExcludedFromAutoEnroll = newValue;
            if (newValue)
                configuration.Enabled = false;
        }
        /// <summary>
        /// Shows the logging dialog seeded with the all-vendors options, then writes the selection
        /// to the all-vendors level, every vendor, and each product that supports logging. Products
        /// without logging support keep their previous options.
        /// </summary>
        private ContextMenuActionResult ManageLoggingOptionsForAllVendors(AllVendors allVendors, bool useProgramData, ContextMenuActionContext context)
        {
            var allVendorsRco = ResolveAllVendorsRco(allVendors, context);
            var manageLoggingOptionsView = _subFormFactory.CreateLoggingOptionsView(allVendorsRco.LoggingOptions, useProgramData);

            if (manageLoggingOptionsView.ShowDialog() != true) return ContextMenuActionResult.Cancelled();

            var loggingOptionsViewModel = manageLoggingOptionsView.DataContext as ManageLoggingOptionsViewModel;
            // CloneModel takes a snapshot of the dialog's options before any write, and each level
            // below is given a further clone of it.
            var selectedLoggingOptions = loggingOptionsViewModel.ProductLoggingOptions.CloneModel();
            // The result depends only on this comparison at the all-vendors level; the overlays
            // below are written either way.
            bool hasChangedFromCurrentOptions = !AreLoggingOptionsEqual(allVendorsRco.LoggingOptions, selectedLoggingOptions);

            WriteAllVendorsOverlay(allVendors, context, rco => rco.LoggingOptions = selectedLoggingOptions.Clone());

            foreach (var vendor in allVendors.Vendors)
            {
                WriteVendorOverlay(vendor, context, rco => rco.LoggingOptions = selectedLoggingOptions.Clone());

                foreach (var product in vendor.Products)
                {
                    if (!product.SupportsLogging) continue;

                    // The clone is made outside the lambda so each product's overlay receives its
                    // own instance.
                    var logOptions = selectedLoggingOptions.Clone();

                    WriteProductOverlay(product, context, rco => rco.LoggingOptions = logOptions);
                }
            }

            return hasChangedFromCurrentOptions ? ContextMenuActionResult.SuccessWithChanges() : ContextMenuActionResult.SuccessNoChanges();
        }
        /// <summary>
        /// Vendor-scoped logging edit. The dialog is seeded from, and the change flag is compared
        /// against, the vendor's resolved options; products without logging support are skipped.
        /// </summary>
        private ContextMenuActionResult ManageLoggingOptionsForVendor(Vendor vendor, bool useProgramData, ContextMenuActionContext context)
        {
            var vendorRco = ResolveVendorRco(vendor, context);
            var manageLoggingOptionsView = _subFormFactory.CreateLoggingOptionsView(vendorRco.LoggingOptions, useProgramData);

            if (manageLoggingOptionsView.ShowDialog() != true) return ContextMenuActionResult.Cancelled();

            var loggingOptionsViewModel = manageLoggingOptionsView.DataContext as ManageLoggingOptionsViewModel;
            var selectedLoggingOptions = loggingOptionsViewModel.ProductLoggingOptions.CloneModel();
            bool hasChangedFromCurrentOptions = !AreLoggingOptionsEqual(vendorRco.LoggingOptions, selectedLoggingOptions);

            WriteVendorOverlay(vendor, context, rco => rco.LoggingOptions = selectedLoggingOptions.Clone());

            foreach (var product in vendor.Products)
            {
                if (!product.SupportsLogging) continue;

                var logOptions = selectedLoggingOptions.Clone();

                WriteProductOverlay(product, context, rco => rco.LoggingOptions = logOptions);
            }

            return hasChangedFromCurrentOptions ? ContextMenuActionResult.SuccessWithChanges() : ContextMenuActionResult.SuccessNoChanges();
        }
        /// <summary>
        /// Single-product logging edit. Here the result comes from WriteProductOverlayIfChanged's
        /// return value rather than from AreLoggingOptionsEqual as in the vendor-level forms.
        /// </summary>
        private ContextMenuActionResult ManageLoggingOptionsForProduct(Product product, bool useProgramData, ContextMenuActionContext context)
        {
            var productRco = ResolveProductRco(product, context);
            var manageLoggingOptionsView = _subFormFactory.CreateLoggingOptionsView(productRco.LoggingOptions, useProgramData);

            if (manageLoggingOptionsView.ShowDialog() != true) return ContextMenuActionResult.Cancelled();

            var loggingOptionsViewModel = manageLoggingOptionsView.DataContext as ManageLoggingOptionsViewModel;
            var loggingOptions = loggingOptionsViewModel.ProductLoggingOptions.CloneModel();

            bool changed = WriteProductOverlayIfChanged(product, context, rco => rco.LoggingOptions = loggingOptions);
            return changed ? ContextMenuActionResult.SuccessWithChanges() : ContextMenuActionResult.SuccessNoChanges();
        }
        /// <summary>
        /// Replaces the Intune category ids at the all-vendors level, at every vendor and at every
        /// product with the ids picked in the dialog. There is no capability filter here, so each
        /// product is written. A confirmed dialog always reports SuccessWithChanges.
        /// </summary>
        private ContextMenuActionResult ManageIntuneCategoriesForAllVendors(AllVendors allVendors, ContextMenuActionContext context)
        {
            PickerDialogView pickerDialogView = _subFormFactory.CreateIntuneAppCategoryView(
                context.CurrentTenant,
                "All Vendors",
                ResolveAllVendorsRco(allVendors, context).IntuneCategoryIDs);

            if (pickerDialogView.ShowDialog() != true) return ContextMenuActionResult.Cancelled();

            var vm = (IntuneAppCategoryViewModel)pickerDialogView.DataContext;
            // ToList evaluates the selection once into a list that every write below reads from.
            var selectedIds = vm.GetSelectedItemIds().ToList();

            WriteAllVendorsOverlay(allVendors, context, rco =>
            {
                // Clear followed by AddRange replaces the ids rather than merging them, so an
                // empty selection removes all categories at that level.
                rco.IntuneCategoryIDs.Clear();
                rco.IntuneCategoryIDs.AddRange(selectedIds);
            });

            foreach (var vendor in allVendors.Vendors)
            {
                WriteVendorOverlay(vendor, context, rco =>
                {
                    rco.IntuneCategoryIDs.Clear();
                    rco.IntuneCategoryIDs.AddRange(selectedIds);
                });

                foreach (var product in vendor.Products)
                {
                    WriteProductOverlay(product, context, rco =>
                    {
                        rco.IntuneCategoryIDs.Clear();
                        rco.IntuneCategoryIDs.AddRange(selectedIds);
                    });
                }
            }
            return ContextMenuActionResult.SuccessWithChanges();
        }
        /// <summary>
        /// Vendor-scoped form: the picker is titled with the vendor's name and seeded from the
        /// vendor's ids. The selection replaces the lists of the vendor and of every product
        /// beneath it.
        /// </summary>
        private ContextMenuActionResult ManageIntuneCategoriesForVendor(Vendor vendor, ContextMenuActionContext context)
        {
            PickerDialogView pickerDialogView = _subFormFactory.CreateIntuneAppCategoryView(
                context.CurrentTenant,
                vendor.Name,
                ResolveVendorRco(vendor, context).IntuneCategoryIDs);

            if (pickerDialogView.ShowDialog() != true) return ContextMenuActionResult.Cancelled();

            var vm = (IntuneAppCategoryViewModel)pickerDialogView.DataContext;
            var selectedIds = vm.GetSelectedItemIds().ToList();

            WriteVendorOverlay(vendor, context, rco =>
            {
                rco.IntuneCategoryIDs.Clear();
                rco.IntuneCategoryIDs.AddRange(selectedIds);
            });

            foreach (var product in vendor.Products)
            {
                WriteProductOverlay(product, context, rco =>
                {
                    rco.IntuneCategoryIDs.Clear();
                    rco.IntuneCategoryIDs.AddRange(selectedIds);
                });
            }
            return ContextMenuActionResult.SuccessWithChanges();
        }
        /// <summary>
        /// Single-product form: only this product's overlay is rewritten, and its ids are replaced
        /// by the selection.
        /// </summary>
        private ContextMenuActionResult ManageIntuneCategoriesForProduct(Product product, ContextMenuActionContext context)
        {
            var rco = ResolveProductRco(product, context);

            PickerDialogView pickerDialogView = _subFormFactory.CreateIntuneAppCategoryView(
                context.CurrentTenant,
                product.Name,
                rco.IntuneCategoryIDs);

            if (pickerDialogView.ShowDialog() != true) return ContextMenuActionResult.Cancelled();

            var vm = (IntuneAppCategoryViewModel)pickerDialogView.DataContext;
            var selectedIds = vm.GetSelectedItemIds().ToList();

            WriteProductOverlay(product, context, prco =>
            {
                prco.IntuneCategoryIDs.Clear();
                prco.IntuneCategoryIDs.AddRange(selectedIds);
            });

            return ContextMenuActionResult.SuccessWithChanges();
        }
        /// <summary>
        /// Configuration form: reads and writes the configuration's own overlay. Unlike the
        /// auto-enroll toggle, nothing is mirrored onto the configuration object itself.
        /// </summary>
        private ContextMenuActionResult ManageIntuneCategoriesForConfiguration(ProductConfigurationSelection selection, ContextMenuActionContext context)
        {
            var rco = ResolveConfigurationRco(selection.Product, selection.Configuration, context);

            PickerDialogView pickerDialogView = _subFormFactory.CreateIntuneAppCategoryView(
                context.CurrentTenant,
                selection.Configuration.Name,
                rco.IntuneCategoryIDs);

            if (pickerDialogView.ShowDialog() != true) return ContextMenuActionResult.Cancelled();

            var vm = (IntuneAppCategoryViewModel)pickerDialogView.DataContext;
            var selectedIds = vm.GetSelectedItemIds().ToList();

            WriteConfigurationOverlay(selection.Product, selection.Configuration, context, iRco =>
            {
                iRco.IntuneCategoryIDs.Clear();
                iRco.IntuneCategoryIDs.AddRange(selectedIds);
            });

            return ContextMenuActionResult.SuccessWithChanges();
        }
        /// <summary>
        /// Same replace-everywhere pattern as the category editor, applied to the ESP id lists
        /// through the device enrollment configuration picker. Every vendor and product is written,
        /// and a confirmed dialog always reports SuccessWithChanges.
        /// </summary>
        private ContextMenuActionResult ManageIntuneAppEspForAllVendors(AllVendors allVendors, ContextMenuActionContext context)
        {
            PickerDialogView pickerDialogView = _subFormFactory.CreateDeviceEnrollmentConfigurationView(
                context.CurrentTenant,
                "All Vendors",
                ResolveAllVendorsRco(allVendors, context).IntuneAppEspIDs,
                false);

            if (pickerDialogView.ShowDialog() != true) return ContextMenuActionResult.Cancelled();

            var vm = (DeviceEnrollmentConfigurationViewModel)pickerDialogView.DataContext;
            var selectedIds = vm.GetSelectedItemIds().ToList();

            // Each level's ESP list is cleared and refilled from the selection, so an empty
            // selection leaves every level with no ESP ids.
            WriteAllVendorsOverlay(allVendors, context, rco =>
            {
                rco.IntuneAppEspIDs.Clear();
                rco.IntuneAppEspIDs.AddRange(selectedIds);
            });

            foreach (var vendor in allVendors.Vendors)
            {
                WriteVendorOverlay(vendor, context, rco =>
                {
                    rco.IntuneAppEspIDs.Clear();
                    rco.IntuneAppEspIDs.AddRange(selectedIds);
                });

                foreach (var product in vendor.Products)
                {
                    WriteProductOverlay(product, context, rco =>
                    {
                        rco.IntuneAppEspIDs.Clear();
                        rco.IntuneAppEspIDs.AddRange(selectedIds);
                    });
                }
            }
            return ContextMenuActionResult.SuccessWithChanges();
        }
    }
}
