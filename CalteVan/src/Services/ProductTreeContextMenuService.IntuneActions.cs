/*
 * Carries out context-menu commands on a product tree whose selected node may be an AllVendors
 * root, a Vendor, a Product or a ProductConfigurationSelection. Entry points pattern-match the
 * selection and either set values directly by passing a one-field setter lambda to the
 * Write*Overlay helpers, or open a dialog from _subFormFactory and write back only when ShowDialog
 * returns true. Every method reports exceptions through _messageDialogService and returns Failed;
 * an unmatched selection or a dismissed dialog returns Cancelled. Tenant-dependent actions check
 * context.CurrentTenant first and return Cancelled without a message when it is null.
 */
using System;
using System.Linq;
using System.Threading.Tasks;
using AlroRex.UI.Services;
using static PelbeFen.Enums;
using TordeNia;
using TordeNia.Intune;
using CalteVan.DI;
using CalteVan.Helpers;
using CalteVan.Models;
using evlaDex.Shared.Models;

namespace CalteVan.Services
{
    /// <summary>
    /// Service for handling the logic behind product tree context menu actions.
    /// </summary>
    public partial class ProductTreeContextMenuService : IProductTreeContextMenuService
    {
        // ===============================
        // Direct Actions (ApplyAction -> Service)
        // ===============================

        /// <summary>
        /// Toggles the auto-enroll permission for the selected item and all its descendants.
        /// </summary>
        public ContextMenuActionResult ToggleAutoEnroll(object selectedItem, ContextMenuActionContext context)
        {
            // The try surrounds the whole switch, so an exception thrown by any
            // SetAutoEnrollPermission helper is shown to the user and turned into a Failed result
            // instead of reaching the caller.
            try
            {
                // There is no AllVendors case here, so selecting the root node falls through to
                // default and returns Cancelled without changing anything.
                switch (selectedItem)
                {
                    case Vendor vendor:
                        SetAutoEnrollPermissionForVendor(vendor, context);
                        break;

                    case Product product:
                        SetAutoEnrollPermissionForProduct(product, context);
                        break;

                    case ProductConfigurationSelection config:
                        SetAutoEnrollPermissionForConfiguration(config, context);
                        break;

                    default:
                        return ContextMenuActionResult.Cancelled();
                }

                // Reached after any of the three helpers returns, whether or not that helper
                // changed a value, so callers always see SuccessWithChanges for a matched
                // selection.
                return ContextMenuActionResult.SuccessWithChanges();
            }
            catch (Exception ex)
            {
                _messageDialogService.ShowError($"Error toggling auto-enroll: {ex.Message}", "Error");
                return ContextMenuActionResult.Failed(ex.Message);
            }
        }

        /// <summary>
        /// Toggles the featured app status for the selected product using the RCO overlay.
        /// </summary>
        public ContextMenuActionResult ToggleFeaturedApp(Product product, ContextMenuActionContext context)
        {
            try
            {
                // The current flag is read from the resolved object and its inverse is captured in
                // newValue before the write. The lambda therefore assigns a fixed value instead of
                // flipping whatever object it is handed: a resolved true writes false, even if the
                // overlay object held something else.
                var rco = ResolveProductRco(product, context);
                var newValue = !rco.IsFeatured;
                WriteProductOverlay(product, context, r => r.IsFeatured = newValue);
                return ContextMenuActionResult.SuccessWithChanges();
            }
            catch (Exception ex)
            {
                _messageDialogService.ShowError($"Error toggling featured app: {ex.Message}", "Error");
                return ContextMenuActionResult.Failed(ex.Message);
            }
        }

        /// <summary>
        /// Toggles the featured app status for a specific configuration only.
        /// </summary>
        private ContextMenuActionResult ToggleFeaturedAppForConfiguration(
            ProductConfigurationSelection selection,
            ContextMenuActionContext context)
        {
            try
            {
                // The selection carries both the owning product and the chosen configuration;
                // WriteConfigurationOverlay needs both, so only that configuration's flag changes
                // and the product-level value is left alone.
                var product = selection.Product;
                var config = selection.Configuration;

                // Resolve the configuration RCO path
                var rco = ResolveConfigurationRco(product, config, context);
                var newValue = !rco.IsFeatured;
                WriteConfigurationOverlay(product, config, context, r => r.IsFeatured = newValue);
                return ContextMenuActionResult.SuccessWithChanges();
            }
            catch (Exception ex)
            {
                _messageDialogService.ShowError($"Error toggling featured app: {ex.Message}", "Error");
                return ContextMenuActionResult.Failed(ex.Message);
            }
        }

