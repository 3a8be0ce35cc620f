/*
 * Handles right-click actions on the product tree that edit Intune settings: the IntuneAppEspIDs
 * list, role scope tag IDs, the Intune and WSUS naming conventions, and Intune assignments with
 * their enforce flag. Every action seeds its modal from the Resolve*Rco value of the clicked node.
 * It counts only a dialog result of exactly true as confirmation, reads the edited values back
 * from the dialog's DataContext view model, and passes a setter lambda to the Write*Overlay method
 * for that level. All-vendors and vendor actions repeat the same write on each vendor and product
 * overlay beneath them, while configuration overlays are written only by configuration-level
 * actions. The three assignment actions are async because they first await a feature flag, and
 * they turn any exception into an error dialog plus a Failed result.
 */
using System;
using System.Linq;
using System.Threading.Tasks;
using static PelbeFen.Enums;
using TordeNia;
using CalteVan.Helpers;
using CalteVan.ViewModel;
using CalteVan.ViewModel.Intune;
using CalteVan.ViewModel.Intune.AssignmentManager;
namespace CalteVan.Services
{
    /// <summary>
    /// UI-side context-menu action methods for the product tree.
    /// One method per right-click action. All target-specific writes go through
    /// an overlay entry on the RightClickOptions of the product / vendor /
    /// all-vendors / configuration node the user actually right-clicked.
    ///
    /// Each method:
    ///   1. Opens the matching <c>_subFormFactory.Create*View</c> modal.
    ///   2. Pre-populates it with the currently resolved values for the target.
    ///   3. On confirm, writes the result into the appropriate overlay.
    /// </summary>
    public partial class ProductTreeContextMenuService : IProductTreeContextMenuService
    {
        #region Intune Actions

        /// <summary>
        /// Vendor-level ESP action: the dialog is seeded with the IDs that ResolveVendorRco reports
        /// for this vendor, and a confirmed selection replaces the list on the vendor overlay and
        /// on the overlay of each product in vendor.Products. Configuration overlays under those
        /// products are not written, so any configuration-level value there stays as it was.
        /// </summary>
        private ContextMenuActionResult ManageIntuneAppEspForVendor(Vendor vendor, ContextMenuActionContext context)
        {
            var deviceEnrollmentConfigurations = _subFormFactory.CreateDeviceEnrollmentConfigurationView(
                context.CurrentTenant, vendor.Name, ResolveVendorRco(vendor, context).IntuneAppEspIDs, isBulk: false);

            // ShowDialog's nullable result is compared with true, so both false and null (window
            // closed without a result) fall through to Cancelled and nothing is written.
            if (deviceEnrollmentConfigurations.ShowDialog() == true)
            {
                DeviceEnrollmentConfigurationViewModel vm = (DeviceEnrollmentConfigurationViewModel)deviceEnrollmentConfigurations.DataContext;
                // The selection is materialized once here, so the vendor overlay and every product
                // overlay are filled from the same list of IDs.
                var selected = vm.GetSelectedItemIds().ToList();

                WriteVendorOverlay(vendor, context, rco =>
                {
                    // Clear then AddRange replaces the list instead of merging into it. For
                    // example, an overlay holding [A, B] with a selection of [C] ends up as [C],
                    // and an empty selection leaves it empty.
                    rco.IntuneAppEspIDs.Clear();
                    rco.IntuneAppEspIDs.AddRange(selected);
                });

                // Apply-to-all-children: stamp the same value onto every child's
                // overlay so the explicit local value doesn't mask the vendor-level
                // change.
                foreach (var p in vendor.Products)
                {
                    // Each product gets its own Clear/AddRange, so the IDs are copied into each
                    // product overlay's list one by one rather than the list object being
                    // assigned.
                    WriteProductOverlay(p, context, rco =>
                    {
                        rco.IntuneAppEspIDs.Clear();
                        rco.IntuneAppEspIDs.AddRange(selected);
                    });
                }

                // SuccessWithChanges is returned even when the selection matches what was already
                // resolved; no comparison is made for ID lists.
                return ContextMenuActionResult.SuccessWithChanges();
            }

            return ContextMenuActionResult.Cancelled();
        }

