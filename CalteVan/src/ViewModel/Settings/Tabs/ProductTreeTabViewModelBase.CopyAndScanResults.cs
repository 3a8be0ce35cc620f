/*
 * Receives copy-products events for a product tree tab. When the tab supports the target type, it
 * calls the copy service, records right-click option overlay entries for the copied products,
 * resyncs configuration rows, rebuilds the target tree, marks the tab changed and shows an outcome
 * dialog built by GetCopyProductsOutcome. It also builds ManagedApp lists, either from the stored
 * search patterns or from the tree selection for a scan. Scan results are then applied back to the
 * vendors and tree. While that happens, product change subscriptions are suspended for bulk
 * applies and the selection-event flag is raised for single live updates. These paths share the
 * Vendors collection, the tree view models and HasChanges.
 */
namespace CalteVan.ViewModel.Settings.Tabs
{
    using PelbeFen;
    using static PelbeFen.Enums;
    using AlroRex.Events;
    using AlroRex.Helpers;
    using AlroRex.Services.Interfaces;
    using AlroRex.Services.ProductTree;
    using AlroRex.Settings;
    using TordeNia;
    using CalteVan.Wrapper;
    using velveren.Logger.Extensions;
    using System;
    using System.Collections;
    using System.Collections.Generic;
    using System.Linq;
    using System.Windows.Controls;

