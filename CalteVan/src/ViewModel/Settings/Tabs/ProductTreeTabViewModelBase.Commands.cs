using AlroRex.Events;
using AlroRex.Services.Interfaces;
using static PelbeFen.Enums;
using TordeNia;
using TordeNia.Intune;
using CalteVan.DI;
using CalteVan.Services;
using CalteVan.View;
using CalteVan.Wrapper;
using velveren.Logger.Extensions;
using System;
using System.Collections.Concurrent;
using System.Collections.Generic;
using System.ComponentModel;
using System.Linq;
using System.Runtime.CompilerServices;
using System.Windows;

namespace CalteVan.ViewModel.Settings.Tabs
{
    /// <summary>
    /// Reusable ViewModel base class for product tree tabs (custom apps, third-party apps, OS updates, etc.)
    /// </summary>
    public abstract partial class ProductTreeTabViewModelBase : ViewModelBase
    {
        private static readonly HashSet<Guid> _pendingTenantIds = new();

        #region Command Handlers

        /// <summary>
        /// Shared copy products handler with options including custom options
        /// Shows a destination picker dialog to let the user select where to copy products to
        /// </summary>
        protected virtual void OnCopyProducts()
        {
            try
            {
                // May return null; then both source flags stay false and the tab's own Vendors are
                // used as the source.
                var currentTree = GetCurrentTree();

                // Determine whether this is a custom product tab as opposed to generic catalog products.
                var isCustomSource = currentTree != null && IsCustomProductType(currentTree.ProductType);

                // Determine whether this is a WinGet product tab (installable external apps)
                var isWinGetSource = currentTree != null && IsWinGetProductType(currentTree.ProductType);

                // Always use the current tab's vendors as the authoritative source of selected products.
                List<Vendor> sourceVendors = isCustomSource || isWinGetSource
                    ? currentTree.Vendors ?? new List<Vendor>()
                    : Vendors ?? new List<Vendor>();

                // Get selected products filtered to installable products only (Install or Update and Install capability)
                var selectedProducts = _productCopyService.GetSelectedInstallableProducts(sourceVendors);

                // Empty result has two causes: nothing is enabled at all, or everything enabled
                // lacks install capability. The message tells them apart by checking Enabled on
                // any product.
                if (selectedProducts.Count == 0)
                {
                    // Check if there are selected products that are just not installable
                    var hasAnyEnabled = sourceVendors.Any(v => v.Products.Any(p => p.Enabled));
                    var message = hasAnyEnabled
                        ? "The selected products are not installable and cannot be copied. Only products with Install or Update and Install capability can be copied to other tabs."
                        : "No products are selected. Please select at least one product before copying.";
                    var title = hasAnyEnabled ? "No Installable Products" : "No Products Selected";

                    MessageDialogService.ShowWarning(message, title);
                    return;
                }

                // First dialog: Ask about custom options copy
                var copyOptionsResult = MessageDialogService.ShowQuestion(
                    "Do you want to copy customized settings (right-click options) for the selected products?\n\n" +
                    "Yes: Copy both product selections and their custom settings\n" +
                    "No: Copy only product selections, use default settings\n" +
                    "Cancel: Abort the copy operation\n\n" +
                    "Note: Some settings may not be copied if they are not applicable to the target platform " +
                    "(e.g. Intune assignments, ESP associations, or platform-specific options).",
                    "Copy Custom Options?",
                    MessageDialogButton.YesNoCancel);

                // If user cancels, abort the operation
                if (copyOptionsResult == MessageDialogResult.Cancel)
                {
                    _uiLogger?.LogInformation("Copy Products: Cancelled by user");
                    return;
                }

                // Only include custom options if user selected Yes
                var copyCustomOptions = copyOptionsResult == MessageDialogResult.Yes;

                // Build the list of available destination tabs (excluding only the current one)
                var destinationItems = BuildDestinationPickerItems(isCustomSource, isWinGetSource);

                // Reached when every platform for this source kind is either disabled or is the
                // current tab; the message names the source kind so the user knows which feature
                // to enable.
                if (destinationItems.Count == 0)
                {
                    var errorMessage = isWinGetSource
                        ? "No external apps destination tabs are available for copying external apps. " +
                          "Ensure at least one other platform (ConfigMgr, Intune) has external apps enabled."
                        : isCustomSource
                            ? "No custom destination tabs are available for copying custom products. " +
                              "Ensure at least one other platform (ConfigMgr, Intune) has custom products enabled."
                            : "No destination tabs are available for copying products.";

                    MessageDialogService.ShowWarning(errorMessage, "No Destinations Available");
                    _uiLogger?.LogWarning("Copy Products: No valid destination tabs available");
                    return;
                }

                // Show the destination picker dialog
                var destinationPickerViewModel = new CopyProductsDestinationPickerViewModel(destinationItems);
                var destinationPickerView = _subFormFactory.CreateCopyProductsDestinationPickerView(destinationPickerViewModel);
                // ShowDialog returns bool?; null (window closed) and false are both treated as
                // cancel.
                var dialogResult = destinationPickerView.ShowDialog();

                if (dialogResult != true)
                {
                    _uiLogger?.LogInformation("Copy Products: Destination picker cancelled");
                    return;
                }

                // Get the selected destinations
                var selectedDestinations = destinationItems.Where(d => d.IsSelected).ToList();

                // The picker can be confirmed with nothing ticked, so this check is needed after a
                // true dialog result.
                if (selectedDestinations.Count == 0)
                {
                    MessageDialogService.ShowWarning(
                        "No destination was selected. Please select at least one destination tab.",
                        "No Destination Selected");
                    return;
                }

                // Determine source product type for custom options resolution
                // For WinGet source tabs, the actual product tree ProductType may be BaseAppService
                // (WinGet is a sub-tab within CustomProductsTabViewModel), so we use the tree's
                // actual ProductType when the source is a custom or WinGet tab.
                var sourceProductType = isCustomSource || isWinGetSource
                    ? currentTree.ProductType
                    : PrimaryProductType;

                // Store original custom options before copying to prevent modification
                var originalCustomOptions = new Dictionary<Product, RightClickOptions>();

                if (copyCustomOptions)
                {
                    // Tenant is read once for all products so every source product resolves
                    // against the same tenant even if the selection changes while the loop runs.
                    var sourceTenantIdForResolution = GetCurrentTenant()?.Id;
                    foreach (var sourceProduct in selectedProducts)
                    {
                        // Products without a ProductId cannot be resolved, so they are copied with
                        // whatever RightClickOptions they currently hold.
                        if (!sourceProduct.ProductId.HasValue)
                            continue;

                        // A product whose owning vendor cannot be found in sourceVendors is
                        // skipped and its options are neither resolved nor restored, but it is
                        // still copied.
                        string sourceVendorName = null;
                        Guid? sourceVendorId = null;
                        foreach (var vendor in sourceVendors)
                        {
                            if (vendor.Products.Contains(sourceProduct))
                            {
                                sourceVendorName = vendor.Name;
                                sourceVendorId = vendor.VendorId;
                                break;
                            }
                        }

                        if (sourceVendorName == null)
                            continue;

                        // Store original custom options before modification
                        originalCustomOptions[sourceProduct] = sourceProduct.RightClickOptions;

                        // Capture in-memory fallbacks BEFORE the store-first read overwrites
                        // RightClickOptions, so displayed/edited values survive when the
                        // resolver returns empty strings for them.
                        var inMemoryCustomName = sourceProduct.RightClickOptions.CustomName;
                        // The resolver replaces the whole RightClickOptions object, so both
                        // fallbacks must be read from the old instance now; afterwards only the
                        // resolved values remain reachable.
                        var inMemoryIntuneNaming = sourceProduct.RightClickOptions.IntuneNamingConvention;

                        // Unified store-first resolve for the source product type and tenant,
                        // written into sourceProduct.RightClickOptions in place.
                        sourceProduct.RightClickOptions = _rcoResolver.ResolveForProduct(
                            sourceProductType,
                            sourceTenantIdForResolution,
                            sourceProduct.ProductId.Value,
                            sourceVendorName,
                            sourceProduct.McpDefaultEnabled,
                            sourceVendorId);

                        // Only empty resolved values are replaced; a non-empty value from the
                        // store wins over the in-memory one.
                        if (string.IsNullOrEmpty(sourceProduct.RightClickOptions.CustomName)
                            && !string.IsNullOrEmpty(inMemoryCustomName))
                        {
                            sourceProduct.RightClickOptions.CustomName = inMemoryCustomName;
                            _uiLogger?.LogDebug(
                                $"[CopyProducts] Fell back to in-memory CustomName='{inMemoryCustomName}' for '{sourceProduct.Name}' (resolver returned empty)");
                        }

                        if (string.IsNullOrEmpty(sourceProduct.RightClickOptions.IntuneNamingConvention)
                            && !string.IsNullOrEmpty(inMemoryIntuneNaming))
                        {
                            sourceProduct.RightClickOptions.IntuneNamingConvention = inMemoryIntuneNaming;
                            _uiLogger?.LogDebug(
                                $"[CopyProducts] Fell back to in-memory IntuneNamingConvention='{inMemoryIntuneNaming}' for '{sourceProduct.Name}' (resolver returned empty)");
                        }

                        _uiLogger?.LogDebug(
                            $"[CopyProducts] Resolved source RCO for '{sourceProduct.Name}': CustomName='{sourceProduct.RightClickOptions.CustomName}', IntuneNamingConvention='{sourceProduct.RightClickOptions.IntuneNamingConvention}'");
                    }
                }

                // This call is not null-conditional, unlike the other logger calls in this method,
                // so a null _uiLogger throws here and is reported through the catch block.
                _uiLogger.LogInformation($"Copy Products: About to publish events for {selectedDestinations.Count} destination(s)");

                // Publish a copy event for each selected destination
                // The listeners will filter events based on their own supported product types and tenant ID at the platform level
                var packageSource = isWinGetSource
                    ? PackageSource.WinGet
                    : isCustomSource
                        ? PackageSource.Customer
                        : PackageSource.VELVEREN;

                // Read again rather than reusing sourceTenantIdForResolution because that one is
                // only set when custom options are copied.
                var sourceTenantId = GetCurrentTenant()?.Id;

                foreach (var destination in selectedDestinations)
                {
                    _uiLogger?.LogInformation($"Copy Products: Creating event for destination: {destination.Name} ({destination.ProductType})");

                    // All events share the same selectedProducts list instance; a listener that
                    // alters the list or its products affects the events still to be published.
                    var copyEvent = new CopyProductsEvent
                    {
                        SourceProductType = sourceProductType,
                        TargetProductType = destination.ProductType,
                        Products = selectedProducts,
                        CopyCustomOptions = copyCustomOptions,
                        SourcePackageSource = packageSource,
                        TargetPackageSource = IsWinGetProductType(destination.ProductType)
                            ? PackageSource.WinGet
                            : IsCustomProductType(destination.ProductType)
                                ? PackageSource.Customer
                                : PackageSource.VELVEREN,
                        SourceTenantId = sourceTenantId
                    };

                    _uiLogger?.LogInformation($"Copy Products: Publishing event - Source: {copyEvent.SourceProductType}, Target: {copyEvent.TargetProductType}, Products: {copyEvent.Products.Count}, CopyOptions: {copyEvent.CopyCustomOptions}");
                    EventAggregator.Publish(copyEvent);
                    _uiLogger?.LogInformation($"Copy Products: Event published successfully for {destination.ProductType}");
                }

                _uiLogger?.LogInformation($"Copy Products: Events published for {selectedDestinations.Count} destination(s)");

                // Restore original custom options to prevent modification of source settings
                foreach (var kvp in originalCustomOptions)
                {
                    // Puts back the exact object each product had before resolution; events were
                    // already published with the same product instances, so listeners that read
                    // RightClickOptions after this point see the original options, not the
                    // resolved ones.
                    kvp.Key.RightClickOptions = kvp.Value;
                }
            }
            catch (Exception ex)
            {
                // Any failure, including one in the resolve loop, lands here before the restore
                // loop runs, so source products can keep their resolved RightClickOptions after an
                // error.
                _uiLogger?.LogError($"Error during Copy Products operation: {ex.Message}", ex);
                MessageDialogService.ShowError(
                    $"An error occurred while copying products: {ex.Message}",
                    "Copy Products Error");
            }
        }



