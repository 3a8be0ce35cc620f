using Newtonsoft.Json;
using Newtonsoft.Json.Serialization;
using static PelbeFen.Enums;
using TordeNia;
using TordeNia.Intune;
using CalteVan.Helpers;
using CalteVan.ViewModel;
using CalteVan.ViewModel.Intune;
using CalteVan.ViewModel.Intune.AssignmentManager;
using System;
using System.Linq;
using System.Reflection;
using System.Threading.Tasks;

namespace CalteVan.Services
{
    public partial class ProductTreeContextMenuService : IProductTreeContextMenuService
    {
        // ------------------------------------------------------------------
        // Vendor level actions
        // ------------------------------------------------------------------

        private ContextMenuActionResult ManageIntuneAppEspForVendor(Vendor vendor, ContextMenuActionContext context)
        {
            // The ESP IDs of the resolved vendor options are what the dialog starts from, so the
            // preselection reflects the resolved value rather than only what is stored on the
            // vendor itself.
            RightClickOptions effectiveRco = ResolveVendorRco(vendor, context);

            var view = _subFormFactory.CreateDeviceEnrollmentConfigurationView(
                context.CurrentTenant, vendor.Name, effectiveRco.IntuneAppEspIDs, false);
            // ShowDialog returns a nullable bool, so both false and null fall through to Cancelled
            // and nothing is written.
            if (view.ShowDialog() == true)
            {
                // The cast assumes the factory's view carries a
                // DeviceEnrollmentConfigurationViewModel; these dialog actions have no try block,
                // so an InvalidCastException would reach the caller.
                var viewModel = (DeviceEnrollmentConfigurationViewModel)view.DataContext;
                // ToList enumerates the selection once, so every lambda below copies from the same
                // snapshot instead of enumerating the returned sequence again for each target.
                var selectedIds = viewModel.GetSelectedItemIds().ToList();

                // Clear followed by AddRange replaces the whole list rather than merging into it,
                // so IDs deselected in the dialog are dropped, and an empty selection leaves an
                // empty list. The vendor is written before its products.
                WriteVendorOverlay(vendor, context,
                    rco => { rco.IntuneAppEspIDs.Clear(); rco.IntuneAppEspIDs.AddRange(selectedIds); });

                // Bulk-write to all child products
                foreach (var childProduct in vendor.Products)
                {
                    // Each child product gets the vendor's selection copied into its own list,
                    // replacing whatever it held, whether or not the product is enabled.
                    WriteProductOverlay(childProduct, context,
                        rco => { rco.IntuneAppEspIDs.Clear(); rco.IntuneAppEspIDs.AddRange(selectedIds); });
                }

                return ContextMenuActionResult.SuccessWithChanges();
            }

            // A cancelled dialog returns before any write, so no level is changed.
            return ContextMenuActionResult.Cancelled();
        }

        // ------------------------------------------------------------------
        // Product level actions
        // ------------------------------------------------------------------

        private ContextMenuActionResult ManageIntuneAppEspForProduct(Product product, ContextMenuActionContext context)
        {
            // Only the product's own options are resolved and written; its configurations are not
            // touched by this action.
            var effectiveRco = ResolveProductRco(product, context);

            var view = _subFormFactory.CreateDeviceEnrollmentConfigurationView(
                context.CurrentTenant, product.Name, effectiveRco.IntuneAppEspIDs, false);
            if (view.ShowDialog() == true)
            {
                var viewModel = (DeviceEnrollmentConfigurationViewModel)view.DataContext;
                var selectedIds = viewModel.GetSelectedItemIds().ToList();

                WriteProductOverlay(product, context,
                    rco => { rco.IntuneAppEspIDs.Clear(); rco.IntuneAppEspIDs.AddRange(selectedIds); });

                return ContextMenuActionResult.SuccessWithChanges();
            }

            return ContextMenuActionResult.Cancelled();
        }

        // ------------------------------------------------------------------
        // AppConfig level actions
        // ------------------------------------------------------------------