    public abstract partial class ProductTreeTabViewModelBase : ViewModelBase
    {
        /// <summary>
        /// Every tab receives the event, and only a tab whose SupportedProductTypes contains the
        /// target type goes past the first check. Because the handler is async void, the catch
        /// block below is the only place errors are reported, and it reports them through a dialog.
        /// </summary>
        private async void OnReceiveCopyProductsEvent(CopyProductsEvent e)
        {
            _uiLogger?.LogInformation($"OnReceiveCopyProductsEvent called - TabTitle: {TabTitle}, SupportedProductTypes: {string.Join(", ", SupportedProductTypes)}, TargetProductType: {e.TargetProductType}");
            try
            {
                // Check if this tab is the target
                if (!SupportedProductTypes.Contains(e.TargetProductType))
                {
                    _uiLogger?.LogInformation($"Skipping - {e.TargetProductType} not in supported types for {TabTitle}");
                    return; // Not our tab
                }

                _uiLogger?.LogInformation($"Copy products event received: {e.Products?.Count ?? 0} products from {e.SourceProductType} to {e.TargetProductType}");

                if (e.Products == null || e.Products.Count == 0)
                {
                    _uiLogger?.LogWarning("Copy Products: No products in event");
                    return;
                }

                // Get target vendors for matching.
                // Prefer the target tree's own Vendors collection over this tab's Vendors.
                var targetTree = GetTree(e.TargetProductType);
                // When GetTree finds no tree for the target type, this tab's own Vendors are used
                // instead. targetTree then stays null, so the tree refresh further down is skipped
                // and only a warning is logged.
                var targetVendors = targetTree?.Vendors ?? this.Vendors;
                // A null or empty vendor collection is treated as a destination that has not
                // loaded yet. The handler returns before the service is called, so nothing is
                // copied and HasChanges is left as it was.
                if (targetVendors == null || targetVendors.Count == 0)
                {
                    _uiLogger?.LogWarning($"Copy Products: Target vendors not loaded yet for {e.TargetProductType}");
                    this.MessageDialogService.ShowWarning("The destination tab is not ready yet. Please wait for it to load and try again.", "Tab Not Ready");
                    return;
                }

                // Perform the copy
                _uiLogger?.LogInformation($"Copy Products: Calling service to copy products...");
                // Track which source products the service could not place so we can tell the user.
                var notCopiedProducts = new List<Product>();
                // An empty list is passed as the first vendor argument. The tenant passed here
                // comes from GetCurrentTenant, while the overlay entries below are keyed with
                // GetTenantId. After the call, copiedCount drives HasChanges and the outcome
                // dialog, and notCopiedProducts is read only for its names.
                var copiedCount = await _productCopyService.CopyProductsAsync(
                    new List<Vendor>(),  // All vendors
                    targetVendors,       // Target vendors
                    e.Products,
                    e.SourceProductType,
                    e.TargetProductType,
                    e.CopyCustomOptions,
                    GetCurrentTenant()?.Id,  // Tenant ID for multi-tenant support
                    e.SourcePackageSource,   // Source package source
                    e.TargetPackageSource,   // Target package source of the receiving tab
                    e.SourceTenantId,        // Source tenant ID for multi-tenant support
                    notCopiedProducts);

                _uiLogger?.LogInformation($"Copy Products: Service returned - {copiedCount} products successfully copied to {e.TargetProductType}");

                // Populate the right-click-option overlay for the destination before refreshing the
                // tree, so the copied products carry the copied options.
                if (e.CopyCustomOptions && copiedCount > 0)
                {
                    // Index the source products by ProductId and by Name so we can match each copied
                    // destination product back to its source entry in the source list.
                    var sourceProductsById = new Dictionary<Guid, Product>();
                    // Both lookups only answer whether a source product exists, so when two
                    // sources share an id or a name, the later one overwriting the entry changes
                    // nothing. Name lookups ignore case.
                    var sourceProductsByName = new Dictionary<string, Product>(StringComparer.OrdinalIgnoreCase);
                    foreach (var p in e.Products)
                    {
                        if (p.ProductId.HasValue)  sourceProductsById[p.ProductId.Value]   = p;
                        if (!string.IsNullOrEmpty(p.Name)) sourceProductsByName[p.Name]    = p;
                    }

                    var tenantId = GetTenantId();
                    var productType = e.TargetProductType;
                    int overlayCount = 0;

                    foreach (var vendor in targetVendors)
                    {
                        foreach (var product in vendor.Products)
                        {
                            // Only enabled products that have a ProductId are considered, because
                            // the id is the overlay key. As a result, the HasValue test inside the
                            // next condition always holds here.
                            if (!product.Enabled || !product.ProductId.HasValue) continue;
                            // A destination product counts as copied when its id matches any
                            // source id, or when its name matches any source name regardless of
                            // case. A product whose id differs but whose name matches is therefore
                            // included.
                            bool isCopiedSourceProduct =
                                (product.ProductId.HasValue && sourceProductsById.ContainsKey(product.ProductId.Value))
                                || (!string.IsNullOrEmpty(product.Name) && sourceProductsByName.ContainsKey(product.Name));
                            if (!isCopiedSourceProduct) continue;

                            // The overlay key is the target product type, GetTenantId() and the
                            // product id in "D" format, which is the hyphenated 8-4-4-4-12 hex
                            // form. The stored value is whatever RightClickOptions.Clone()
                            // returns.
                            _rcoOverlay.Set(productType, tenantId, product.ProductId!.Value.ToString("D"), product.RightClickOptions.Clone());
                            overlayCount++;
                        }
                    }
                    _uiLogger?.LogInformation($"Copy Products: Populated destination overlay with {overlayCount} product custom-option entries for {productType}");
                }

                _uiLogger?.LogInformation($"Copy Products: Reinitializing tree for {e.TargetProductType}");

                // Build set of enabled product IDs from the updated vendor collection
                var enabledProductIds = new HashSet<Guid>();
                // The set holds every enabled product with an id across all target vendors, not
                // only the copied ones, so the rebuilt tree reflects the full enabled state. For
                // example, 3 products already enabled plus 2 newly copied give 5 ids.
                foreach (var vendor in targetVendors)
                {
                    foreach (var product in vendor.Products)
                    {
                        if (product.Enabled)
                        {
                            if (product.ProductId.HasValue)
                            {
                                enabledProductIds.Add(product.ProductId.Value);
                                _uiLogger?.LogDebug($"Copy Products: Adding enabled product to tree refresh: {product.Name} (ProductId={product.ProductId})");
                            }
                        }
                    }
                }
                _uiLogger?.LogInformation($"Copy Products: Found {enabledProductIds.Count} enabled products in vendor collection");

                // Reinitialize the specific tree with the updated vendor collection
                if (targetTree != null)
                {
                    // Resync configuration rows on the copied wrappers before the tree is reinitialized.
                    if (_allowMultipleConfigurations && copiedCount > 0 && targetTree.BindingViewModel != null)
                    {
                        // Runs only when multiple configurations are allowed, at least one product
                        // was copied and the tree has a binding view model. It runs before
                        // InitializeTreeAsync. Group view models are notified only when at least
                        // one wrapper reported a changed configuration set.
                        var resyncedCount = RefreshCopiedProductConfigurations(
                            targetTree.BindingViewModel, e.Products, _allowMultipleConfigurations, out bool configurationSetChanged);
                        _uiLogger?.LogDebug($"Copy Products: Resynced configuration rows on {resyncedCount} copied product wrapper(s) for {e.TargetProductType} (configuration set changed: {configurationSetChanged})");
                        if (configurationSetChanged)
                        {
                            targetTree.BindingViewModel.NotifyGroupViewModelsConfigurationsChanged();
                        }
                    }

                    // The tree is rebuilt from the same targetVendors instance the service worked
                    // on, with the enabled id set computed above.
                    await InitializeTreeAsync(targetTree, targetVendors, enabledProductIds);
                    _uiLogger?.LogInformation($"Copy Products: Tree reinitialized with {enabledProductIds.Count} enabled products");

                    // Check if products are selected after initialization
                    if (targetTree.BindingViewModel != null)
                    {
                        // The selection is read here only to be logged, and nothing below depends
                        // on it.
                        var selectedProducts = targetTree.BindingViewModel.SelectedProducts.ToList();
                        _uiLogger?.LogInformation($"Copy Products: Tree BindingViewModel reports {selectedProducts.Count} selected products: {string.Join(", ", selectedProducts)}");
                    }
                    else
                    {
                        _uiLogger?.LogWarning("Copy Products: Tree BindingViewModel is null after InitializeTree");
                    }
                }
                else
                {
                    _uiLogger?.LogWarning($"Copy Products: Could not find tree for {e.TargetProductType}");
                }

                // This counts every product in the event, including ones the service could not
                // place, and it is the denominator shown in a partial-copy message.
                var requestedCount = e.Products.Count;
                // A copy that placed nothing leaves HasChanges untouched, but the outcome dialog
                // below is still shown.
                if (copiedCount > 0)
                {
                    // Mark the target tab as changed.
                    HasChanges = true;
                    _uiLogger?.LogInformation($"Copy Products: HasChanges set to true");
                }
                else
                {
                    _uiLogger?.LogWarning($"Copy Products: No matching target product found in {TabTitle} for any of the {requestedCount} source product(s)");
                }

                // Always tell the user the outcome, including any products that could not be copied.
                ShowCopyProductsOutcome(MessageDialogService,
                    GetCopyProductsOutcome(copiedCount, requestedCount,
                        notCopiedProducts.Select(p => p?.Name).ToList(), TabTitle));
            }
            catch (Exception ex)
            {
                // Any failure after the first log lands here, including failures in the service,
                // the overlay writes or tree initialization. Overlay entries written before the
                // exception are not removed.
                _uiLogger?.LogError($"Error receiving copy products event: {ex.Message}", ex);
                this.MessageDialogService.ShowError($"An error occurred while receiving copied products: {ex.Message}", "Copy Products Error");
            }
        }