        /// <summary>
        /// Toggles the metadata option for the selected item and all its descendants.
        /// Uses RCO overlay.
        /// </summary>
        public ContextMenuActionResult ToggleMetadataOption(object selectedItem, bool enableMetadata, ContextMenuActionContext context)
        {
            try
            {
                switch (selectedItem)
                {
                    // For the root, the same value is written at three levels: the root overlay,
                    // each vendor, and each product of each vendor. Configurations are never
                    // visited. With 2 vendors of 3 products each, that makes 1 + 2 + 6 = 9 overlay
                    // writes.
                    case AllVendors allVendors:
                        WriteAllVendorsOverlay(allVendors, context, r => r.MetaData = enableMetadata);
                        foreach (var vendor in allVendors.Vendors)
                        {
                            WriteVendorOverlay(vendor, context, r => r.MetaData = enableMetadata);
                            foreach (var product in vendor.Products)
                            {
                                WriteProductOverlay(product, context, r => r.MetaData = enableMetadata);
                            }
                        }
                        break;

                    // A vendor selection writes the vendor and each of its products, but not its
                    // configurations.
                    case Vendor vendor:
                        WriteVendorOverlay(vendor, context, r => r.MetaData = enableMetadata);
                        foreach (var product in vendor.Products)
                        {
                            WriteProductOverlay(product, context, r => r.MetaData = enableMetadata);
                        }
                        break;

                    case Product product:
                        WriteProductOverlay(product, context, r => r.MetaData = enableMetadata);
                        break;

                    // A configuration selection touches only that configuration's overlay, not its
                    // product or siblings.
                    case ProductConfigurationSelection config:
                        WriteConfigurationOverlay(config.Product, config.Configuration, context, r => r.MetaData = enableMetadata);
                        break;

                    default:
                        return ContextMenuActionResult.Cancelled();
                }

                return ContextMenuActionResult.SuccessWithChanges();
            }
            catch (Exception ex)
            {
                _messageDialogService.ShowError($"Error toggling content option: {ex.Message}", "Error");
                return ContextMenuActionResult.Failed(ex.Message);
            }
        }

        // ===============================
        // Sub-Form Actions (LaunchAsync -> UI -> Service callback if changed)
        // ===============================

        /// <summary>
        /// Opens the logging options for the selected item.
        /// </summary>
        public ContextMenuActionResult ManageLogging(object selectedItem, ContextMenuActionContext context)
        {
            try
            {
                switch (selectedItem)
                {
                    // Container nodes go to the logging-options helpers with
                    // context.UseProgramDataForLogging. Product and configuration nodes reuse the
                    // command-line editing path, opened at the Logging section. Each helper's
                    // result is returned unchanged.
                    case AllVendors allVendors:
                        return ManageLoggingOptionsForAllVendors(allVendors, context.UseProgramDataForLogging, context);
                    case Vendor vendor:
                        return ManageLoggingOptionsForVendor(vendor, context.UseProgramDataForLogging, context);
                    case Product product:
                        return ModifyCommandLine(product, context, CommandLineDialogSection.Logging);
                    case ProductConfigurationSelection config:
                        return ModifyCommandLineForConfiguration(config, context, CommandLineDialogSection.Logging);
                    default:
                        return ContextMenuActionResult.Cancelled();
                }
            }
            catch (Exception ex)
            {
                _messageDialogService.ShowError($"Error managing logging options: {ex.Message}", "Error");
                return ContextMenuActionResult.Failed(ex.Message);
            }
        }

        /// <summary>
        /// Opens the dialog for managing Intune categories for the selected item and all its descendants.
        /// </summary>
        public ContextMenuActionResult ManageIntuneCategories(object selectedItem, ContextMenuActionContext context)
        {
            try
            {
                // Pure dispatch: each helper's result, including Cancelled or SuccessNoChanges, is
                // passed through as-is, and the catch only handles exceptions the helpers let
                // escape.
                switch (selectedItem)
                {
                    case AllVendors allVendors:
                        return ManageIntuneCategoriesForAllVendors(allVendors, context);

                    case Vendor vendor:
                        return ManageIntuneCategoriesForVendor(vendor, context);

                    case Product product:
                        return ManageIntuneCategoriesForProduct(product, context);

                    case ProductConfigurationSelection config:
                        return ManageIntuneCategoriesForConfiguration(config, context);

                    default:
                        return ContextMenuActionResult.Cancelled();
                }
            }
            catch (Exception ex)
            {
                _messageDialogService.ShowError($"Error managing Intune categories: {ex.Message}", "Error");
                return ContextMenuActionResult.Failed(ex.Message);
            }
        }