        private ContextMenuActionResult ManageIntuneAppEspForConfiguration(ProductConfigurationSelection selection, ContextMenuActionContext context)
        {
            var product = selection.Product;

            // Configuration options are resolved from both the owning product and the selected
            // configuration.
            RightClickOptions effectiveRco = ResolveConfigurationRco(product, selection.Configuration, context);

            var view = _subFormFactory.CreateDeviceEnrollmentConfigurationView(
                context.CurrentTenant, selection.Configuration.Name, effectiveRco.IntuneAppEspIDs, false);
            if (view.ShowDialog() == true)
            {
                var viewModel = (DeviceEnrollmentConfigurationViewModel)view.DataContext;
                var selectedIds = viewModel.GetSelectedItemIds().ToList();

                // The write goes through the owning product and the configuration together, with
                // the same replace-not-merge update as the other ESP actions.
                WriteConfigurationOverlay(product, selection.Configuration, context,
                    rco => { rco.IntuneAppEspIDs.Clear(); rco.IntuneAppEspIDs.AddRange(selectedIds); });

                return ContextMenuActionResult.SuccessWithChanges();
            }

            return ContextMenuActionResult.Cancelled();
        }

        // ------------------------------------------------------------------
        // Scope Tag level actions (Intune Only bulk operations)
        // ------------------------------------------------------------------

        private ContextMenuActionResult ManageIntuneAppRoleScopeTagForAllVendors(AllVendors allVendors, ContextMenuActionContext context)
        {
            // AllVendors has no Name used here, so the fixed text "All Vendors" is passed to the
            // dialog instead.
            var effectiveRco = ResolveAllVendorsRco(allVendors, context);
            var scopeTagIds = effectiveRco.IntuneAppRoleScopeTagIds;

            var scopeView = _subFormFactory.CreateIntuneScopeView(context.CurrentTenant, "All Vendors", scopeTagIds);
            if (scopeView.ShowDialog() == true)
            {
                var scopeViewModel = (IntuneScopeViewModel)scopeView.DataContext;
                var selectedIds = scopeViewModel.GetSelectedItemIds().ToList();

                // The All Vendors level is written first, then each vendor followed by that
                // vendor's products. For example, two vendors with three and one products make 1 +
                // 2 + 4 = 7 write calls from one selection.
                WriteAllVendorsOverlay(allVendors, context,
                    rco => { rco.IntuneAppRoleScopeTagIds.Clear(); rco.IntuneAppRoleScopeTagIds.AddRange(selectedIds); });

                // Bulk-write to all vendors and all products
                foreach (var vendor in allVendors.Vendors)
                {
                    // Every vendor receives the same ID list, replacing any vendor-specific tags
                    // it had.
                    WriteVendorOverlay(vendor, context,
                        rco => { rco.IntuneAppRoleScopeTagIds.Clear(); rco.IntuneAppRoleScopeTagIds.AddRange(selectedIds); });

                    foreach (var product in vendor.Products)
                    {
                        WriteProductOverlay(product, context,
                            rco => { rco.IntuneAppRoleScopeTagIds.Clear(); rco.IntuneAppRoleScopeTagIds.AddRange(selectedIds); });
                    }
                }

                return ContextMenuActionResult.SuccessWithChanges();
            }

            return ContextMenuActionResult.Cancelled();
        }

        private ContextMenuActionResult ManageIntuneAppRoleScopeTagForVendor(Vendor vendor, ContextMenuActionContext context)
        {
            // Same flow as the All Vendors action, one level down: the vendor and its products are
            // written and nothing above the vendor changes.
            var effectiveRco = ResolveVendorRco(vendor, context);
            var scopeTagIds = effectiveRco.IntuneAppRoleScopeTagIds;

            var scopeView = _subFormFactory.CreateIntuneScopeView(context.CurrentTenant, vendor.Name, scopeTagIds);
            if (scopeView.ShowDialog() == true)
            {
                var scopeViewModel = (IntuneScopeViewModel)scopeView.DataContext;
                var selectedIds = scopeViewModel.GetSelectedItemIds().ToList();

                WriteVendorOverlay(vendor, context,
                    rco => { rco.IntuneAppRoleScopeTagIds.Clear(); rco.IntuneAppRoleScopeTagIds.AddRange(selectedIds); });

                // Bulk-write to all child products
                foreach (var childProduct in vendor.Products)
                {
                    WriteProductOverlay(childProduct, context,
                        rco => { rco.IntuneAppRoleScopeTagIds.Clear(); rco.IntuneAppRoleScopeTagIds.AddRange(selectedIds); });
                }

                return ContextMenuActionResult.SuccessWithChanges();
            }

            return ContextMenuActionResult.Cancelled();
        }