        /// <summary>
        /// After a copy-products operation lands, refreshes the configuration rows of the product
        /// wrappers that match the copied source products by ProductId or by name.
        /// </summary>
        /// <param name="bindingViewModel">The destination tree binding view model.</param>
        /// <param name="copiedSourceProducts">The source products that were copied.</param>
        /// <param name="allowMultipleConfigurations">Whether multiple configurations are allowed.</param>
        /// <param name="configurationSetChanged">Receives '<c>true</c>' when any resynced product's configuration set changed.</param>
        /// <returns>The number of product wrappers whose configurations were refreshed.</returns>
        internal static int RefreshCopiedProductConfigurations(
            ProductGridBindingViewModel bindingViewModel,
            IEnumerable<Product> copiedSourceProducts,
            bool allowMultipleConfigurations,
            out bool configurationSetChanged)
        {
            // The out value is assigned first so that every early return reports false.
            configurationSetChanged = false;
            // Returns 0 when the binding view model, its AllVendors, their Vendors or the source
            // list is null.
            if (bindingViewModel?.AllVendors?.Vendors == null || copiedSourceProducts == null) return 0;

            var sourceProductIds = new HashSet<Guid>();
            var sourceProductNames = new HashSet<string>(StringComparer.OrdinalIgnoreCase);
            foreach (var sourceProduct in copiedSourceProducts)
            {
                // Null source entries are skipped, and sources with no id and an empty name
                // contribute nothing to either set.
                if (sourceProduct == null) continue;
                if (sourceProduct.ProductId.HasValue) sourceProductIds.Add(sourceProduct.ProductId.Value);
                if (!string.IsNullOrEmpty(sourceProduct.Name)) sourceProductNames.Add(sourceProduct.Name);
            }
            // If no source has an id or a name, no wrapper can match, so the method returns before
            // walking the tree.
            if (sourceProductIds.Count == 0 && sourceProductNames.Count == 0) return 0;

            int refreshedCount = 0;
            foreach (var vendorWrapper in bindingViewModel.AllVendors.Vendors)
            {
                foreach (var productWrapper in vendorWrapper.Products)
                {
                    // Matching uses the same id-or-name rule as the overlay step, but disabled
                    // products are included here, and products without an id can still match by
                    // name.
                    var product = productWrapper.Model;
                    if (product == null) continue;
                    bool isCopiedProduct = (product.ProductId.HasValue && sourceProductIds.Contains(product.ProductId.Value))
                        || (!string.IsNullOrEmpty(product.Name) && sourceProductNames.Contains(product.Name));
                    if (!isCopiedProduct) continue;

                    // The non-short-circuit |= calls RefreshConfigurations on every matching
                    // wrapper, and the result stays true once any wrapper reports a change.
                    configurationSetChanged |= productWrapper.RefreshConfigurations(allowMultipleConfigurations);
                    // This counts matched wrappers, not wrappers whose configurations actually
                    // changed.
                    refreshedCount++;
                }
            }

            return refreshedCount;
        }