        /// <summary>
        /// Opens the Intune App ESP settings for the selected item.
        /// </summary>
        public ContextMenuActionResult ManageIntuneAppEsp(object selectedItem, ContextMenuActionContext context)
        {
            try
            {
                // Same four-way dispatch as the category and role-scope-tag actions; only the
                // helper called differs.
                switch (selectedItem)
                {
                    case AllVendors allVendors:
                        return ManageIntuneAppEspForAllVendors(allVendors, context);

                    case Vendor vendor:
                        return ManageIntuneAppEspForVendor(vendor, context);

                    case Product product:
                        return ManageIntuneAppEspForProduct(product, context);

                    case ProductConfigurationSelection config:
                        return ManageIntuneAppEspForConfiguration(config, context);

                    default:
                        return ContextMenuActionResult.Cancelled();
                }
            }
            catch (Exception ex)
            {
                _messageDialogService.ShowError($"Error managing Intune app ESP: {ex.Message}", "Error");
                return ContextMenuActionResult.Failed(ex.Message);
            }
        }

        /// <summary>
        /// Opens the Intune App Role Scope Tags for the selected item.
        /// </summary>
        public ContextMenuActionResult ManageIntuneAppRoleScopeTag(object selectedItem, ContextMenuActionContext context)
        {
            try
            {
                switch (selectedItem)
                {
                    case AllVendors allVendors:
                        return ManageIntuneAppRoleScopeTagForAllVendors(allVendors, context);

                    case Vendor vendor:
                        return ManageIntuneAppRoleScopeTagForVendor(vendor, context);

                    case Product product:
                        return ManageIntuneAppRoleScopeTagForProduct(product, context);

                    case ProductConfigurationSelection config:
                        return ManageIntuneAppRoleScopeTagForConfiguration(config, context);

                    default:
                        return ContextMenuActionResult.Cancelled();
                }
            }
            catch (Exception ex)
            {
                _messageDialogService.ShowError($"Error managing Intune app role scope tags: {ex.Message}", "Error");
                return ContextMenuActionResult.Failed(ex.Message);
            }
        }

        /// <summary>
        /// Opens the Intune naming convention for the selected item.
        /// </summary>
        public ContextMenuActionResult ManageIntuneNamingConvention(object selectedItem, ContextMenuActionContext context)
        {
            try
            {
                // Naming conventions are editable at all four levels here, unlike the WSUS variant
                // below, which rejects container nodes.
                switch (selectedItem)
                {
                    case AllVendors allVendors:
                        return ManageIntuneNamingConventionForAllVendors(allVendors, context);

                    case Vendor vendor:
                        return ManageIntuneNamingConventionForVendor(vendor, context);

                    case Product product:
                        return ManageIntuneNamingConventionForProduct(product, context);

                    case ProductConfigurationSelection config:
                        return ManageIntuneNamingConventionForConfiguration(config, context);

                    default:
                        return ContextMenuActionResult.Cancelled();
                }
            }
            catch (Exception ex)
            {
                _messageDialogService.ShowError($"Error managing naming convention: {ex.Message}", "Error");
                return ContextMenuActionResult.Failed(ex.Message);
            }
        }

        /// <summary>
        /// Opens the WSUS naming convention for the selected item.
        /// Only applies to Product or ProductConfigurationSelection.
        /// </summary>
        public ContextMenuActionResult ManageWsusNamingConvention(object selectedItem, ContextMenuActionContext context)
        {
            try
            {
                // AllVendors and Vendor selections hit default and return Cancelled, so WSUS
                // naming applies only to a single product or configuration.
                switch (selectedItem)
                {
                    case Product product:
                        return ManageWsusNamingConventionForProduct(product, context);

                    case ProductConfigurationSelection config:
                        return ManageWsusNamingConventionForConfiguration(config, context);

                    default:
                        return ContextMenuActionResult.Cancelled();
                }
            }
            catch (Exception ex)
            {
                _messageDialogService.ShowError($"Error managing naming convention: {ex.Message}", "Error");
                return ContextMenuActionResult.Failed(ex.Message);
            }
        }