        /// <summary>
        /// Product-level ESP action: same flow as the vendor level, but only this product's overlay
        /// is written and nothing cascades to its configurations.
        /// </summary>
        private ContextMenuActionResult ManageIntuneAppEspForProduct(Product product, ContextMenuActionContext context)
        {
            // The resolved values are kept in a local here because the dialog only needs the
            // current IDs to pre-select; the write below goes through WriteProductOverlay, not
            // back into this object.
            var current = ResolveProductRco(product, context);
            var deviceEnrollmentConfigurations = _subFormFactory.CreateDeviceEnrollmentConfigurationView(
                context.CurrentTenant, product.Name, current.IntuneAppEspIDs, isBulk: false);

            if (deviceEnrollmentConfigurations.ShowDialog() == true)
            {
                DeviceEnrollmentConfigurationViewModel vm = (DeviceEnrollmentConfigurationViewModel)deviceEnrollmentConfigurations.DataContext;
                var selected = vm.GetSelectedItemIds().ToList();

                WriteProductOverlay(product, context, rco =>
                {
                    rco.IntuneAppEspIDs.Clear();
                    rco.IntuneAppEspIDs.AddRange(selected);
                });

                return ContextMenuActionResult.SuccessWithChanges();
            }

            return ContextMenuActionResult.Cancelled();
        }

        /// <summary>
        /// Configuration-level ESP action: both the product and the configuration are passed to
        /// resolve and write, because a configuration overlay is addressed by that pair, and the
        /// dialog title uses the configuration's name.
        /// </summary>
        private ContextMenuActionResult ManageIntuneAppEspForConfiguration(ProductConfigurationSelection selection, ContextMenuActionContext context)
        {
            var current = ResolveConfigurationRco(selection.Product, selection.Configuration, context);
            var deviceEnrollmentConfigurations = _subFormFactory.CreateDeviceEnrollmentConfigurationView(
                context.CurrentTenant, selection.Configuration.Name, current.IntuneAppEspIDs, isBulk: false);

            if (deviceEnrollmentConfigurations.ShowDialog() == true)
            {
                DeviceEnrollmentConfigurationViewModel vm = (DeviceEnrollmentConfigurationViewModel)deviceEnrollmentConfigurations.DataContext;
                var selected = vm.GetSelectedItemIds().ToList();

                WriteConfigurationOverlay(selection.Product, selection.Configuration, context, rco =>
                {
                    rco.IntuneAppEspIDs.Clear();
                    rco.IntuneAppEspIDs.AddRange(selected);
                });

                return ContextMenuActionResult.SuccessWithChanges();
            }

            return ContextMenuActionResult.Cancelled();
        }

        /// <summary>
        /// Role scope tag action for the root node: the dialog label is the fixed text "All
        /// Vendors". A confirmed selection is written to the all-vendors overlay, then to every
        /// vendor, then to every product of every vendor. Configurations are left alone.
        /// </summary>
        private ContextMenuActionResult ManageIntuneAppRoleScopeTagForAllVendors(AllVendors allVendors, ContextMenuActionContext context)
        {
            var intuneScope = _subFormFactory.CreateIntuneScopeView(
                context.CurrentTenant, "All Vendors", ResolveAllVendorsRco(allVendors, context).IntuneAppRoleScopeTagIds);

            if (intuneScope.ShowDialog() == true)
            {
                IntuneScopeViewModel vm = (IntuneScopeViewModel)intuneScope.DataContext;
                // Taken once so that the all-vendors, vendor and product writes below all receive
                // the same IDs.
                var selected = vm.GetSelectedItemIds().ToList();

                WriteAllVendorsOverlay(allVendors, context, rco =>
                {
                    rco.IntuneAppRoleScopeTagIds.Clear();
                    rco.IntuneAppRoleScopeTagIds.AddRange(selected);
                });

                // Apply-to-all-children: stamp onto every vendor and product.
                foreach (var v in allVendors.Vendors)
                {
                    // Each vendor's overlay is written before the overlays of its own products, so
                    // the writes walk the tree top-down.
                    WriteVendorOverlay(v, context, rco =>
                    {
                        rco.IntuneAppRoleScopeTagIds.Clear();
                        rco.IntuneAppRoleScopeTagIds.AddRange(selected);
                    });
                    foreach (var p in v.Products)
                    {
                        WriteProductOverlay(p, context, rco =>
                        {
                            rco.IntuneAppRoleScopeTagIds.Clear();
                            rco.IntuneAppRoleScopeTagIds.AddRange(selected);
                        });
                    }
                }

                return ContextMenuActionResult.SuccessWithChanges();
            }

            return ContextMenuActionResult.Cancelled();
        }

