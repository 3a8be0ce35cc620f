/*
 * Implements a settings tab's "copy products" flow. It gathers the selected installable products
 * from the source vendors, asks whether right-click options should travel with them, lets the user
 * pick destination tabs from a list built from core settings, and publishes one CopyProductsEvent
 * per chosen destination through the event aggregator. When options are copied, each product's
 * RightClickOptions is swapped for a resolver-derived snapshot before publishing and swapped back
 * after the last event. The file also maps platform and cloud configuration to a settings tab to
 * navigate to. On dispose it cancels tenant-change work, unhooks handlers and releases the product
 * trees.
 */
using CalteVan.Wrapper;
using CalteVan.ViewModel;
using AlroRex.Events;
using TordeNia;
using static PelbeFen.Enums;
using TordeNia.Intune;
using AlroRex.Services.Interfaces;
using System;
using System.Collections.Generic;
using System.ComponentModel;
using System.Linq;
using System.Windows;
using System.Windows.Input;
using System.Windows.Threading;
using velveren.Logger.Extensions;
using AlroRex.Services.ProductTree;

namespace CalteVan.ViewModel.Settings.Tabs
{
    /// <summary>
    /// Base ViewModel that provides the shared ProductTreeView infrastructure
    /// for the Settings tabs.
    /// </summary>
    public abstract partial class ProductTreeTabViewModelBase : ViewModelBase
    {
        /// <summary>
        /// Static, so one set is shared by all instances of every derived tab rather than held per
        /// tab; each Guid is stored at most once.
        /// </summary>
        private static readonly HashSet<Guid> _pendingTenantIds = new HashSet<Guid>();