        /// <summary>
        /// Opens the assignments dialog for Intune publishing or WSUS approvals, depending on the product type.
        /// </summary>
        public async Task<ContextMenuActionResult> ManageIntuneAssignments(
            object selectedItem,
            ContextMenuActionContext context)
        {
            // Checked before the try, so a missing tenant yields Cancelled silently, with no error
            // dialog.
            if (context.CurrentTenant == null)
                return ContextMenuActionResult.Cancelled();

            try
            {
                // Computed once from context.ProductType and handed to whichever helper runs, so
                // every level decides its behaviour from the same flag.
                var isIntuneUpdate = IntuneProductTypeHelper.IsIntuneUpdate(context.ProductType);

                switch (selectedItem)
                {
                    // Each helper is awaited inside the try, so exceptions raised by the
                    // asynchronous work are caught here and reported; returning the task without
                    // awaiting it would let those faults bypass this catch.
                    case AllVendors allVendors:
                        return await ManageAssignmentsForAllVendors(allVendors, context, isIntuneUpdate);

                    case Vendor vendor:
                        return await ManageAssignmentsForVendor(vendor, context, isIntuneUpdate);

                    case Product product:
                        return await ManageAssignmentsForProduct(product, context, isIntuneUpdate);

                    case ProductConfigurationSelection config:
                        return await ManageAssignmentsForConfiguration(config, context, isIntuneUpdate);

                    default:
                        return ContextMenuActionResult.Cancelled();
                }
            }
            catch (Exception ex)
            {
                _messageDialogService.ShowError($"Error managing assignments: {ex.Message}", "Error");
                return ContextMenuActionResult.Failed(ex.Message);
            }
        }

        /// <summary>
        /// Opens the application requirements dialog.
        /// </summary>
        public ContextMenuActionResult SetApplicationRequirements(Product product, ContextMenuActionContext context)
        {
            try
            {
                // Clone original to detect changes
                var originalArchitectures = product.ApplicableArchitectures?.Clone();

                var dialog = _subFormFactory.CreateApplicableArchitectureView(product, context.SupportedProductTarget);
                var result = dialog.ShowDialog();

                // ShowDialog returns bool?, so only an explicit true counts as confirmation; false
                // and null both lead to Cancelled.
                if (result == true)
                {
                    // Check if application architectures actually changed
                    var hasChanges = !AreApplicableArchitecturesEqual(originalArchitectures, product.ApplicableArchitectures);
                    return hasChanges ? ContextMenuActionResult.SuccessWithChanges() : ContextMenuActionResult.SuccessNoChanges();
                }

                return ContextMenuActionResult.Cancelled();
            }
            catch (Exception ex)
            {
                _messageDialogService.ShowError($"Error setting application requirements: {ex.Message}", "Error");
                return ContextMenuActionResult.Failed(ex.Message);
            }
        }