        /// <summary>
        /// Vendor-level role scope tag action: replaces the tag IDs on the vendor overlay and on
        /// each of the vendor's product overlays with the confirmed selection.
        /// </summary>
        private ContextMenuActionResult ManageIntuneAppRoleScopeTagForVendor(Vendor vendor, ContextMenuActionContext context)
        {
            var intuneScope = _subFormFactory.CreateIntuneScopeView(
                context.CurrentTenant, vendor.Name, ResolveVendorRco(vendor, context).IntuneAppRoleScopeTagIds);

            if (intuneScope.ShowDialog() == true)
            {
                IntuneScopeViewModel vm = (IntuneScopeViewModel)intuneScope.DataContext;
                var selected = vm.GetSelectedItemIds().ToList();

                WriteVendorOverlay(vendor, context, rco =>
                {
                    rco.IntuneAppRoleScopeTagIds.Clear();
                    rco.IntuneAppRoleScopeTagIds.AddRange(selected);
                });

                // Same cascade as the vendor ESP action: product overlays get the selection too,
                // so a product's own value cannot hide the vendor-level change.
                foreach (var p in vendor.Products)
                {
                    WriteProductOverlay(p, context, rco =>
                    {
                        rco.IntuneAppRoleScopeTagIds.Clear();
                        rco.IntuneAppRoleScopeTagIds.AddRange(selected);
                    });
                }

                return ContextMenuActionResult.SuccessWithChanges();
            }

            return ContextMenuActionResult.Cancelled();
        }

        /// <summary>
        /// Product-level role scope tag action: writes only this product's overlay and reports
        /// SuccessWithChanges on any confirm, changed or not.
        /// </summary>
        private ContextMenuActionResult ManageIntuneAppRoleScopeTagForProduct(Product product, ContextMenuActionContext context)
        {
            var current = ResolveProductRco(product, context);
            var intuneScope = _subFormFactory.CreateIntuneScopeView(
                context.CurrentTenant, product.Name, current.IntuneAppRoleScopeTagIds);

            if (intuneScope.ShowDialog() == true)
            {
                IntuneScopeViewModel vm = (IntuneScopeViewModel)intuneScope.DataContext;
                var selected = vm.GetSelectedItemIds().ToList();

                WriteProductOverlay(product, context, rco =>
                {
                    rco.IntuneAppRoleScopeTagIds.Clear();
                    rco.IntuneAppRoleScopeTagIds.AddRange(selected);
                });

                return ContextMenuActionResult.SuccessWithChanges();
            }

            return ContextMenuActionResult.Cancelled();
        }