        /// <summary>
        /// Copy selected products from the current tab to other tabs.
        /// </summary>
        protected virtual void OnCopyProducts()
        {
            // Any exception anywhere in the flow is logged and shown as an error dialog rather
            // than escaping to the command that invoked it.
            try
            {
                // Get the current product tree and vendors
                ProductTreeViewModel currentTree = GetCurrentTree();

                // Use source vendors instead of target vendors for collecting products
                bool isCustomProduct = currentTree != null && IsCustomProductType(currentTree.ProductType);
                // Both flags are false when there is no current tree, so the null tree never
                // reaches the currentTree.Vendors branch below.
                bool isWinGetProduct = currentTree != null && IsWinGetProductType(currentTree.ProductType);
                // Standard products are collected from the tab-level Vendors, while custom and
                // WinGet products come from the current tree's own vendors; a null list becomes
                // empty so the later Any and foreach calls still run.
                List<Vendor> sourceVendorsForCollection = (!isCustomProduct && !isWinGetProduct)
                    ? (Vendors ?? new List<Vendor>())
                    : (currentTree.Vendors ?? new List<Vendor>());

                // Collect selected installable standard products
                List<Product> selectedProducts = _productCopyService.GetSelectedInstallableProducts(sourceVendorsForCollection);

                // An empty result has two causes, and the message tells them apart. If any vendor
                // has an enabled product that the copy service filtered out, the user is told the
                // selection is not installable; if nothing is enabled at all, the user is told to
                // select something.
                if (selectedProducts.Count == 0)
                {
                    // Checks every vendor's Products without a null guard, so each vendor is
                    // expected to carry a non-null Products collection.
                    bool hasAnyEnabled = sourceVendorsForCollection.Any(v =>
                        v.Products.Any(p => p.Enabled));

                    string message = hasAnyEnabled
                        ? "The selected products are not installable and cannot be copied. " +
                          "Only products with Install or Update and Install capability can be copied to other tabs."
                        : "No products are selected. Please select at least one product before copying.";
                    string title = hasAnyEnabled
                        ? "No Installable Products"
                        : "No Products Selected";

                    // Returns before any question or picker dialog is shown, so nothing is
                    // published and no RightClickOptions are touched.
                    MessageDialogService.ShowWarning(message, title, MessageDialogButton.OK);
                    return;
                }

                // Ask user if they want to copy right-click options
                MessageDialogResult copyOptionsResult = MessageDialogService.ShowQuestion(
                    "Do you want to copy customized settings (right-click options) for the selected products?\n\n" +
                    "Yes: Copy both product selections and their custom settings\n" +
                    "No: Copy only product selections, use default settings\n" +
                    "Cancel: Abort the copy operation\n\n" +
                    "Note: Some settings may not be copied if they are not applicable to the target platform " +
                    "(e.g. Intune assignments, ESP associations, or platform-specific options).",
                    "Copy Custom Options?",
                    MessageDialogButton.YesNoCancel);

                // Cancel aborts the whole operation; only Yes turns on copying of custom options,
                // and No copies selections with default settings.
                if (copyOptionsResult == MessageDialogResult.Cancel)
                {
                    _uiLogger?.LogInformation("Copy Products: Cancelled by user");
                    return;
                }

                bool copyCustomOptions = copyOptionsResult == MessageDialogResult.Yes;

                // Build destination item list based on current platform
                List<CopyProductsDestinationItem> destinations = BuildDestinationPickerItems(isCustomProduct, isWinGetProduct);

                // The empty-destination message is chosen by source kind, with WinGet checked
                // before custom, which mirrors the branch order in BuildDestinationPickerItems.
                if (destinations.Count == 0)
                {
                    string emptyMessage = isWinGetProduct
                        ? "No external apps destination tabs are available for copying external apps. " +
                          "Ensure at least one other platform (ConfigMgr, Intune) has external apps enabled."
                        : isCustomProduct
                            ? "No custom destination tabs are available for copying custom products. " +
                              "Ensure at least one other platform (ConfigMgr, Intune) has custom products enabled."
                            : "No destination tabs are available for copying products.";
                    MessageDialogService.ShowWarning(
                        emptyMessage,
                        "No Destinations Available",
                        MessageDialogButton.OK);
                    _uiLogger?.LogWarning("Copy Products: No valid destination tabs available");
                    return;
                }

                // The picker view model is given the same item objects, so ticks made in the
                // dialog are read back later from destinations through IsSelected.
                var pickerViewModel = new CopyProductsDestinationPickerViewModel(destinations);
                var pickerView = _subFormFactory.CreateCopyProductsDestinationPickerView(pickerViewModel);

                bool? pickerResult = pickerView.ShowDialog();

                // A false result and a null result both count as cancellation; only an explicit
                // true continues.
                if (pickerResult != true)
                {
                    _uiLogger?.LogInformation("Copy Products: Destination picker cancelled");
                    return;
                }

                // Gather all selected target destinations
                var selectedDestinations = destinations.Where(d => d.IsSelected).ToList();

                // Covers a dialog that was confirmed with no tab ticked; nothing is published.
                if (selectedDestinations.Count == 0)
                {
                    MessageDialogService.ShowWarning(
                        "No destination was selected. Please select at least one destination tab.",
                        "No Destination Selected",
                        MessageDialogButton.OK);
                    return;
                }

                // Create the copy products event
                // When copying custom options, use the copied products' own ProductType for both source
                // and target. This ensures the copy handlers can match sourceConfig.ProductType correctly.
                ProductType copyProductType = (isCustomProduct || isWinGetProduct) && currentTree != null
                    ? currentTree.ProductType
                    : PrimaryProductType;

                // Snapshot RCO for selected products before publishing events (handlers will overwrite these)
                var originalRcos = new Dictionary<Product, RightClickOptions>();
                // The snapshot is taken only when options are copied; otherwise originalRcos stays
                // empty and the restore step below has nothing to do.
                if (copyCustomOptions)
                {
                    // A null tenant id is passed through to the resolver unchanged when no tenant
                    // is current.
                    var sourceTenantId = GetCurrentTenant()?.Id;
                    foreach (var product in selectedProducts)
                    {
                        // Products without a ProductId keep their current RightClickOptions and
                        // are not recorded for restore.
                        if (product.ProductId.HasValue)
                        {
                            // Find the vendor name from the current standard source vendors
                            string vendorName = null;
                            Guid? vendorId = null;
                            // Linear search through the source vendors; the first vendor whose
                            // Products contains the product supplies both the name and the id.
                            foreach (var v in sourceVendorsForCollection)
                            {
                                if (v.Products.Contains(product))
                                {
                                    vendorName = v.Name;
                                    vendorId = v.VendorId;
                                    break;
                                }
                            }

                            // A product not found in any source vendor is published with its
                            // in-memory options untouched.
                            if (vendorName != null)
                            {
                                // Resolve the source RCO before publishing events: handlers mutate
                                // Product.RightClickOptions in-place on the shared Product objects,
                                // so each copy works from this source snapshot.
                                originalRcos[product] = product.RightClickOptions;
                                // These two values are read before the reassignment below, because
                                // the resolver's result replaces the whole options object.
                                var snapshotCustomName = product.RightClickOptions.CustomName;
                                var snapshotConvention = product.RightClickOptions.IntuneNamingConvention;

                                // Replaces the reference rather than editing the object; the
                                // original object is kept in originalRcos so it can be put back
                                // after publishing.
                                product.RightClickOptions = _rcoResolver.ResolveForProduct(
                                    copyProductType,
                                    sourceTenantId,
                                    product.ProductId.Value,
                                    vendorName,
                                    product.McpDefaultEnabled,
                                    vendorId);

                                // Fallback to in-memory values if the resolver returned empty
                                // (e.g. overlay not hydrated for this vendor yet). Legitimately-empty
                                // source settings stay empty — the guard only triggers when the resolver
                                // dropped a non-empty in-memory value.
                                if (string.IsNullOrEmpty(product.RightClickOptions.CustomName)
                                    && !string.IsNullOrEmpty(snapshotCustomName))
                                {
                                    // Example: the resolver returns an empty CustomName while the
                                    // in-memory value was "Foo", so "Foo" is written back. If both
                                    // are empty, the value stays empty.
                                    product.RightClickOptions.CustomName = snapshotCustomName;
                                    _uiLogger?.LogDebug($"[CopyProducts] Fell back to in-memory CustomName='{snapshotCustomName}' for '{product.Name}' (resolver returned empty)");
                                }
                                if (string.IsNullOrEmpty(product.RightClickOptions.IntuneNamingConvention)
                                    && !string.IsNullOrEmpty(snapshotConvention))
                                {
                                    // Same fallback as CustomName: it applies only when the
                                    // resolver's value is empty and the in-memory value is not.
                                    product.RightClickOptions.IntuneNamingConvention = snapshotConvention;
                                    _uiLogger?.LogDebug($"[CopyProducts] Fell back to in-memory IntuneNamingConvention='{snapshotConvention}' for '{product.Name}' (resolver returned empty)");
                                }

                                // Logs the options that the destination handlers will receive for
                                // this product.
                                _uiLogger?.LogDebug($"[CopyProducts] Resolved source RCO for '{product.Name}': CustomName='{product.RightClickOptions.CustomName}', IntuneNamingConvention='{product.RightClickOptions.IntuneNamingConvention}'");
                            }
                        }
                    }
                }

                // Only destinations ticked in the picker are counted here.
                _uiLogger?.LogInformation($"Copy Products: About to publish events for {selectedDestinations.Count} destination(s)");

                // Derive effective package sources from the checkbox states for source and target.
                // This keeps the copy event, validation panel resolution, and runtime behavior aligned.
                PackageSource effectiveSourcePackageSource = isWinGetProduct
                    ? PackageSource.WinGet
                    : isCustomProduct
                        ? PackageSource.ThirdParty
                        : PackageSource.Standard;

                // The tenant is read once, so every event in the loop carries the same
                // SourceTenantId.
                var currentTenantForCopy = GetCurrentTenant();

                // Publishes one event per destination; all events share the same selectedProducts
                // list instance and the same swapped-in options objects.
                foreach (var destination in selectedDestinations)
                {
                    _uiLogger?.LogInformation($"Copy Products: Creating event for destination: {destination.Name} ({destination.ProductType})");

                    // The target package source is derived per destination the same way as the
                    // source: WinGet types are tested first, then custom types, and everything
                    // else is Standard.
                    var copyEvent = new CopyProductsEvent
                    {
                        SourceProductType = copyProductType,
                        TargetProductType = destination.ProductType,
                        Products = selectedProducts,
                        CopyCustomOptions = copyCustomOptions,
                        SourcePackageSource = effectiveSourcePackageSource,
                        TargetPackageSource = IsWinGetProductType(destination.ProductType)
                            ? PackageSource.WinGet
                            : IsCustomProductType(destination.ProductType)
                                ? PackageSource.ThirdParty
                                : PackageSource.Standard,
                        SourceTenantId = currentTenantForCopy?.Id
                    };

                    _uiLogger?.LogInformation($"Copy Products: Publishing event - Source: {copyEvent.SourceProductType}, Target: {copyEvent.TargetProductType}, Products: {copyEvent.Products.Count}, CopyOptions: {copyEvent.CopyCustomOptions}");
                    // The restore step runs only after this loop finishes publishing to every
                    // destination.
                    EventAggregator.Publish(copyEvent);
                    _uiLogger?.LogInformation($"Copy Products: Event published successfully for {destination.ProductType}");
                }

                _uiLogger?.LogInformation($"Copy Products: Events published for {selectedDestinations.Count} destination(s)");

                // Restore in-memory selection RCO on the copied standard source products.
                if (copyCustomOptions)
                {
                    // Puts back the original options objects captured before resolution, so the
                    // source tab keeps its own settings no matter what the handlers did to the
                    // resolved copies.
                    foreach (var kvp in originalRcos)
                    {
                        kvp.Key.RightClickOptions = kvp.Value;
                    }
                }
            }
            catch (Exception ex)
            {
                // The exception's message is both logged, together with the exception, and shown
                // to the user.
                _uiLogger?.LogError("Error during Copy Products operation: " + ex.Message, ex);
                MessageDialogService.ShowError(
                    "An error occurred while copying products: " + ex.Message,
                    "Copy Products Error",
                    MessageDialogButton.OK);
            }
        }