        private ContextMenuActionResult ManageIntuneAppRoleScopeTagForProduct(Product product, ContextMenuActionContext context)
        {
            // Product-level scope tags are written only to this product and do not reach its
            // configurations.
            var effectiveRco = ResolveProductRco(product, context);
            var scopeTagIds = effectiveRco.IntuneAppRoleScopeTagIds;

            var scopeView = _subFormFactory.CreateIntuneScopeView(context.CurrentTenant, product.Name, scopeTagIds);
            if (scopeView.ShowDialog() == true)
            {
                var scopeViewModel = (IntuneScopeViewModel)scopeView.DataContext;
                var selectedIds = scopeViewModel.GetSelectedItemIds().ToList();

                WriteProductOverlay(product, context,
                    rco => { rco.IntuneAppRoleScopeTagIds.Clear(); rco.IntuneAppRoleScopeTagIds.AddRange(selectedIds); });

                return ContextMenuActionResult.SuccessWithChanges();
            }

            return ContextMenuActionResult.Cancelled();
        }

        private ContextMenuActionResult ManageIntuneAppRoleScopeTagForConfiguration(ProductConfigurationSelection selection, ContextMenuActionContext context)
        {
            var product = selection.Product;
            // The configuration's scope tags are resolved through its product, and the write
            // targets only that configuration.
            var effectiveRco = ResolveConfigurationRco(product, selection.Configuration, context);
            var scopeTagIds = effectiveRco.IntuneAppRoleScopeTagIds;

            var scopeView = _subFormFactory.CreateIntuneScopeView(context.CurrentTenant, selection.Configuration.Name, scopeTagIds);
            if (scopeView.ShowDialog() == true)
            {
                var scopeViewModel = (IntuneScopeViewModel)scopeView.DataContext;
                var selectedIds = scopeViewModel.GetSelectedItemIds().ToList();

                WriteConfigurationOverlay(product, selection.Configuration, context,
                    rco => { rco.IntuneAppRoleScopeTagIds.Clear(); rco.IntuneAppRoleScopeTagIds.AddRange(selectedIds); });

                return ContextMenuActionResult.SuccessWithChanges();
            }

            return ContextMenuActionResult.Cancelled();
        }

        // ------------------------------------------------------------------
        // Naming Convention level actions
        // ------------------------------------------------------------------

        private ContextMenuActionResult ManageIntuneNamingConventionForAllVendors(AllVendors allVendors, ContextMenuActionContext context)
        {
            // The resolved convention prefills the dialog; the trailing true is passed at All
            // Vendors and vendor level and false at product and configuration level.
            var effectiveRco = ResolveAllVendorsRco(allVendors, context);

            var view = _subFormFactory.CreateNamingConventionView("All Vendors", effectiveRco.IntuneNamingConvention, true);
            if (view.ShowDialog() == true)
            {
                var viewModel = (CustomAppPropertiesViewModel)view.DataContext;
                // NamingConvention is one string value, so every target below is assigned the same
                // value, and a null from the dialog is assigned as null.
                var convention = viewModel.NamingConvention;

                // Unlike the ID lists, this is a plain assignment, so each target's previous
                // convention is simply replaced.
                WriteAllVendorsOverlay(allVendors, context,
                    rco => rco.IntuneNamingConvention = convention);

                // Bulk-write to all vendors and all products
                foreach (var vendor in allVendors.Vendors)
                {
                    // The vendor and then each of its products are overwritten, so conventions set
                    // earlier on a single product are lost after this action.
                    WriteVendorOverlay(vendor, context,
                        rco => rco.IntuneNamingConvention = convention);

                    foreach (var product in vendor.Products)
                    {
                        WriteProductOverlay(product, context,
                            rco => rco.IntuneNamingConvention = convention);
                    }
                }

                return ContextMenuActionResult.SuccessWithChanges();
            }

            return ContextMenuActionResult.Cancelled();
        }