        /// <summary>
        /// Configuration-level role scope tag action, addressed by the product/configuration pair
        /// like the other configuration actions.
        /// </summary>
        private ContextMenuActionResult ManageIntuneAppRoleScopeTagForConfiguration(ProductConfigurationSelection selection, ContextMenuActionContext context)
        {
            var current = ResolveConfigurationRco(selection.Product, selection.Configuration, context);
            var intuneScope = _subFormFactory.CreateIntuneScopeView(
                context.CurrentTenant, selection.Configuration.Name, current.IntuneAppRoleScopeTagIds);

            if (intuneScope.ShowDialog() == true)
            {
                IntuneScopeViewModel vm = (IntuneScopeViewModel)intuneScope.DataContext;
                var selected = vm.GetSelectedItemIds().ToList();

                WriteConfigurationOverlay(selection.Product, selection.Configuration, context, rco =>
                {
                    rco.IntuneAppRoleScopeTagIds.Clear();
                    rco.IntuneAppRoleScopeTagIds.AddRange(selected);
                });

                return ContextMenuActionResult.SuccessWithChanges();
            }

            return ContextMenuActionResult.Cancelled();
        }

        /// <summary>
        /// Intune naming convention for the root node. The third argument to
        /// CreateNamingConventionView is true here and at vendor level, and false at product and
        /// configuration level. A confirmed value is assigned to the all-vendors overlay, each
        /// vendor and each product.
        /// </summary>
        private ContextMenuActionResult ManageIntuneNamingConventionForAllVendors(AllVendors allVendors, ContextMenuActionContext context)
        {
            var namingConvention = _subFormFactory.CreateNamingConventionView(
                "All Vendors", ResolveAllVendorsRco(allVendors, context).IntuneNamingConvention, true);

            if (namingConvention.ShowDialog() == true)
            {
                CustomAppPropertiesViewModel vm = (CustomAppPropertiesViewModel)namingConvention.DataContext;
                // The convention is a single string, so each overlay is set by plain assignment
                // rather than the Clear/AddRange used for ID lists.
                string convention = vm.NamingConvention;

                WriteAllVendorsOverlay(allVendors, context, rco => rco.IntuneNamingConvention = convention);
                foreach (var v in allVendors.Vendors)
                {
                    WriteVendorOverlay(v, context, rco => rco.IntuneNamingConvention = convention);
                    foreach (var p in v.Products)
                    {
                        WriteProductOverlay(p, context, rco => rco.IntuneNamingConvention = convention);
                    }
                }

                return ContextMenuActionResult.SuccessWithChanges();
            }

            return ContextMenuActionResult.Cancelled();
        }

        /// <summary>
        /// Vendor-level naming convention: the vendor overlay and each of its product overlays
        /// receive the confirmed string, and configurations are not touched.
        /// </summary>
        private ContextMenuActionResult ManageIntuneNamingConventionForVendor(Vendor vendor, ContextMenuActionContext context)
        {
            var namingConvention = _subFormFactory.CreateNamingConventionView(
                vendor.Name, ResolveVendorRco(vendor, context).IntuneNamingConvention, true);

            if (namingConvention.ShowDialog() == true)
            {
                CustomAppPropertiesViewModel vm = (CustomAppPropertiesViewModel)namingConvention.DataContext;
                string convention = vm.NamingConvention;

                WriteVendorOverlay(vendor, context, rco => rco.IntuneNamingConvention = convention);
                foreach (var p in vendor.Products)
                {
                    WriteProductOverlay(p, context, rco => rco.IntuneNamingConvention = convention);
                }

                return ContextMenuActionResult.SuccessWithChanges();
            }

            return ContextMenuActionResult.Cancelled();
        }

        /// <summary>
        /// Product-level naming convention: the only action in this file that compares the
        /// confirmed value with the resolved one before writing.
        /// </summary>
        private ContextMenuActionResult ManageIntuneNamingConventionForProduct(Product product, ContextMenuActionContext context)
        {
            var current = ResolveProductRco(product, context);
            var namingConvention = _subFormFactory.CreateNamingConventionView(
                product.Name, current.IntuneNamingConvention, false);

            if (namingConvention.ShowDialog() == true)
            {
                CustomAppPropertiesViewModel vm = (CustomAppPropertiesViewModel)namingConvention.DataContext;
                string convention = vm.NamingConvention;

                // Report "SuccessNoChanges" when the user confirmed without
                // changing the value, to avoid a spurious dirty flag.
                if (convention == current.IntuneNamingConvention)
                {
                    return ContextMenuActionResult.SuccessNoChanges();
                }

                // The check above is C# string equality, which is ordinal and case-sensitive and
                // treats two nulls as equal. For example, current "App-X" confirmed as "App-X"
                // returns SuccessNoChanges without a write, while "app-x" is written.
                WriteProductOverlay(product, context, rco => rco.IntuneNamingConvention = convention);
                return ContextMenuActionResult.SuccessWithChanges();
            }

            return ContextMenuActionResult.Cancelled();
        }