        /// <summary>
        /// Determines the best navigation target and returns a NavigateToSettingsTabEvent.TargetTab enum value.
        /// Used by OnConfigureConnection overrides.
        /// </summary>
        protected NavigateToSettingsTabEvent.TargetTab GetNavigationTarget(bool isPlatformConfigured)
        {
            // When the platform itself is not configured, the target tab follows directly from
            // SupportedProductTarget and the cloud connection is not checked.
            if (!isPlatformConfigured)
            {
                // IntuneConfigured maps to Intune General, SccmConfigured to the SCCM tab,
                // AnyConfigured to Platform General, and None to Platform Proxy.
                switch (SupportedProductTarget)
                {
                    case SupportedProductTarget.IntuneConfigured:
                        return NavigateToSettingsTabEvent.TargetTab.Intune_General;
                    case SupportedProductTarget.SccmConfigured:
                        return NavigateToSettingsTabEvent.TargetTab.Sccm_SCCM;
                    case SupportedProductTarget.AnyConfigured:
                        return NavigateToSettingsTabEvent.TargetTab.Platform_General;
                    case SupportedProductTarget.None:
                        return NavigateToSettingsTabEvent.TargetTab.Platform_Proxy;
                    // Values not listed above fall back to Intune General.
                    default:
                        return NavigateToSettingsTabEvent.TargetTab.Intune_General;
                }
            }
            else
            {
                // Check if cloud connection is configured
                bool isCloudConfigured = _coreSettingsService?.IsCloudConfigured() ?? false;
                // A missing settings service counts as "cloud not configured", so the Platform
                // Cloud tab takes precedence over every platform-specific target.
                if (!isCloudConfigured)
                    return NavigateToSettingsTabEvent.TargetTab.Platform_Cloud;

                // Once cloud is configured, the mapping is the same as in the unconfigured branch.
                switch (SupportedProductTarget)
                {
                    case SupportedProductTarget.IntuneConfigured:
                        return NavigateToSettingsTabEvent.TargetTab.Intune_General;
                    case SupportedProductTarget.SccmConfigured:
                        return NavigateToSettingsTabEvent.TargetTab.Sccm_SCCM;
                    case SupportedProductTarget.AnyConfigured:
                        return NavigateToSettingsTabEvent.TargetTab.Platform_General;
                    case SupportedProductTarget.None:
                        return NavigateToSettingsTabEvent.TargetTab.Platform_Proxy;
                    // Unlisted values again fall back to Intune General.
                    default:
                        return NavigateToSettingsTabEvent.TargetTab.Intune_General;
                }
            }
        }