        /// <summary>
        /// Determines the appropriate navigation target based on whether the platform is configured.
        /// If the platform is not configured, returns the target for the SupportedProductTarget property.
        /// If it is configured but cloud is not, returns the Publishing tab; otherwise the platform's own target.
        /// </summary>
        /// <param name="isPlatformConfigured">Whether the platform for this tab is configured</param>
        /// <returns>The navigation target</returns>
        protected NavigateToSettingsTabEvent.TargetTab GetNavigationTarget(bool isPlatformConfigured)
        {
            // If not platform-configured, use the default target from this tab
            if (!isPlatformConfigured)
            {

                // Unconfigured platforms go straight to their own settings page;
                // unknown values fall back to ConfigMgr.
                return SupportedProductTarget switch
                {
                    SupportedProductTarget.SCCM => NavigateToSettingsTabEvent.TargetTab.ConfigMgr,
                    SupportedProductTarget.IntuneApps => NavigateToSettingsTabEvent.TargetTab.IntuneApps,
                    SupportedProductTarget.IntuneUpdates => NavigateToSettingsTabEvent.TargetTab.IntuneUpdates,
                    SupportedProductTarget.WSUS => NavigateToSettingsTabEvent.TargetTab.Wsus,
                    _ => NavigateToSettingsTabEvent.TargetTab.ConfigMgr
                };
            }

            // Check if cloud is configured
            var isCloudConfigured = _coreSettingsService?.IsCloudConfigured() ?? false;

            // If platform is configured but cloud is not, navigate to Cloud
            if (!isCloudConfigured)
            {
                // Configured platform without cloud always lands on Cloud regardless of
                // SupportedProductTarget.
                return NavigateToSettingsTabEvent.TargetTab.Cloud;
            }

            // Platform is configured, navigate to the platform's own tab
            return SupportedProductTarget switch
            {
                SupportedProductTarget.SCCM => NavigateToSettingsTabEvent.TargetTab.ConfigMgr,
                SupportedProductTarget.IntuneApps => NavigateToSettingsTabEvent.TargetTab.IntuneApps,
                SupportedProductTarget.IntuneUpdates => NavigateToSettingsTabEvent.TargetTab.IntuneUpdates,
                SupportedProductTarget.WSUS => NavigateToSettingsTabEvent.TargetTab.Wsus,
                _ => NavigateToSettingsTabEvent.TargetTab.ConfigMgr
            };
        }