        private ContextMenuActionResult ManageIntuneNamingConventionForVendor(Vendor vendor, ContextMenuActionContext context)
        {
            // Vendor-level naming follows the All Vendors flow minus the top tier: the vendor and
            // all of its products receive the same convention.
            var effectiveRco = ResolveVendorRco(vendor, context);

            var view = _subFormFactory.CreateNamingConventionView(vendor.Name, effectiveRco.IntuneNamingConvention, true);
            if (view.ShowDialog() == true)
            {
                var viewModel = (CustomAppPropertiesViewModel)view.DataContext;
                var convention = viewModel.NamingConvention;

                WriteVendorOverlay(vendor, context,
                    rco => rco.IntuneNamingConvention = convention);

                // Bulk-write to all child products
                foreach (var childProduct in vendor.Products)
                {
                    WriteProductOverlay(childProduct, context,
                        rco => rco.IntuneNamingConvention = convention);
                }

                return ContextMenuActionResult.SuccessWithChanges();
            }

            return ContextMenuActionResult.Cancelled();
        }

        private ContextMenuActionResult ManageIntuneNamingConventionForProduct(Product product, ContextMenuActionContext context)
        {
            var effectiveRco = ResolveProductRco(product, context);

            // The current resolved value is passed so the dialog opens showing it, which is also
            // what the comparison below checks against.
            var view = _subFormFactory.CreateNamingConventionView(product.Name, effectiveRco.IntuneNamingConvention, false);
            if (view.ShowDialog() == true)
            {
                var viewModel = (CustomAppPropertiesViewModel)view.DataContext;
                var convention = viewModel.NamingConvention;

                // Early-return when the operator submits the dialog but leaves the value
                // unchanged.
                if (string.Equals(convention, effectiveRco.IntuneNamingConvention, StringComparison.Ordinal))
                {
                    // Ordinal comparison is case sensitive: "App {Name}" against "app {Name}"
                    // counts as a change and is written, while null against null compares equal
                    // and returns here without a write.
                    return ContextMenuActionResult.SuccessNoChanges();
                }

                // Reached only when the value differs from the resolved one, so SuccessWithChanges
                // here always follows a real change.
                WriteProductOverlay(product, context,
                    rco => rco.IntuneNamingConvention = convention);

                return ContextMenuActionResult.SuccessWithChanges();
            }

            return ContextMenuActionResult.Cancelled();
        }

        private ContextMenuActionResult ManageIntuneNamingConventionForConfiguration(ProductConfigurationSelection selection, ContextMenuActionContext context)
        {
            var product = selection.Product;
            var effectiveRco = ResolveConfigurationRco(product, selection.Configuration, context);

            // Without a comparison step, any accepted dialog is written and reported as
            // SuccessWithChanges, even if the value is unchanged.
            var view = _subFormFactory.CreateNamingConventionView(selection.Configuration.Name, effectiveRco.IntuneNamingConvention, false);
            if (view.ShowDialog() == true)
            {
                var viewModel = (CustomAppPropertiesViewModel)view.DataContext;
                var convention = viewModel.NamingConvention;

                WriteConfigurationOverlay(product, selection.Configuration, context,
                    rco => rco.IntuneNamingConvention = convention);

                return ContextMenuActionResult.SuccessWithChanges();
            }

            return ContextMenuActionResult.Cancelled();
        }

        private ContextMenuActionResult ManageWsusNamingConventionForProduct(Product product, ContextMenuActionContext context)
        {
            var effectiveRco = ResolveProductRco(product, context);

            // WSUS naming reuses the same naming view but reads and writes CustomName, so the WSUS
            // and Intune conventions are stored in separate fields.
            var view = _subFormFactory.CreateNamingConventionView(product.Name, effectiveRco.CustomName, false);
            if (view.ShowDialog() == true)
            {
                var viewModel = (CustomAppPropertiesViewModel)view.DataContext;
                var convention = viewModel.NamingConvention;

                // Only CustomName changes; IntuneNamingConvention on the product keeps its value.
                WriteProductOverlay(product, context,
                    rco => rco.CustomName = convention);

                return ContextMenuActionResult.SuccessWithChanges();
            }

            return ContextMenuActionResult.Cancelled();
        }