        /// <summary>
        /// Builds the notification to show after a copy-products operation lands. "Not copied" is
        /// reported for the part of the requested selection the destination could not place.
        /// </summary>
        /// <param name="copiedCount">Number of source products successfully copied to the destination tab.</param>
        /// <param name="requestedCount">Number of products the user selected to copy.</param>
        /// <param name="notCopiedProductNames">Names of the source products the service could not place.</param>
        /// <param name="destinationTabTitle">The tab the user copied products to.</param>
        /// <returns>The outcome describing what succeeded / what was not copied.</returns>
        public static CopyProductsOutcome GetCopyProductsOutcome(
            int copiedCount,
            int requestedCount,
            IReadOnlyList<string> notCopiedProductNames,
            string destinationTabTitle)
        {
            // A null list is treated as empty, and null, empty or whitespace-only names are
            // dropped before counting.
            var notCopiedNames = (notCopiedProductNames ?? new List<string>())
                .Where(n => !string.IsNullOrWhiteSpace(n))
                .Select(n => n)
                .ToList();

            // Use the larger of the explicit not-copied list and the gap between what was requested
            // and what succeeded so the user is never told nothing failed when something did.
            int notCopiedCount = Math.Max(requestedCount - copiedCount, notCopiedNames.Count);

            // Everything requested was placed -> plain confirmation.
            if (notCopiedCount <= 0)
            {
                // Reached only when copiedCount is at least requestedCount and no named failures
                // remain. For example, 4 requested and 4 copied with no names gives Max(0, 0) = 0,
                // so an information dialog is shown.
                return new CopyProductsOutcome(
                    MessageDialogImage.Information,
                    "Copy Complete",
                    $"Successfully copied {copiedCount} product(s) to {destinationTabTitle}.\n\n"
                        + "The products have been enabled and any right-click options you explicitly "
                        + "set on them were copied. Options you did not explicitly set keep "
                        + $"{destinationTabTitle}'s own vendor or All Vendors defaults.");
            }

            // At least part of the selection could not be placed: surface it.
            var notCopiedDetail = notCopiedNames.Count > 0
                ? "The following product(s) are not present in " + destinationTabTitle + " and were not copied:\n" + FormatProductNameList(notCopiedNames)
                : $"{notCopiedCount} product(s) are not present in {destinationTabTitle} and were not copied.";

            // Nothing landed at all -> escalate severity so this clearly reads as a failure.
            if (copiedCount <= 0)
            {
                // Example: 4 requested, 0 copied and no names gives Max(4, 0) = 4, so an error
                // dialog reads "Nothing was copied", followed by "4 product(s) are not present…".
                return new CopyProductsOutcome(
                    MessageDialogImage.Error,
                    "Copy Products",
                    "Nothing was copied to " + destinationTabTitle + ".\n\n" + notCopiedDetail);
            }

            // Example: 5 requested, 3 copied and one name gives Max(2, 1) = 2, so a warning reads
            // "Copied 3 of 5". Because a name exists, the detail lists only that one name rather
            // than the count 2.
            return new CopyProductsOutcome(
                MessageDialogImage.Warning,
                "Copy Products",
                $"Copied {copiedCount} of {requestedCount} product(s) to {destinationTabTitle}.\n\n{notCopiedDetail}");
        }