        /// <summary>
        /// Tab-specific: handles connection configuration navigation.
        /// Override in derived classes to implement navigation logic.
        /// </summary>
        protected virtual void OnConfigureConnection()
        {
            // Default does nothing but log; derived tabs override to navigate.
            _uiLogger?.LogInformation($"{TabTitle} tab: ConfigureConnection command executed (no navigation configured)");
        }

        #endregion

        #region Copy Products Operations - Helpers used by the base class

        /// <summary>
        /// Builds the list of destination tab items for the Copy Products picker dialog.
        /// Only shows tabs whose platform is enabled (ConfigMgr or Intune) and not the current source tab.
        /// </summary>
        /// <param name="isCustomSource">True when the source tab is a custom-product tab (CustomProductsTabViewModel).</param>
        /// <param name="isWinGetSource">True when the source tab is a WinGet-product tab - external, installable apps.</param>
        protected virtual List<CopyProductsDestinationItem> BuildDestinationPickerItems(
            bool isCustomSource = false,
            bool isWinGetSource = false)
        {
            var items = new List<CopyProductsDestinationItem>();
            var settings = _coreSettingsService.GetCoreSettings();
            // Falls back to the last known tenant when none is selected; currentTenant may be null
            // when neither is known or the id is not in settings.
            var currentTenantId = SelectedTenant?.Id ?? _lastKnownActiveTenantId;
            var currentTenant = currentTenantId.HasValue
                ? settings.IntuneTenants?.FirstOrDefault(t => t.Id == currentTenantId.Value)
                : null;

            if (isWinGetSource)
            {
                // WinGet sources copy to external apps destinations per platform
                if (!SupportedProductTypes.Contains(ProductType.ConfigMgrWinGetApp) && settings.EnableSccmApplications && !settings.DisableSccmFeature)
                {
                    items.Add(new CopyProductsDestinationItem
                    {
                        ProductType = ProductType.ConfigMgrWinGetApp,
                        Name = "External ConfigMgr Apps",
                        Description = "Copy external apps to the External ConfigMgr Apps tab",
                        IsEnabled = true
                    });
                }

                if (!SupportedProductTypes.Contains(ProductType.IntuneWinGetApp) && HasValidIntuneConfiguration())
                {
                    items.Add(new CopyProductsDestinationItem
                    {
                        ProductType = ProductType.IntuneWinGetApp,
                        Name = "External Intune Apps",
                        Description = "Copy external apps to the External Intune Apps tab",
                        IsEnabled = true
                    });
                }

                // Intune app and update destinations share the same Intune configuration check, so
                // both appear or both are hidden.
                if (!SupportedProductTypes.Contains(ProductType.IntuneWinGetUpdate) && HasValidIntuneConfiguration())
                {
                    items.Add(new CopyProductsDestinationItem
                    {
                        ProductType = ProductType.IntuneWinGetUpdate,
                        Name = "External Intune Updates",
                        Description = "Copy external apps to the External Intune Updates tab",
                        IsEnabled = true
                    });
                }
            }
            else if (isCustomSource)
            {
                // Custom product sources only support custom destinations
                if (!SupportedProductTypes.Contains(ProductType.ConfigMgrCustomApp)
                    && settings.EnableSccmApplications && !settings.DisableSccmFeature)
                {
                    items.Add(new CopyProductsDestinationItem
                    {
                        ProductType = ProductType.ConfigMgrCustomApp,
                        Name = "Custom ConfigMgr Apps",
                        Description = "Copy custom products to the Custom ConfigMgr Apps tab",
                        IsEnabled = true
                    });
                }

                if (!SupportedProductTypes.Contains(ProductType.IntuneCustomApp)
                    && HasValidIntuneConfiguration())
                {
                    items.Add(new CopyProductsDestinationItem
                    {
                        ProductType = ProductType.IntuneCustomApp,
                        Name = "Custom Intune Apps",
                        Description = "Copy custom products to the Custom Intune Apps tab",
                        IsEnabled = true
                    });
                }

                if (!SupportedProductTypes.Contains(ProductType.IntuneCustomUpdate)
                    && HasValidIntuneConfiguration())
                {
                    items.Add(new CopyProductsDestinationItem
                    {
                        ProductType = ProductType.IntuneCustomUpdate,
                        Name = "Custom Intune Updates",
                        Description = "Copy custom products to the Intune custom updates tab",
                        IsEnabled = true
                    });
                }
            }
            else
            {
                // Catalog sources (BaseApp, ConfigMgrApp, IntuneApp, IntuneUpdate, Wsus)
                if (!SupportedProductTypes.Contains(ProductType.ConfigMgrApp)
                    && settings.EnableSccmApplications && !settings.DisableSccmFeature)
                {
                    items.Add(new CopyProductsDestinationItem
                    {
                        ProductType = ProductType.ConfigMgrApp,
                        Name = "ConfigMgr Apps",
                        Description = "Copy products to the ConfigMgr Apps tab",
                        IsEnabled = true
                    });
                }

                if (!SupportedProductTypes.Contains(ProductType.IntuneApp) && HasValidIntuneConfiguration())
                {
                    items.Add(new CopyProductsDestinationItem
                    {
                        ProductType = ProductType.IntuneApp,
                        Name = "Intune Apps",
                        Description = "Copy products to the Intune Apps tab",
                        IsEnabled = true
                    });
                }

                if (!SupportedProductTypes.Contains(ProductType.IntuneUpdate) && HasValidIntuneConfiguration())
                {
                    items.Add(new CopyProductsDestinationItem
                    {
                        ProductType = ProductType.IntuneUpdate,
                        Name = "Intune Updates",
                        Description = "Copy products to Intune Updates tab",
                        IsEnabled = true
                    });
                }

                // WSUS is offered only to catalog sources; custom and WinGet sources never get a
                // WSUS destination.
                if (!SupportedProductTypes.Contains(ProductType.WsusUpdate) && settings.EnableWsusUpdates && !settings.DisableWsusFeature)
                {
                    items.Add(new CopyProductsDestinationItem
                    {
                        ProductType = ProductType.WsusUpdate,
                        Name = "WSUS Updates",
                        Description = "Copy products to WSUS Updates tab (metadata publishing only)",
                        IsEnabled = true
                    });
                }
            }

            return items;
        }