        private ContextMenuActionResult ManageWsusNamingConventionForConfiguration(ProductConfigurationSelection selection, ContextMenuActionContext context)
        {
            var product = selection.Product;
            var effectiveRco = ResolveConfigurationRco(product, selection.Configuration, context);

            // Configuration-level WSUS naming mirrors the product action, resolving and writing
            // through the owning product and the configuration.
            var view = _subFormFactory.CreateNamingConventionView(selection.Configuration.Name, effectiveRco.CustomName, false);
            if (view.ShowDialog() == true)
            {
                var viewModel = (CustomAppPropertiesViewModel)view.DataContext;
                var convention = viewModel.NamingConvention;

                WriteConfigurationOverlay(product, selection.Configuration, context,
                    rco => rco.CustomName = convention);

                return ContextMenuActionResult.SuccessWithChanges();
            }

            return ContextMenuActionResult.Cancelled();
        }

        // ------------------------------------------------------------------
        // Intune Assignment Manager level actions
        // ------------------------------------------------------------------

        private async Task<ContextMenuActionResult> ManageAssignmentsForAllVendors(AllVendors allVendors, ContextMenuActionContext context, bool hideAvailableTab)
        {
            // The try covers the feature flag await, option resolution, both dialogs and all
            // writes, so any exception is shown to the user and returned as Failed with its
            // message instead of faulting the task.
            try
            {
                // Update targeting is decided from the context's product type, not from the node
                // that was clicked.
                bool isTargetingUpdates = IntuneProductTypeHelper.IsIntuneUpdate(context.ProductType);
                // The feature flag is awaited before the dialog opens; it is the only await in the
                // method.
                bool isAvdInstalled = await _featureManagerService.GetFeatureEnablement(FeatureFlags.AzureVirtualDesktopTools);

                var effectiveRco = ResolveAllVendorsRco(allVendors, context);

                // The dialog receives the Items of a Clone() of the resolved assignments, not the
                // resolved object itself. The install time value and the three false flags are the
                // same in all three assignment actions; only the assignments, name,
                // hideAvailableTab, enforce flag and the two computed booleans vary.
                var view = _subFormFactory.CreateIntuneAssignmentManagerView(
                    context.CurrentTenant,
                    mobileAppAssignmentSettingsInstallTimeSettings.mobileAppAssignmentSettingsInstallTime.assignedDevice,
                    effectiveRco.IntuneAssignments.Clone().Items,
                    "All Vendors",
                    hideAvailableTab,
                    effectiveRco.EnforceIntuneAssignments,
                    false,
                    isAvdInstalled,
                    isTargetingUpdates,
                    false,
                    false);
                if (view.ShowDialog() == true)
                {
                    var viewModel = (ManageAssignmentsViewModel)view.DataContext;
                    // assignments is a single object, and each lambda below assigns this same
                    // reference to its target, whereas the ID lists in the other actions are
                    // copied element by element into each target's own list.
                    var assignments = viewModel.Assignments;
                    var enforce = viewModel.EnforceIntuneAssignments;

                    // Builds the list shown in the confirmation. Products named "zeta" and "Alpha"
                    // (enabled), "" (enabled) and "Beta" (disabled) give ["Alpha", "zeta"] with a
                    // count of 2; the empty name and the disabled product are left out.
                    var affectedProductNames = allVendors.Vendors
                        .SelectMany(v => v.Products)
                        .Where(p => p.Enabled)
                        .Select(p => p.Name)
                        .Where(name => !string.IsNullOrEmpty(name))
                        .OrderBy(name => name, StringComparer.OrdinalIgnoreCase)
                        .ToList();

                    // The count and names come only from affectedProductNames, so "(none)" appears
                    // when no enabled product has a name, and the question is still asked.
                    string message = "The assignment configuration defined at the All Vendors level will be applied to the products listed below. " +
                        "Existing product-level assignment settings may be modified or overwritten." + Environment.NewLine + Environment.NewLine +
                        $"Impacted Products ({affectedProductNames.Count}):" + Environment.NewLine + Environment.NewLine +
                        (affectedProductNames.Count > 0 ? string.Join(Environment.NewLine, affectedProductNames) : "(none)") +
                        Environment.NewLine + Environment.NewLine +
                        "Do you want to continue?";

                    // Only this All Vendors action asks for a second confirmation after the dialog
                    // is accepted.
                    var confirmationResult = _messageDialogService.ShowQuestion(
                        message,
                        "Apply Assignments to Products?",
                        MessageDialogButton.YesNo);

                    // Anything but Yes cancels. Nothing has been written yet, because every write
                    // comes after this check.
                    if (confirmationResult != MessageDialogResult.Yes)
                        return ContextMenuActionResult.Cancelled();

                    // Assignments and the enforce flag are written together, so each level ends
                    // with a matching pair.
                    WriteAllVendorsOverlay(allVendors, context,
                        rco => { rco.IntuneAssignments = assignments; rco.EnforceIntuneAssignments = enforce; });

                    // Bulk-write to all vendors and all products
                    foreach (var vendor in allVendors.Vendors)
                    {
                        // The loop writes every product of each vendor, including disabled ones
                        // that the confirmation list left out.
                        WriteVendorOverlay(vendor, context,
                            rco => { rco.IntuneAssignments = assignments; rco.EnforceIntuneAssignments = enforce; });

                        foreach (var product in vendor.Products)
                        {
                            WriteProductOverlay(product, context,
                                rco => { rco.IntuneAssignments = assignments; rco.EnforceIntuneAssignments = enforce; });
                        }
                    }

                    return ContextMenuActionResult.SuccessWithChanges();
                }

                return ContextMenuActionResult.Cancelled();
            }
            catch (Exception ex)
            {
                // The error text names the level, so the three assignment actions can be told
                // apart in the message.
                _messageDialogService.ShowError("Error managing assignments for all vendors: " + ex.Message, "Error");
                return ContextMenuActionResult.Failed(ex.Message);
            }
        }