        /// <summary>
        /// Renders a copy-products outcome through the dialog service, picking the dialog
        /// overload that matches the outcome severity (error, warning or information).
        /// </summary>
        /// <param name="dialogService">The message dialog service.</param>
        /// <param name="outcome">The outcome to present.</param>
        public static void ShowCopyProductsOutcome(AlroRex.UI.Services.IMessageDialogService dialogService, CopyProductsOutcome outcome)
        {
            // When either argument is null, nothing is shown and no error is raised.
            if (dialogService == null || outcome == null) return;

            // Any severity other than Error or Warning, Information included, goes to the plain
            // Show overload.
            switch (outcome.Severity)
            {
                case MessageDialogImage.Error:
                    dialogService.ShowError(outcome.Message, outcome.Caption);
                    break;
                case MessageDialogImage.Warning:
                    dialogService.ShowWarning(outcome.Message, outcome.Caption);
                    break;
                default:
                    dialogService.Show(outcome.Message, outcome.Caption);
                    break;
            }
        }

        /// <summary>
        /// Lists at most MaxListedNotCopiedProducts names, each prefixed with "- ", joined by
        /// newlines. When names exceed the limit by 3, a final line "- and 3 more" is appended.
        /// </summary>
        private static string FormatProductNameList(IReadOnlyList<string> names)
        {
            var listed = names.Take(MaxListedNotCopiedProducts).Select(n => "- " + n).ToList();
            int remaining = names.Count - listed.Count;
            if (remaining > 0) listed.Add($"- and {remaining} more");
            return string.Join("\n", listed);
        }

        /// <summary>
        /// A null product counts as not enabled.
        /// </summary>
        protected bool IsProductEnabled(Product? product)
        {
            if (product == null) return false;
            return product.Enabled;
        }