        /// <summary>
        /// Manages naming convention and Intune app publishing properties (display name, description, icon).
        /// Description and icon are only available for Win32 app targets.
        /// Non-Win32 app targets only get the naming convention field.
        /// </summary>
        public ContextMenuActionResult ManageCustomIntuneAppProperties(Product product, ContextMenuActionContext context)
        {
            try
            {
                // The resolved object supplies the current naming convention that seeds either
                // dialog.
                var rco = ResolveProductRco(product, context);

                // Only the IntuneApps target counts as Win32 here; every other target gets the
                // naming-convention-only dialog.
                var isWin32Target = context.SupportedProductTarget ==
                                    SupportedProductTarget.IntuneApps;

                // The Win32 view receives the current custom description and icon, the default
                // description, the product type, and the product id as a string (null when
                // ProductId is null). Building it indexes DisplayInfoCollection[0], so a product
                // with no display info throws, and the catch reports the error.
                var valueDialog = !isWin32Target
                    ? _subFormFactory.CreateNamingConventionView(
                        product.Name,
                        rco.IntuneNamingConvention,
                        requireAtLeastOneToken: false)
                    : _subFormFactory.CreateIntuneCustomAppPropertiesView(
                        rco.IntuneNamingConvention,
                        product.DisplayInfoCollection[0].CustomLocalizedDescription,
                        product.DisplayInfoCollection[0].CustomLocalizedIcon,
                        product.DisplayInfoCollection[0].Description,
                        context.ProductType,
                        product.ProductId?.ToString());

                var dialog = valueDialog;
                var result = dialog.ShowDialog();

                if (result == true)
                {
                    // The DataContext is cast to CustomAppPropertiesViewModel whichever dialog was
                    // built, so both views must expose that type; any other type throws
                    // InvalidCastException, which is reported as a failure.
                    var viewModel = (ViewModel.CustomAppPropertiesViewModel)dialog.DataContext;

                    // Null or whitespace-only input becomes an empty string; anything else is
                    // trimmed, so "  My App  " is stored as "My App".
                    var namingConvention = string.IsNullOrWhiteSpace(viewModel.NamingConvention)
                        ? string.Empty
                        : viewModel.NamingConvention.Trim();

                    // Written through the overlay and then assigned directly on
                    // product.RightClickOptions, so both the overlay and the in-memory product
                    // hold the same value.
                    WriteProductOverlay(product, context, r => r.IntuneNamingConvention = namingConvention);

                    // Ensure object reference is updated in memory so Core detects the change
                    product.RightClickOptions.IntuneNamingConvention = namingConvention;

                    // Display info fields share DisplayInfoCollection[0] across both levels
                    if (isWin32Target)
                    {
                        // Description and icon are normalised the same way as the naming
                        // convention, but only for the Win32 target; for other targets they keep
                        // their previous values.
                        product.DisplayInfoCollection[0].CustomLocalizedDescription =
                            string.IsNullOrWhiteSpace(viewModel.CustomDescription)
                                ? string.Empty
                                : viewModel.CustomDescription.Trim();
                        product.DisplayInfoCollection[0].CustomLocalizedIcon =
                            string.IsNullOrWhiteSpace(viewModel.CustomIconPath)
                                ? string.Empty
                                : viewModel.CustomIconPath.Trim();
                    }

                    // Returned after any confirmed dialog, even when the user changed nothing.
                    return ContextMenuActionResult.SuccessWithChanges();
                }

                return ContextMenuActionResult.Cancelled();
            }
            catch (Exception ex)
            {
                _messageDialogService.ShowError($"Error managing custom Intune app properties: {ex.Message}", "Error");
                return ContextMenuActionResult.Failed(ex.Message);
            }
        }

        /// <summary>
        /// Manages naming convention and Intune app publishing properties for a specific configuration only.
        /// </summary>
        private ContextMenuActionResult ManageCustomIntuneAppPropertiesForConfiguration(
            ProductConfigurationSelection selection,
            ContextMenuActionContext context)
        {
            try
            {
                // Same flow as the product version, except the naming convention goes to the
                // configuration overlay and to config.RightClickOptions. Description and icon are
                // still written to product.DisplayInfoCollection[0], so editing them from one
                // configuration changes them for the product and all its configurations.
                var product = selection.Product;
                var config = selection.Configuration;

                // Resolve the configuration RCO path
                var rco = ResolveConfigurationRco(product, config, context);

                var isWin32Target = context.SupportedProductTarget ==
                                    SupportedProductTarget.IntuneApps;

                // The naming-only dialog is given config.Name instead of product.Name; the Win32
                // view is built from the same product data as at product level.
                var valueDialog = !isWin32Target
                    ? _subFormFactory.CreateNamingConventionView(
                        config.Name,
                        rco.IntuneNamingConvention,
                        requireAtLeastOneToken: false)
                    : _subFormFactory.CreateIntuneCustomAppPropertiesView(
                        rco.IntuneNamingConvention,
                        product.DisplayInfoCollection[0].CustomLocalizedDescription,
                        product.DisplayInfoCollection[0].CustomLocalizedIcon,
                        product.DisplayInfoCollection[0].Description,
                        context.ProductType,
                        product.ProductId?.ToString());

                var dialog = valueDialog;
                var result = dialog.ShowDialog();

                if (result == true)
                {
                    var viewModel = (ViewModel.CustomAppPropertiesViewModel)dialog.DataContext;

                    var namingConvention = string.IsNullOrWhiteSpace(viewModel.NamingConvention)
                        ? string.Empty
                        : viewModel.NamingConvention.Trim();

                    WriteConfigurationOverlay(product, config, context, r => r.IntuneNamingConvention = namingConvention);

                    // Ensure object reference is updated in memory so Core detects the change
                    config.RightClickOptions.IntuneNamingConvention = namingConvention;

                    // Display info fields share DisplayInfoCollection[0] across both levels
                    if (isWin32Target)
                    {
                        product.DisplayInfoCollection[0].CustomLocalizedDescription =
                            string.IsNullOrWhiteSpace(viewModel.CustomDescription)
                                ? string.Empty
                                : viewModel.CustomDescription.Trim();
                        product.DisplayInfoCollection[0].CustomLocalizedIcon =
                            string.IsNullOrWhiteSpace(viewModel.CustomIconPath)
                                ? string.Empty
                                : viewModel.CustomIconPath.Trim();
                    }

                    return ContextMenuActionResult.SuccessWithChanges();
                }

                return ContextMenuActionResult.Cancelled();
            }
            catch (Exception ex)
            {
                _messageDialogService.ShowError($"Error managing custom Intune app properties: {ex.Message}", "Error");
                return ContextMenuActionResult.Failed(ex.Message);
            }
        }