        /// <summary>
        /// Configuration-level naming convention: unlike the product level there is no
        /// unchanged-value check, so confirming the same text still writes the overlay and reports
        /// SuccessWithChanges.
        /// </summary>
        private ContextMenuActionResult ManageIntuneNamingConventionForConfiguration(ProductConfigurationSelection selection, ContextMenuActionContext context)
        {
            var current = ResolveConfigurationRco(selection.Product, selection.Configuration, context);
            var namingConvention = _subFormFactory.CreateNamingConventionView(
                selection.Configuration.Name, current.IntuneNamingConvention, false);

            if (namingConvention.ShowDialog() == true)
            {
                CustomAppPropertiesViewModel vm = (CustomAppPropertiesViewModel)namingConvention.DataContext;
                string convention = vm.NamingConvention;

                WriteConfigurationOverlay(selection.Product, selection.Configuration, context,
                    rco => rco.IntuneNamingConvention = convention);

                return ContextMenuActionResult.SuccessWithChanges();
            }

            return ContextMenuActionResult.Cancelled();
        }

        /// <summary>
        /// WSUS naming for a product reuses the same naming convention dialog and view model, but
        /// reads and writes CustomName instead of IntuneNamingConvention.
        /// </summary>
        private ContextMenuActionResult ManageWsusNamingConventionForProduct(Product product, ContextMenuActionContext context)
        {
            var current = ResolveProductRco(product, context);
            var namingConvention = _subFormFactory.CreateNamingConventionView(
                product.Name, current.CustomName, false);

            if (namingConvention.ShowDialog() == true)
            {
                CustomAppPropertiesViewModel vm = (CustomAppPropertiesViewModel)namingConvention.DataContext;
                string convention = vm.NamingConvention;

                WriteProductOverlay(product, context, rco => rco.CustomName = convention);
                return ContextMenuActionResult.SuccessWithChanges();
            }

            return ContextMenuActionResult.Cancelled();
        }

        /// <summary>
        /// WSUS naming for a configuration: the same CustomName round trip at the configuration
        /// level, again with no unchanged-value check.
        /// </summary>
        private ContextMenuActionResult ManageWsusNamingConventionForConfiguration(ProductConfigurationSelection selection, ContextMenuActionContext context)
        {
            var current = ResolveConfigurationRco(selection.Product, selection.Configuration, context);
            var namingConvention = _subFormFactory.CreateNamingConventionView(
                selection.Configuration.Name, current.CustomName, false);

            if (namingConvention.ShowDialog() == true)
            {
                CustomAppPropertiesViewModel vm = (CustomAppPropertiesViewModel)namingConvention.DataContext;
                string convention = vm.NamingConvention;

                WriteConfigurationOverlay(selection.Product, selection.Configuration, context,
                    rco => rco.CustomName = convention);

                return ContextMenuActionResult.SuccessWithChanges();
            }

            return ContextMenuActionResult.Cancelled();
        }