        /// <summary>
        /// The options are resolved by the runtime type of the selected item. A Product without an
        /// id, or any other type, falls through and returns null. A product whose vendor name
        /// cannot be found is resolved with an empty vendor name.
        /// </summary>
        protected RightClickOptions GetRightClickOptions(object selectedItem)
        {
            if (selectedItem is Product product && product.ProductId.HasValue)
            {
                var vendorName = this.FindVendorNameForProduct(product.ProductId.Value);
                var vendorId = this.FindVendorIdForProduct(product.ProductId.Value);
                return _rcoResolver.ResolveForProduct(PrimaryProductType, GetTenantId(), product.ProductId.Value, vendorName ?? string.Empty, product.McpDefaultEnabled, vendorId);
            }

            if (selectedItem is Vendor vendor)
            {
                return _rcoResolver.ResolveForVendor(PrimaryProductType, GetTenantId(), vendor.Name, vendor.VendorId);
            }

            if (selectedItem is AllVendors)
            {
                return _rcoResolver.ResolveForAllVendors(PrimaryProductType, GetTenantId());
            }

            return null;
        }

        /// <summary>
        /// The base returns no tenant. The value feeds the overlay key, the right-click option
        /// resolution and the search-pattern lookup, so overriding it changes all three.
        /// </summary>
        protected virtual Guid? GetTenantId()
        {
            return null;
        }

        /// <summary>
        /// Builds one ManagedApp for each stored search pattern of the primary product type and
        /// tenant whose vendor and product both exist in Vendors. An empty list is returned when
        /// the patterns or Vendors are null.
        /// </summary>
        internal List<ManagedApp> BuildManagedAppsFromEnabledProducts()
        {
            var managedApps = new List<ManagedApp>();
            var coreSettings = _coreSettingsService.GetCoreSettings();
            var enabledPatterns = ProductSettingsHelper.GetSearchPatternsForProductType(coreSettings, PrimaryProductType, GetTenantId());
            if (enabledPatterns == null || Vendors == null) return managedApps;

            // Skip patterns excluded from auto-enroll.
            foreach (var pattern in enabledPatterns.Where(p => !p.ExcludedFromAutoEnroll))
            {
                // FirstOrDefault takes the first vendor with a matching VendorId, and later
                // duplicates are ignored. Patterns with no matching vendor or product are skipped
                // without logging.
                var vendor = Vendors.FirstOrDefault(v => v.VendorId == pattern.VendorId);
                var product = vendor?.Products.FirstOrDefault(p => p.ProductId == pattern.ProductId);

                if (product != null)
                {
                    // vendor is non-null here because a product can only be found through a found
                    // vendor. A missing exclude filter becomes an empty string, and a missing
                    // version filter becomes "%", the SQL LIKE wildcard.
                    var managedApp = new ManagedApp
                    {
                        ApplicationName = product.Name,
                        VendorName = vendor.Name,
                        SqlIncludeFilter = pattern.SqlSearchInclude,
                        SqlExcludeFilter = pattern.SqlSearchExclude ?? string.Empty,
                        SqlVersionInclude = pattern.SqlSearchVersionInclude ?? "%",
                        SqlSearchTarget = pattern.SqlSearchTarget
                    };
                    managedApps.Add(managedApp);
                }
            }

            return managedApps;
        }

        /// <summary>
        /// Returns every product in Vendors as a ManagedApp, whether or not it is selected, with
        /// IsSelected marking which ones to scan. Products without an id are listed but never
        /// selected.
        /// </summary>
        internal List<ManagedApp> BuildManagedAppsForScanning()
        {
            if (Vendors == null) return new List<ManagedApp>();

            var currentTree = GetCurrentTree();
            var selectedProductIds = new HashSet<Guid>();

            // The selection comes from the current tree's wrappers when they exist. A wrapper
            // whose Selected is null counts as not selected.
            if (currentTree?.BindingViewModel?.AllVendors?.Vendors != null)
            {
                foreach (var vendor in currentTree.BindingViewModel.AllVendors.Vendors)
                {
                    foreach (var productWrapper in vendor.Products)
                    {
                        if (productWrapper.Selected == true && productWrapper.Model?.ProductId.HasValue == true)
                        {
                            selectedProductIds.Add(productWrapper.Model.ProductId.Value);
                        }
                    }
                }
            }
            else
            {
                // Without a usable tree, the products' own Enabled flag stands in for the
                // selection.
                foreach (var vendor in this.Vendors)
                {
                    foreach (var product in vendor.Products)
                    {
                        if (product.ProductId.HasValue && IsProductEnabled(product))
                        {
                            selectedProductIds.Add(product.ProductId.Value);
                        }
                    }
                }
            }

            var result = new List<ManagedApp>();
            foreach (var vendor in this.Vendors)
            {
                foreach (var product in vendor.Products)
                {
                    var managedApp = new ManagedApp(product, vendor.Name);
                    managedApp.IsSelected = product.ProductId.HasValue && selectedProductIds.Contains(product.ProductId.Value);
                    result.Add(managedApp);
                }
            }

            return result;
        }