        /// <summary>
        /// Opens the Win32 publishing options override dialog for a product.
        /// Starts from the existing override, or from the tenant's publishing settings when none exists.
        /// </summary>
        public ContextMenuActionResult OverrideWin32Options(Product product, ContextMenuActionContext context)
        {
            // Returns early because the dialog is seeded from the tenant's PublishingSettings,
            // which cannot be read without a tenant.
            if (context.CurrentTenant == null)
                return ContextMenuActionResult.Cancelled();

            try
            {
                var rco = ResolveProductRco(product, context);

                // With no override, a clone of the tenant settings is edited, so the dialog never
                // works on the tenant object. With an existing override, that object itself is
                // passed to the dialog. The cast assumes PublishingSettings is a
                // Model<PublishingOptions>; otherwise InvalidCastException is reported by the
                // catch.
                var publishingOptions = rco.PublishingOptionsOverride == null
                    ? ((Model<PublishingOptions>)context.CurrentTenant.PublishingSettings).Clone()
                    : rco.PublishingOptionsOverride;

                // The last argument is a second, separate clone of the tenant settings. It gives
                // the dialog a reference copy that is distinct from the object being edited.
                var dialog = _subFormFactory.CreateIntuneAppOptionsView(
                    product.Name,
                    context.SupportedProductTarget,
                    publishingOptions,
                    ((Model<PublishingOptions>)context.CurrentTenant.PublishingSettings).Clone());

                var result = dialog.ShowDialog();

                if (result == true)
                {
                    var viewModel = (ViewModel.Intune.IntuneAppOptionsViewModel)dialog.DataContext;
                    // When the view model reports no customisation, null is written and clears any
                    // override at this level; otherwise the edited options object becomes the
                    // override.
                    var overrideValue = viewModel.IsCustomized ? publishingOptions : null;

                    WriteProductOverlay(product, context, r => r.PublishingOptionsOverride = overrideValue);
                    return ContextMenuActionResult.SuccessWithChanges();
                }

                return ContextMenuActionResult.Cancelled();
            }
            catch (Exception ex)
            {
                _messageDialogService.ShowError($"Error overriding Win32 options: {ex.Message}", "Override Error");
                return ContextMenuActionResult.Failed(ex.Message);
            }
        }

        /// <summary>
        /// Opens the Win32 publishing options override dialog for a specific configuration only.
        /// </summary>
        private ContextMenuActionResult OverrideWin32OptionsForConfiguration(
            ProductConfigurationSelection selection,
            ContextMenuActionContext context)
        {
            if (context.CurrentTenant == null)
                return ContextMenuActionResult.Cancelled();

            try
            {
                // Mirrors OverrideWin32Options, but resolves and writes the configuration-level
                // overlay. The dialog still receives product.Name.
                var product = selection.Product;
                var config = selection.Configuration;

                // Resolve the configuration RCO path
                var rco = ResolveConfigurationRco(product, config, context);

                var publishingOptions = rco.PublishingOptionsOverride == null
                    ? ((Model<PublishingOptions>)context.CurrentTenant.PublishingSettings).Clone()
                    : rco.PublishingOptionsOverride;

                var dialog = _subFormFactory.CreateIntuneAppOptionsView(
                    product.Name,
                    context.SupportedProductTarget,
                    publishingOptions,
                    ((Model<PublishingOptions>)context.CurrentTenant.PublishingSettings).Clone());

                var result = dialog.ShowDialog();

                if (result == true)
                {
                    var viewModel = (ViewModel.Intune.IntuneAppOptionsViewModel)dialog.DataContext;
                    var overrideValue = viewModel.IsCustomized ? publishingOptions : null;

                    WriteConfigurationOverlay(product, config, context, r => r.PublishingOptionsOverride = overrideValue);
                    return ContextMenuActionResult.SuccessWithChanges();
                }

                return ContextMenuActionResult.Cancelled();
            }
            catch (Exception ex)
            {
                _messageDialogService.ShowError($"Error overriding Win32 options: {ex.Message}", "Override Error");
                return ContextMenuActionResult.Failed(ex.Message);
            }
        }