        private async Task<ContextMenuActionResult> ManageAssignmentsForVendor(Vendor vendor, ContextMenuActionContext context, bool hideAvailableTab)
        {
            try
            {
                bool isTargetingUpdates = IntuneProductTypeHelper.IsIntuneUpdate(context.ProductType);
                bool isAvdInstalled = await _featureManagerService.GetFeatureEnablement(FeatureFlags.AzureVirtualDesktopTools);

                // Vendor options are resolved after the feature flag await, inside the same try
                // block.
                var effectiveRco = ResolveVendorRco(vendor, context);

                var view = _subFormFactory.CreateIntuneAssignmentManagerView(
                    context.CurrentTenant,
                    mobileAppAssignmentSettingsInstallTimeSettings.mobileAppAssignmentSettingsInstallTime.assignedDevice,
                    effectiveRco.IntuneAssignments.Clone().Items,
                    vendor.Name,
                    hideAvailableTab,
                    effectiveRco.EnforceIntuneAssignments,
                    false,
                    isAvdInstalled,
                    isTargetingUpdates,
                    false,
                    false);
                if (view.ShowDialog() == true)
                {
                    var viewModel = (ManageAssignmentsViewModel)view.DataContext;
                    var assignments = viewModel.Assignments;
                    var enforce = viewModel.EnforceIntuneAssignments;

                    // At vendor level there is no confirmation; accepting the dialog writes the
                    // vendor and all of its products at once.
                    WriteVendorOverlay(vendor, context,
                        rco => { rco.IntuneAssignments = assignments; rco.EnforceIntuneAssignments = enforce; });

                    // Bulk-write to all child products
                    foreach (var childProduct in vendor.Products)
                    {
                        WriteProductOverlay(childProduct, context,
                            rco => { rco.IntuneAssignments = assignments; rco.EnforceIntuneAssignments = enforce; });
                    }

                    return ContextMenuActionResult.SuccessWithChanges();
                }

                return ContextMenuActionResult.Cancelled();
            }
            catch (Exception ex)
            {
                _messageDialogService.ShowError("Error managing assignments for vendor: " + ex.Message, "Error");
                return ContextMenuActionResult.Failed(ex.Message);
            }
        }