        /// <summary>
        /// An internal pass-through to the protected ApplyScanResultsToTree.
        /// </summary>
        internal bool ApplyScanResultsToTreeInternal(IEnumerable<ManagedApp> selectedApps, IDictionary<string, ManagedApp> initiallySelectedApps)
        {
            return ApplyScanResultsToTree(selectedApps, initiallySelectedApps);
        }

        /// <summary>
        /// Syncs a single product's selection state in the tree (live-scan sync).
        /// </summary>
        /// <param name="productId">Product identifier to match in the tree.</param>
        /// <param name="isSelected">New selection state.</param>
        /// <returns>True if a matching product was found and updated.</returns>
        internal bool ApplySingleProductSelectionInternal(Guid productId, bool isSelected)
        {
            // Guid.Empty is never matched and returns false immediately.
            if (productId == Guid.Empty || Vendors == null) return false;

            // This uses PublicTree rather than GetCurrentTree, so the update goes to that tree
            // even when another tree tab is selected.
            var tree = this.PublicTree;
            if (tree?.BindingViewModel?.AllVendors?.Vendors == null) return false;

            // The flag is raised while the wrapper is updated and lowered in the finally block, so
            // it is cleared on the early return inside the loop and on exceptions.
            _suppressTreeProductSelectionEvent = true;
            try
            {
                foreach (var vendor in Vendors)
                {
                    foreach (var product in vendor.Products)
                    {
                        // The first product with the id decides the result, and any later product
                        // with the same id in other vendors is never visited.
                        if (product.ProductId != productId) continue;
                        var applied = UpdateProductWrapperInTree(product, vendor, isSelected, tree);
                        if (applied)
                        {
                            _uiLogger?.LogDebug($"Live scan sync: {product.Name} -> Selected={isSelected}");
                        }
                        return applied;
                    }
                }
            }
            finally
            {
                _suppressTreeProductSelectionEvent = false;
            }
            return false;
        }

        /// <summary>
        /// An internal pass-through; hasChanges defaults to true.
        /// </summary>
        internal void PublishSettingsChangedInternal(bool hasChanges = true)
        {
            PublishSettingsChanged(hasChanges);
        }