        #endregion
        #region Cleanup

        protected override void Dispose(bool disposing)
        {
            if (disposing)
            {
                // Cancel any pending tenant dropdown debounce
                if (_tenantChangeCts != null)
                {
                    _tenantChangeCts.Cancel();
                    _tenantChangeCts.Dispose();
                    _tenantChangeCts = null;
                }

                if (_contextMenuFactory != null)
                {
                    // Detaching from the factory event lets the factory no longer hold this
                    // instance alive.
                    _contextMenuFactory.ActionRequested -= OnContextMenuActionRequested;
                }

                foreach (var tree in _productTreeViewModels)
                {
                    // Null entries in the tree list are skipped rather than failing cleanup.
                    if (tree != null)
                    {
                        // Handlers are removed before disposing each tree so no change
                        // notification reaches this instance during teardown.
                        tree.PropertyChanged -= Tree_PropertyChanged;
                        UnsubscribeFromProductChanges(tree.BindingViewModel);
                        tree.Dispose();
                    }
                }

                // Collections are cleared only after every tree has been unsubscribed and
                // disposed.
                _productTreeViewModels.Clear();
                _subscribedBindingViewModels.Clear();
                _baselineEnabledProductIds.Clear();
            }

            // Base cleanup always runs, also when disposing is false.
            base.Dispose(disposing);
        }

        #endregion
    }
}