        private async Task<ContextMenuActionResult> ManageAssignmentsForConfiguration(ProductConfigurationSelection selection, ContextMenuActionContext context, bool hideAvailableTab)
        {
            try
            {
                // Updates are detected here by comparing directly with ProductType.IntuneUpdates,
                // while the vendor and All Vendors actions call
                // IntuneProductTypeHelper.IsIntuneUpdate.
                bool isTargetingUpdates = context.ProductType == ProductType.IntuneUpdates;
                bool isAvdInstalled = await _featureManagerService.GetFeatureEnablement(FeatureFlags.AzureVirtualDesktopTools);

                // The product is taken from the selection because it is needed both to resolve and
                // to write the configuration's options.
                var product = selection.Product;
                var effectiveRco = ResolveConfigurationRco(product, selection.Configuration, context);

                var view = _subFormFactory.CreateIntuneAssignmentManagerView(
                    context.CurrentTenant,
                    mobileAppAssignmentSettingsInstallTimeSettings.mobileAppAssignmentSettingsInstallTime.assignedDevice,
                    effectiveRco.IntuneAssignments.Clone().Items,
                    selection.Configuration.Name,
                    hideAvailableTab,
                    effectiveRco.EnforceIntuneAssignments,
                    false,
                    isAvdInstalled,
                    isTargetingUpdates,
                    false,
                    false);
                if (view.ShowDialog() == true)
                {
                    var viewModel = (ManageAssignmentsViewModel)view.DataContext;
                    var assignments = viewModel.Assignments;
                    var enforce = viewModel.EnforceIntuneAssignments;

                    // Only the selected configuration is written; its product and sibling
                    // configurations keep their assignments.
                    WriteConfigurationOverlay(product, selection.Configuration, context,
                        rco => { rco.IntuneAssignments = assignments; rco.EnforceIntuneAssignments = enforce; });

                    return ContextMenuActionResult.SuccessWithChanges();
                }

                return ContextMenuActionResult.Cancelled();
            }
            catch (Exception ex)
            {
                // Failures are reported both by the error dialog and by the Failed result, so the
                // caller does not need to show the message again.
                _messageDialogService.ShowError("Error managing assignments for configuration: " + ex.Message, "Error");
                return ContextMenuActionResult.Failed(ex.Message);
            }
        }

        // ------------------------------------------------------------------
        // Dirty comparison serialization
        // ------------------------------------------------------------------

        private static readonly JsonSerializerSettings DirtyComparisonSerializerSettings = new JsonSerializerSettings
        {
            Formatting = Formatting.None,
            ContractResolver = new NullStringAsEmptyContractResolver()
        };

        /// <summary>
        /// Serializes null string properties as empty strings so that null and empty
        /// values compare as equal.
        /// </summary>
        private sealed class NullStringAsEmptyContractResolver : DefaultContractResolver
        {
            /// <summary>
            /// Newtonsoft calls this for each serializable member when it builds a type's contract.
            /// Only members whose declared type is exactly string are wrapped, so an object-typed
            /// member holding null, or a null element in a List&lt;string&gt;, still serializes as
            /// null.
            /// </summary>
            protected override JsonProperty CreateProperty(MemberInfo member, MemberSerialization memberSerialization)
            {
                // The base resolver first builds the property with its usual name, type and value
                // provider, which are then adjusted below.
                var property = base.CreateProperty(member, memberSerialization);
                // Members without a value provider are left unwrapped, since there would be no
                // reader to delegate to.
                if (property.PropertyType == typeof(string) && property.ValueProvider != null)
                {
                    // With the wrapper, an object whose Name is null writes "Name":"" exactly as
                    // one whose Name is "", so the two compact JSON strings are identical.
                    property.ValueProvider = new NullStringAsEmptyValueProvider(property.ValueProvider);
                }
                return property;
            }
        }

        /// <summary>
        /// Decorates an existing value provider and changes only reads.
        /// </summary>
        private sealed class NullStringAsEmptyValueProvider : IValueProvider
        {
            /// <summary>
            /// CreateProperty in this file builds the wrapper only around a non-null provider.
            /// </summary>
            private readonly IValueProvider _inner;

            public NullStringAsEmptyValueProvider(IValueProvider inner)
            {
                _inner = inner;
            }

            public object GetValue(object target)
            {
                // Only a null read is replaced; any non-null string, including "", is returned
                // unchanged, and the substitution happens only during serialization.
                return _inner.GetValue(target) ?? string.Empty;
            }

            public void SetValue(object target, object value)
            {
                // Writes pass through untouched, so deserializing a JSON null still sets the
                // member to null rather than to an empty string.
                _inner.SetValue(target, value);
            }
        }
    }
}