        protected bool ApplyScanResultsToTree(IEnumerable<ManagedApp> selectedApps, IDictionary<string, ManagedApp> initiallySelectedApps)
        {
            // Returns false without touching anything when Vendors is null or empty, or when the
            // current tree has no binding view model.
            if (Vendors == null || !Vendors.Any())
            {
                _uiLogger?.LogWarning("Cannot apply scan results: Vendors not loaded");
                return false;
            }

            var currentTree = GetCurrentTree();
            if (currentTree?.BindingViewModel == null)
            {
                _uiLogger?.LogWarning("Cannot apply scan results: Current tree not initialized");
                return false;
            }

            // App names are compared ignoring case, and duplicate names collapse into one entry.
            var selectedAppNames = new HashSet<string>(selectedApps.Select(app => app.ApplicationName), StringComparer.OrdinalIgnoreCase);

            // Product change handlers are detached for the bulk apply and reattached in finally on
            // the same binding view model, even if the apply throws.
            UnsubscribeFromProductChanges(currentTree.BindingViewModel);
            try
            {
                var hasChanges = ApplyScanResultsToVendors(selectedAppNames, initiallySelectedApps, currentTree);

                if (hasChanges)
                {
                    // Filter indices, filter views and stats are rebuilt only when at least one
                    // product changed, and in that order.
                    RebuildAllFilterIndices();
                    RefreshAllFilterViews();
                    UpdateAllStats();

                    // Re-verify the vendor and All Vendors check states so the headers
                    // reflect the product state after the bulk scan apply.
                    try
                    {
                        var vendorWrappers = currentTree.BindingViewModel.AllVendors?.Vendors;
                        if (vendorWrappers != null)
                        {
                            foreach (var vendorWrapper in vendorWrappers)
                            {
                                // Each vendor header is re-verified first and the All Vendors
                                // header last, so the aggregate sees the updated vendor states.
                                vendorWrapper.VerifyCheckState(false);
                            }
                            currentTree.BindingViewModel.AllVendors.VerifyCheckState();
                            _uiLogger?.LogDebug(
                                $"Bug 44372: Re-verified vendor check states for {vendorWrappers.Count} vendors after bulk scan apply.");
                        }
                    }
                    catch (Exception verifyEx)
                    {
                        // A failure while re-verifying headers is logged at debug level and
                        // swallowed, so the caller still receives hasChanges.
                        _uiLogger?.LogDebug(
                            $"Bug 44372: Failed to re-verify vendor check states after bulk scan apply: {verifyEx.Message}");
                    }
                }

                return hasChanges;
            }
            finally
            {
                SubscribeToProductChanges(currentTree.BindingViewModel);
            }
        }

        /// <summary>
        /// Returns the tree at SelectedTreeTabIndex. It falls back to PublicTree when there is no
        /// tree list, the list is empty, or the index is out of range, such as -1.
        /// </summary>
        protected ProductTreeViewModel GetCurrentTree()
        {
            var trees = this.ProductTreeViewModels;
            if (trees == null || trees.Count == 0)
            {
                return this.PublicTree;
            }

            var selectedIndex = this.SelectedTreeTabIndex;
            if (selectedIndex < 0 || selectedIndex >= trees.Count)
            {
                return this.PublicTree;
            }

            return trees[selectedIndex];
        }

        /// <summary>
        /// Returns true for exactly the four listed enum values and false for all others.
        /// </summary>
        private static bool IsCustomProductType(ProductType productType)
        {
            // Custom product types: the custom ConfigMgr, Intune app, Intune update and WSUS catalogs.
            return productType switch
            {
                ProductType.ConfigMgrCustomApp => true,
                ProductType.IntuneCustomApp    => true,
                ProductType.IntuneCustomUpdate => true,
                ProductType.WsusCustomUpdate   => true,
                _                              => false
            };
        }

        /// <summary>
        /// True for exactly the three listed enum values.
        /// </summary>
        private static bool IsWinGetProductType(ProductType productType)
        {
            // WinGet product types: ConfigMgrWinGetApp, IntuneWinGetApp and IntuneWinGetUpdate.
            return productType is ProductType.ConfigMgrWinGetApp or ProductType.IntuneWinGetApp or ProductType.IntuneWinGetUpdate;
        }
        /// <summary>
        /// Every product of every vendor is visited, and the loop does not stop after the first
        /// change.
        /// </summary>
        private bool ApplyScanResultsToVendors(HashSet<string> selectedAppNames, IDictionary<string, ManagedApp> initiallySelectedApps, ProductTreeViewModel currentTree)
        {
            var hasChanges = false;

            foreach (var vendor in this.Vendors)
            {
                foreach (var product in vendor.Products)
                {
                    if (this.TryApplyScanResultToProduct(product, vendor, selectedAppNames, initiallySelectedApps, currentTree))
                    {
                        hasChanges = true;
                    }
                }
            }

            return hasChanges;
        }
    }
}