        /// <summary>
        /// Shared event handler for ConfigureConnection command.
        /// Only logs the invocation by default.
        /// </summary>
        protected virtual void OnConfigureConnection()
        {
            // Only logs the invocation; no navigation event is published here.
            _uiLogger?.LogInformation($"{TabTitle} tab: ConfigureConnection command executed (no navigation configured)");
        }

        /// <summary>
        /// Builds a list of copy destination items based on the current tab.
        /// For WinGet products (tree.ProductType == ExternalApp), displays external app destination tabs.
        /// For custom products (tree.ProductType == ThirdPartyApp), displays custom destination tabs.
        /// For standard products, displays standard destination tabs.
        /// </summary>
        protected virtual List<CopyProductsDestinationItem> BuildDestinationPickerItems(bool isCustomSource = false, bool isWinGetSource = false)
        {
            // Built fresh on each call; an empty list makes OnCopyProducts warn the user and stop.
            var destinations = new List<CopyProductsDestinationItem>();

            // Core settings are read on every call, so toggling a platform in settings changes
            // which destinations the next copy offers.
            var settings = _coreSettingsService.GetCoreSettings();
            // Falls back to the last known active tenant when none is selected in the tab.
            var currentTenantId = SelectedTenant?.Id ?? _lastKnownActiveTenantId;
            // The result is null when there is no tenant id, when IntuneTenants is null, or when
            // no tenant in it matches the id.
            var currentTenant = currentTenantId.HasValue
                ? settings.IntuneTenants?.FirstOrDefault(t => t.Id == currentTenantId.Value)
                : null;

            // WinGet is tested before custom, so if both flags are true only the external-app
            // destinations are built.
            if (isWinGetSource)
            {
                // WinGet source: offer destinations for non-WinGet product tabs that can accept external apps.
                // Only offer destinations when not on the corresponding source tab.
                if (!SupportedProductTypes.Contains(ProductType.UI_ConfigMgr_WinGet) && settings.EnableSccmApplications && !settings.DisableSccmFeature)
                {
                    // Each destination is offered only when this tab does not itself support that
                    // product type, which keeps the source tab out of the list. ConfigMgr
                    // destinations also require SCCM applications to be enabled and the SCCM
                    // feature not to be disabled.
                    destinations.Add(new CopyProductsDestinationItem
                    {
                        ProductType = ProductType.UI_ConfigMgr_WinGet,
                        Name = "External ConfigMgr Apps",
                        Description = "Copy external apps to the External ConfigMgr Apps tab",
                        IsEnabled = true
                    });
                }
                // Intune app destinations are gated on HasValidIntuneAppSettings.
                if (!SupportedProductTypes.Contains(ProductType.UI_Intune_WinGet_Apps) && HasValidIntuneAppSettings())
                {
                    destinations.Add(new CopyProductsDestinationItem
                    {
                        ProductType = ProductType.UI_Intune_WinGet_Apps,
                        Name = "External Intune Apps",
                        Description = "Copy external apps to the External Intune Apps tab",
                        IsEnabled = true
                    });
                }
                // Intune update destinations are gated on HasValidIntuneUpdateSettings rather than
                // on the app settings check.
                if (!SupportedProductTypes.Contains(ProductType.UI_Intune_WinGet_Updates) && HasValidIntuneUpdateSettings())
                {
                    destinations.Add(new CopyProductsDestinationItem
                    {
                        ProductType = ProductType.UI_Intune_WinGet_Updates,
                        Name = "External Intune Updates",
                        Description = "Copy external apps to the External Intune Updates tab",
                        IsEnabled = true
                    });
                }
            }
            else if (isCustomSource)
            {
                // Custom type use UI_ConfigMgr_CustomApps, UI_Intune_CustomApps, and UI_Intune_CustomUpdates
                if (!SupportedProductTypes.Contains(ProductType.UI_ConfigMgr_CustomApps) && settings.EnableSccmApplications && !settings.DisableSccmFeature)
                {
                    // Custom sources get the same three platform gates as WinGet sources, applied
                    // to the custom tab types.
                    destinations.Add(new CopyProductsDestinationItem
                    {
                        ProductType = ProductType.UI_ConfigMgr_CustomApps,
                        Name = "Custom ConfigMgr Apps",
                        Description = "Copy custom products to the Custom ConfigMgr Apps tab",
                        IsEnabled = true
                    });
                }
                if (!SupportedProductTypes.Contains(ProductType.UI_Intune_CustomApps) && HasValidIntuneAppSettings())
                {
                    destinations.Add(new CopyProductsDestinationItem
                    {
                        ProductType = ProductType.UI_Intune_CustomApps,
                        Name = "Custom Intune Apps",
                        Description = "Copy custom products to the Custom Intune Apps tab",
                        IsEnabled = true
                    });
                }
                if (!SupportedProductTypes.Contains(ProductType.UI_Intune_CustomUpdates) && HasValidIntuneUpdateSettings())
                {
                    destinations.Add(new CopyProductsDestinationItem
                    {
                        ProductType = ProductType.UI_Intune_CustomUpdates,
                        Name = "Custom Intune Updates",
                        Description = "Copy custom products to the Intune custom updates tab",
                        IsEnabled = true
                    });
                }
            }
            else
            {
            // Standard product types (UI-Configuration, Intune_Update, etc.)
                // Only offer destinations when not on the corresponding source tab.
                if (!SupportedProductTypes.Contains(ProductType.UI_Configuration) && settings.EnableSccmApplications && !settings.DisableSccmFeature)
                {
                    // Example: on a tab that supports UI_Intune_Standard, with SCCM enabled, valid
                    // update settings and WSUS disabled, the list holds ConfigMgr Apps and Intune
                    // Updates only.
                    destinations.Add(new CopyProductsDestinationItem
                    {
                        ProductType = ProductType.UI_Configuration,
                        Name = "ConfigMgr Apps",
                        Description = "Copy products to the ConfigMgr Apps tab",
                        IsEnabled = true
                    });
                }
                if (!SupportedProductTypes.Contains(ProductType.UI_Intune_Standard) && HasValidIntuneAppSettings())
                {
                    destinations.Add(new CopyProductsDestinationItem
                    {
                        ProductType = ProductType.UI_Intune_Standard,
                        Name = "Intune Apps",
                        Description = "Copy products to the Intune Apps tab",
                        IsEnabled = true
                    });
                }
                if (!SupportedProductTypes.Contains(ProductType.UI_Intune_Update) && HasValidIntuneUpdateSettings())
                {
                    destinations.Add(new CopyProductsDestinationItem
                    {
                        ProductType = ProductType.UI_Intune_Update,
                        Name = "Intune Updates",
                        Description = "Copy products to Intune Updates tab",
                        IsEnabled = true
                    });
                }
                // WSUS is offered only for standard products, and only when WSUS updates are
                // enabled and the WSUS feature is not disabled.
                if (!SupportedProductTypes.Contains(ProductType.UI_Wsus) && settings.EnableWsusUpdates && !settings.DisableWsusFeature)
                {
                    destinations.Add(new CopyProductsDestinationItem
                    {
                        ProductType = ProductType.UI_Wsus,
                        Name = "WSUS Updates",
                        Description = "Copy products to WSUS Updates tab (metadata publishing only)",
                        IsEnabled = true
                    });
                }
            }

            // Items are returned in the order they were added: ConfigMgr, Intune apps, Intune
            // updates, then WSUS for standard products.
            return destinations;
        }