        /// <summary>
        /// Assignment editor for the root node. hideAvailableTab comes from the caller. Once the
        /// dialog is confirmed, a Yes/No summary of the affected products must also be accepted
        /// before anything is written. The whole body sits inside the try, so a failure while
        /// reading the flag, resolving, building the view or writing is reported through the catch
        /// below.
        /// </summary>
        private async Task<ContextMenuActionResult> ManageAssignmentsForAllVendors(AllVendors allVendors, ContextMenuActionContext context, bool hideAvailableTab)
        {
            try
            {
                // Vendor and all-vendors levels treat every type
                // IntuneProductTypeHelper.IsIntuneUpdate accepts as an update, as the configuration
                // level does.
                bool isTargetingUpdates = IntuneProductTypeHelper.IsIntuneUpdate(context.ProductType);
                // The Azure filters flag is read from the feature manager on every invocation, so
                // toggling the feature applies the next time the menu opens without a restart.
                bool isReinstall = await _featureManagerService.GetFeatureEnablement(FeatureFlags.AllowIntuneFilters);
                // Resolution happens after the awaited flag lookup, so the values shown reflect
                // the overlays at that moment.
                var current = ResolveAllVendorsRco(allVendors, context);
                // The dialog receives the Items of a Clone of the resolved assignments rather than
                // the resolved object itself. Install time is fixed to none, delivery optimization
                // priority is hidden and fillAvailableSpace is off. These settings are the same in
                // all three assignment actions.
                var intuneAssignment = _subFormFactory.CreateIntuneAssignmentManagerView(
                    context.CurrentTenant,
                    TordeNia.Intune.mobileAppAssignmentSettingsInstallTimeSettings.mobileAppAssignmentSettingsInstallTime.none,
                    current.IntuneAssignments.Clone().Items,
                    "All Vendors",
                    hideAvailableTab,
                    current.EnforceIntuneAssignments,
                    hideAdditionalOptions: false,
                    showAzureFilters: isReinstall,
                    isTargetingUpdates: isTargetingUpdates,
                    showDeliveryOptimizationPriority: false,
                    fillAvailableSpace: false);

                if (intuneAssignment.ShowDialog() == true)
                {
                    ManageAssignmentsViewModel vm = (ManageAssignmentsViewModel)intuneAssignment.DataContext;
                    // Both values are read from the view model only after a true dialog result.
                    // They are assigned directly to the overlays below, not cleared and refilled
                    // as the ID lists are.
                    var newAssignments = vm.Assignments;
                    var enforce = vm.EnforceIntuneAssignments;

                    // Collect the names of every enabled product that will be
                    // affected by this set-all action so the user sees the
                    // blast radius before confirming.
                    var impactedProductNames = allVendors.Vendors
                        .SelectMany(v => v.Products)
                        .Where(p => p.Enabled)
                        .Select(p => p.Name)
                        .Where(name => !string.IsNullOrEmpty(name))
                        .OrderBy(name => name, StringComparer.OrdinalIgnoreCase)
                        .ToList();

                    // The list shown is filtered to enabled products with non-empty names and
                    // sorted case-insensitively. The write loops below go over every product of
                    // every vendor. For example, enabled "beta" and "Alpha", a disabled "Gamma"
                    // and an enabled product with an empty name give a count of 2 and the lines
                    // "Alpha", "beta". With no qualifying products the count is 0 and "(none)" is
                    // shown.
                    var confirmationMessage =
                        "The assignment configuration defined at the All Vendors level will be applied to the products listed below. " +
                        "Existing product-level assignment settings may be modified or overwritten." +
                        Environment.NewLine + Environment.NewLine +
                        $"Impacted Products ({impactedProductNames.Count}):" + Environment.NewLine + Environment.NewLine +
                        (impactedProductNames.Count > 0
                            ? string.Join(Environment.NewLine, impactedProductNames)
                            : "(none)") +
                        Environment.NewLine + Environment.NewLine +
                        "Do you want to continue?";

                    var confirmationResult = _messageDialogService.ShowQuestion(
                        confirmationMessage,
                        "Apply Assignments to Products?",
                        MessageDialogButton.YesNo);

                    // Any answer other than Yes returns Cancelled, and the edits made in the
                    // assignment dialog are discarded without touching any overlay.
                    if (confirmationResult != MessageDialogResult.Yes)
                    {
                        return ContextMenuActionResult.Cancelled();
                    }

                    // Write order is the all-vendors overlay first, then each vendor followed by
                    // that vendor's products; configuration overlays are not included.
                    WriteAllVendorsOverlay(allVendors, context, rco =>
                    {
                        rco.IntuneAssignments = newAssignments;
                        rco.EnforceIntuneAssignments = enforce;
                    });

                    foreach (var v in allVendors.Vendors)
                    {
                        WriteVendorOverlay(v, context, rco =>
                        {
                            rco.IntuneAssignments = newAssignments;
                            rco.EnforceIntuneAssignments = enforce;
                        });
                        foreach (var p in v.Products)
                        {
                            WriteProductOverlay(p, context, rco =>
                            {
                                rco.IntuneAssignments = newAssignments;
                                rco.EnforceIntuneAssignments = enforce;
                            });
                        }
                    }

                    return ContextMenuActionResult.SuccessWithChanges();
                }

                return ContextMenuActionResult.Cancelled();
            }
            catch (Exception ex)
            {
                // The same exception message goes into the error dialog and into the Failed
                // result, so callers get the text the user saw.
                _messageDialogService.ShowError($"Error managing assignments for all vendors: {ex.Message}", "Error", MessageDialogButton.OK);
                return ContextMenuActionResult.Failed(ex.Message);
            }
        }