        /// <summary>
        /// Manages dynamic assignments for Intune enrollment.
        /// </summary>
        public ContextMenuActionResult ManageIntuneDynamicAssignments(ContextMenuActionContext context)
        {
            if (context.CurrentTenant == null)
                return ContextMenuActionResult.Cancelled();

            try
            {
                // The dialog receives the whole tenant. This method writes nothing itself and only
                // maps a true dialog result to SuccessWithChanges.
                var view = _subFormFactory.CreateIntuneDynamicAssignmentView(
                    context.CurrentTenant);

                var result = view.ShowDialog();

                return result == true
                    ? ContextMenuActionResult.SuccessWithChanges()
                    : ContextMenuActionResult.Cancelled();
            }
            catch (Exception ex)
            {
                _messageDialogService.ShowError($"Error managing dynamic assignments: {ex.Message}", "Error");
                return ContextMenuActionResult.Failed(ex.Message);
            }
        }

        // ===============================
        // Complex Actions with Hierarchical Handling
        // ===============================

        /// <summary>
        /// Opens the Win32 publishing options override dialog for a vendor and applies
        /// the result to the vendor and all its products.
        /// </summary>
        private ContextMenuActionResult OverrideWin32OptionsForVendor(
            Vendor vendor,
            ContextMenuActionContext context)
        {
            // Cancels before the try for the same reason as the product version: the dialog needs
            // the tenant's publishing settings.
            if (context.CurrentTenant == null)
                return ContextMenuActionResult.Cancelled();

            try
            {
                var rco = ResolveVendorRco(vendor, context);

                var publishingOptions = rco.PublishingOptionsOverride == null
                    ? ((Model<PublishingOptions>)context.CurrentTenant.PublishingSettings).Clone()
                    : rco.PublishingOptionsOverride;

                var dialog = _subFormFactory.CreateIntuneAppOptionsView(
                    vendor.Name,
                    context.SupportedProductTarget,
                    publishingOptions,
                    ((Model<PublishingOptions>)context.CurrentTenant.PublishingSettings).Clone());

                var result = dialog.ShowDialog();

                // Inverted guard: any result other than an explicit true ends the action before
                // the view model is read.
                if (result != true)
                    return ContextMenuActionResult.Cancelled();

                var viewModel = (ViewModel.Intune.IntuneAppOptionsViewModel)dialog.DataContext;

                if (viewModel.IsCustomized)
                {
                    // The vendor overlay takes the edited object itself, and the loop gives each
                    // product a fresh clone. For a vendor with 3 products, that makes 4 distinct
                    // instances, so editing one product's override later does not affect the
                    // vendor or the other products. Configurations are not visited.
                    WriteVendorOverlay(vendor, context, r => r.PublishingOptionsOverride = publishingOptions);
                    foreach (var product in vendor.Products)
                    {
                        // Each product gets its own copy of the override
                        var productOverride = ((Model<PublishingOptions>)publishingOptions).Clone();
                        WriteProductOverlay(product, context, r => r.PublishingOptionsOverride = productOverride);
                    }
                }
                else
                {
                    // When not customised, null is written to the vendor and to every product,
                    // which also removes product-specific overrides set earlier.
                    WriteVendorOverlay(vendor, context, r => r.PublishingOptionsOverride = null);
                    foreach (var product in vendor.Products)
                    {
                        WriteProductOverlay(product, context, r => r.PublishingOptionsOverride = null);
                    }
                }

                // Reached on both branches, so any confirmed dialog reports SuccessWithChanges,
                // even if every value was already null.
                return ContextMenuActionResult.SuccessWithChanges();
            }
            catch (Exception ex)
            {
                _messageDialogService.ShowError($"Error overriding Win32 options for vendor: {ex.Message}", "Override Error");
                return ContextMenuActionResult.Failed(ex.Message);
            }
        }
    }
}