        protected override void Dispose(bool disposing)
        {
            // Managed cleanup runs only on an explicit dispose; base.Dispose is still called on
            // either path.
            if (disposing)
            {
                if (_tenantChangeCts != null)
                {
                    // Cancels pending tenant-change work before its source is disposed; the field
                    // is then set to null so a second dispose skips this block.
                    _tenantChangeCts.Cancel();
                    _tenantChangeCts.Dispose();
                    _tenantChangeCts = null;
                }

                // Unsubscribe from context menu action events
                if (_contextMenuFactory != null)
                {
                    // Detaches this tab from the context menu factory so the factory no longer
                    // calls into a disposed tab.
                    _contextMenuFactory.ActionRequested -= OnContextMenuActionRequested;
                }

                // Dispose all ProductTreeViewModels
                foreach (var tree in _productTreeViewModels)
                {
                    // Null entries in the tree list are skipped.
                    if (tree != null)
                    {
                        // The property-changed and product-change handlers are detached before the
                        // tree is disposed, so the tab stops receiving notifications from it.
                        tree.PropertyChanged -= Tree_PropertyChanged;
                        UnsubscribeFromProductChanges(tree.BindingViewModel);
                        tree.Dispose();
                    }
                }
                // Clearing the collections drops the references to the disposed trees, their
                // binding view models and the baseline set of enabled product ids.
                _productTreeViewModels.Clear();
                _subscribedBindingViewModels.Clear();
                _baselineEnabledProductIds.Clear();
            }

            base.Dispose(disposing);
        }
    }
}