        /// <summary>
        /// Vendor-level assignment editor: the same dialog setup as the root level, labelled with
        /// the vendor name. There is no confirmation prompt, and a confirmed result cascades to
        /// each of the vendor's products.
        /// </summary>
        private async Task<ContextMenuActionResult> ManageAssignmentsForVendor(Vendor vendor, ContextMenuActionContext context, bool hideAvailableTab)
        {
            try
            {
                bool isTargetingUpdates = IntuneProductTypeHelper.IsIntuneUpdate(context.ProductType);
                bool isReinstall = await _featureManagerService.GetFeatureEnablement(FeatureFlags.AllowIntuneFilters);
                var current = ResolveVendorRco(vendor, context);
                var intuneAssignment = _subFormFactory.CreateIntuneAssignmentManagerView(
                    context.CurrentTenant,
                    TordeNia.Intune.mobileAppAssignmentSettingsInstallTimeSettings.mobileAppAssignmentSettingsInstallTime.none,
                    current.IntuneAssignments.Clone().Items,
                    vendor.Name,
                    hideAvailableTab,
                    current.EnforceIntuneAssignments,
                    hideAdditionalOptions: false,
                    showAzureFilters: isReinstall,
                    isTargetingUpdates: isTargetingUpdates,
                    showDeliveryOptimizationPriority: false,
                    fillAvailableSpace: false);

                if (intuneAssignment.ShowDialog() == true)
                {
                    ManageAssignmentsViewModel vm = (ManageAssignmentsViewModel)intuneAssignment.DataContext;
                    var newAssignments = vm.Assignments;
                    var enforce = vm.EnforceIntuneAssignments;

                    WriteVendorOverlay(vendor, context, rco =>
                    {
                        rco.IntuneAssignments = newAssignments;
                        rco.EnforceIntuneAssignments = enforce;
                    });
                    foreach (var p in vendor.Products)
                    {
                        WriteProductOverlay(p, context, rco =>
                        {
                            rco.IntuneAssignments = newAssignments;
                            rco.EnforceIntuneAssignments = enforce;
                        });
                    }

                    return ContextMenuActionResult.SuccessWithChanges();
                }

                return ContextMenuActionResult.Cancelled();
            }
            catch (Exception ex)
            {
                _messageDialogService.ShowError($"Error managing assignments for vendor: {ex.Message}", "Error", MessageDialogButton.OK);
                return ContextMenuActionResult.Failed(ex.Message);
            }
        }

        /// <summary>
        /// Configuration-level assignment editor: writes only the configuration overlay for the
        /// product/configuration pair, with no prompt and no cascade.
        /// </summary>
        private async Task<ContextMenuActionResult> ManageAssignmentsForConfiguration(ProductConfigurationSelection selection, ContextMenuActionContext context, bool hideAvailableTab)
        {
            try
            {
                bool isTargetingUpdates = IntuneProductTypeHelper.IsIntuneUpdate(context.ProductType);
                bool isReinstall = await _featureManagerService.GetFeatureEnablement(FeatureFlags.AllowIntuneFilters);
                var current = ResolveConfigurationRco(selection.Product, selection.Configuration, context);
                var intuneAssignment = _subFormFactory.CreateIntuneAssignmentManagerView(
                    context.CurrentTenant,
                    TordeNia.Intune.mobileAppAssignmentSettingsInstallTimeSettings.mobileAppAssignmentSettingsInstallTime.none,
                    current.IntuneAssignments.Clone().Items,
                    selection.Configuration.Name,
                    hideAvailableTab,
                    current.EnforceIntuneAssignments,
                    hideAdditionalOptions: false,
                    showAzureFilters: isReinstall,
                    isTargetingUpdates: isTargetingUpdates,
                    showDeliveryOptimizationPriority: false,
                    fillAvailableSpace: false);

                if (intuneAssignment.ShowDialog() == true)
                {
                    ManageAssignmentsViewModel vm = (ManageAssignmentsViewModel)intuneAssignment.DataContext;
                    var newAssignments = vm.Assignments;
                    var enforce = vm.EnforceIntuneAssignments;

                    WriteConfigurationOverlay(selection.Product, selection.Configuration, context, rco =>
                    {
                        rco.IntuneAssignments = newAssignments;
                        rco.EnforceIntuneAssignments = enforce;
                    });

                    return ContextMenuActionResult.SuccessWithChanges();
                }

                return ContextMenuActionResult.Cancelled();
            }
            catch (Exception ex)
            {
                _messageDialogService.ShowError($"Error managing assignments for configuration: {ex.Message}", "Error", MessageDialogButton.OK);
                return ContextMenuActionResult.Failed(ex.Message);
            }
        }

        #endregion

        /// <summary>
        /// Shared, static serializer settings: compact output, and a contract resolver that wraps
        /// string properties so a null string serializes the same way as an empty one.
        /// </summary>
        private static readonly Newtonsoft.Json.JsonSerializerSettings DirtyComparisonSerializerSettings = new Newtonsoft.Json.JsonSerializerSettings
        {
            Formatting = Newtonsoft.Json.Formatting.None,
            ContractResolver = new NullStringAsEmptyContractResolver(),
        };

        /// <summary>
        /// The resolver changes only how string-typed property values are read. Contracts for other
        /// property types come back from the base resolver unchanged.
        /// </summary>
        private sealed class NullStringAsEmptyContractResolver : Newtonsoft.Json.Serialization.DefaultContractResolver
        {
            protected override Newtonsoft.Json.Serialization.JsonProperty CreateProperty(
                System.Reflection.MemberInfo member, Newtonsoft.Json.MemberSerialization memberSerialization)
            {
                var jp = base.CreateProperty(member, memberSerialization);
                // Properties without a value provider are left as the base resolver built them,
                // since there is nothing to wrap.
                if (jp.PropertyType == typeof(string) && jp.ValueProvider != null)
                {
                    jp.ValueProvider = new NullStringAsEmptyValueProvider(jp.ValueProvider);
                }
                return jp;
            }
        }

        /// <summary>
        /// Wraps the resolver's original value provider and changes only reads. SetValue passes
        /// straight through, so deserialization behaves as without the wrapper.
        /// </summary>
        private sealed class NullStringAsEmptyValueProvider : Newtonsoft.Json.Serialization.IValueProvider
        {
            private readonly Newtonsoft.Json.Serialization.IValueProvider _inner;
            public NullStringAsEmptyValueProvider(Newtonsoft.Json.Serialization.IValueProvider inner) => _inner = inner;
            /// <summary>
            /// A null read becomes string.Empty, so an object whose string property is null
            /// produces "" in the JSON. For example, Name = null and Name = "" give identical
            /// output.
            /// </summary>
            public object GetValue(object target) => _inner.GetValue(target) ?? string.Empty;
            public void SetValue(object target, object value) => _inner.SetValue(target, value);
        }
    }
}
