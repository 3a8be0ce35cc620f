using System;
using System.Collections.Generic;
using System.Collections.ObjectModel;
using System.Diagnostics.CodeAnalysis;
using System.Linq;
using System.Windows;
using System.Windows.Controls;
using Microsoft.Extensions.DependencyInjection;
using AlroRex;
using AlroRex.Events;
using AlroRex.Services;
using AlroRex.Services.Interfaces;
using AlroRex.Services.ProductTree;
using PelbeFen;
using TordeNia;
using CalteVan.Services;
using CalteVan.ViewModel.Settings.Tabs;
using CalteVan.Wrapper;
using velveren.Logger;
using velveren.Logger.Extensions;

namespace CalteVan.ViewModel.Settings.Tabs
{
    public abstract partial class ProductTreeTabViewModelBase : ViewModelBase
    {
        /// <summary>
        /// Rebuilds the context menu for the item that just had a flag updated, so menu checkboxes
        /// reflect the new state. For WinGet products, uses WinGetTree.ProductType; otherwise
        /// PrimaryProductType (Primary or Custom).
        /// </summary>
        private void RefreshContextMenuForFlagUpdate(object selectedItem, PackageSource packageSource)
        {
            try
            {
                // A vendor counts as enabled when at least one of its products is enabled. Other
                // item types stay false.
                bool isItemEnabled = false;
                if (selectedItem is Product product)
                    isItemEnabled = product.Enabled;
                else if (selectedItem is Vendor vendor)
                    isItemEnabled = vendor.Products.Any(p => p.Enabled);

                // If the WinGet or Custom tree does not exist, the menu is built with
                // PrimaryProductType.
                ProductType productTypeForMenu = packageSource == PackageSource.WinGet && WinGetTree != null
                    ? WinGetTree.ProductType
                    : packageSource == PackageSource.Custom && CustomTree != null
                        ? CustomTree.ProductType
                        : PrimaryProductType;
                _contextMenuFactory.BuildContextMenu(
                    selectedItem,
                    isItemEnabled,
                    SupportedProductTarget,
                    productTypeForMenu,
                    packageSource,
                    GetCurrentTenant(),
                    _rcoResolver,
                    _rcoOverlay,
                    _allowMultipleConfigurations);
            }
            catch (Exception ex)
            {
                // Failures are logged only, so the menu can keep its previous state.
                _uiLogger?.LogException("refreshing context menu after flag update", ex);
            }
        }

        // #49444: per-tab tree refresh of the publishing-mode suffix.
        // Walks every tree's vendor wrappers and sets each product wrapper's
        // metadata-only state, read from the tree's filter index when present
        // and from the resolver otherwise.
        protected void RefreshMetadataStateDecorations()
        {
            // When the suffix is hidden the method returns at once and leaves the existing node
            // states untouched.
            if (!ShowMetadataStateInTree) return;
            try
            {
                var tenant = GetTenantId();
                int updated = 0;
                foreach (var tree in _productTreeViewModels)
                {
                    var binding = tree?.BindingViewModel;
                    var vendors = binding?.AllVendors?.Vendors;
                    if (vendors == null) continue;
                    var productType = tree.ProductType;
                    var overlayRef = tree.FilterViewModel?.FilterIndex;

                    foreach (var vw in vendors)
                    {
                        foreach (var pw in vw.Products)
                        {
                            var productId = pw.Model?.ProductId;
                            // Products without an ID have their state cleared. They are not
                            // counted in the log total.
                            if (productId == null)
                                pw.SetMetadataOnlyState(null);
                            else
                            {
                                // Read through the tab's ProductFilterIndex overlay
                                // when available; fall back to the resolver
                                // for trees that don't back a filter overlay.
                                bool md;
                                // The filter index takes precedence over the resolver when the
                                // tree has one.
                                if (overlayRef != null)
                                {
                                    md = overlayRef.IsMetadataOnly(productId.Value);
                                }
                                else if (_rcoResolver != null)
                                {
                                    // An unknown vendor resolves with an empty name.
                                    var vendorName = FindVendorNameForProduct(productId.Value) ?? string.Empty;
                                    var mcpDefault = FindMcpDefaultEnabled(productId.Value);
                                    var vendorId = FindVendorIdForProduct(productId.Value);
                                    md = _rcoResolver
                                             .ResolveForProduct(productType, tenant, productId.Value, vendorName, mcpDefault, vendorId)
                                             ?.MetaData ?? false;
                                }
                                else continue;
                                // Only reached when the overlay or the resolver gave a value. With
                                // neither, the node keeps its previous state and is not counted.
                                pw.SetMetadataOnlyState(md);
                                updated++;
                            }
                        }
                    }
                }
                _uiLogger?.LogDebug($"AB#49444 {TabTitle} refreshed publishing-mode suffix on {updated} product node(s).");
            }
            catch (Exception ex)
            {
                _uiLogger?.LogException("refreshing the product tree publishing-mode suffix", ex);
            }
        }

        /// <summary>
        /// Refreshes the exclude-from-auto-enroll state and selection of the wrappers
        /// that belong to the selected vendor or product in every tree.
        /// </summary>
        private void SyncExcludeFromAutoEnrollState(object selectedItem)
        {
            // Trees that do not exist give null entries here, which the check below skips.
            var bindingViewModels = new[] { PublicTree?.BindingViewModel, CustomTree?.BindingViewModel, WinGetTree?.BindingViewModel };

            foreach (var binding in bindingViewModels)
            {
                if (binding?.AllVendors?.Vendors == null) continue;
                foreach (var vendorWrapper in binding.AllVendors.Vendors)
                {
                    // Check if the selectedItem is this vendor
                    if (selectedItem is Vendor v && vendorWrapper.Model == v)
                    {
                        // Products under a selected vendor are refreshed as not selected. The
                        // break below stops at the first matching vendor in each tree.
                        foreach (var productWrapper in vendorWrapper.Products)
                        {
                            productWrapper.NotifyExcludedFromAutoEnrollChanged();
                            productWrapper.SetIsSelected(productWrapper.Model.Enabled, isSelected: false);
                        }
                        vendorWrapper.VerifyCheckState();
                        vendorWrapper.NotifyExcludedFromAutoEnrollChanged();
                        break;
                    }
                    // Check if the selectedItem is this specific product
                    if (selectedItem is Product p)
                    {
                        // The break below leaves only the product loop. The outer loop keeps
                        // scanning the remaining vendors and trees, so every wrapper of this
                        // product is refreshed.
                        foreach (var productWrapper in vendorWrapper.Products)
                        {
                            if (productWrapper.Model == p)
                            {
                                productWrapper.NotifyExcludedFromAutoEnrollChanged();
                                // A directly selected product keeps its wrapper selected.
                                productWrapper.SetIsSelected(productWrapper.Model.Enabled, isSelected: true);
                                vendorWrapper.NotifyExcludedFromAutoEnrollChanged();
                                break;
                            }
                        }
                    }
                }
            }
        }

        // -------------------------------------------------------------
        // Expired-state notification handler.
        //
        // Bridges the engine-side event to the UI tree bindings: every
        // product in the trees matching the event's package source gets its
        // IsExpired flag set from the event's ID set, and the wrappers and
        // group view models are notified so the tree refreshes.
        // -------------------------------------------------------------
        private void OnExpiredProductsMarked(ExpiredProductsMarkedEvent e)
        {
            _uiLogger?.LogDebug($"AB#43044 {TabTitle} received ExpiredProductsMarkedEvent " +
                $"with {e.ExpiredProductIds.Count} expired IDs. " +
                $"OnUIThread={_uiDispatcher?.CheckAccess()}, TreeCount={_productTreeViewModels.Count}");

            // Marshal to UI thread. The entity mutations inside need to
            // happen on the UI thread because the bindings' filtered
            // collections are touched by the UI.
            if (_uiDispatcher != null && !_uiDispatcher.CheckAccess())
            {
                _uiLogger?.LogDebug($"AB#43044 {TabTitle} marshalling to UI thread via InvokeAsync");
                // The handler re-enters itself on the UI thread and returns at once, so the update
                // finishes asynchronously after this call.
                _uiDispatcher.InvokeAsync(() => OnExpiredProductsMarked(e));
                return;
            }

            // A missing source defaults to Catalogue, so only the catalogue trees are touched.
            var source = e?.Source ?? PackageSource.Catalogue;
            var expiredIds = e?.ExpiredProductIds ?? new HashSet<Guid>();

            int matchedTrees = 0;
            int productsTotal = 0;
            int productsMarkedExpired = 0;
            int productsCleared = 0;

            foreach (var tree in _productTreeViewModels)
            {
                // A tree's package source comes from reference identity. Any tree that is neither
                // WinGetTree nor CustomTree counts as Catalogue.
                var treePkgSource = ReferenceEquals(tree, WinGetTree)
                    ? PackageSource.WinGet
                    : ReferenceEquals(tree, CustomTree)
                        ? PackageSource.Custom
                        : PackageSource.Catalogue;
                if (treePkgSource != source) continue;
                matchedTrees++;

                var binding = tree.BindingViewModel;
                if (binding?.AllVendors?.Vendors == null)
                {
                    _uiLogger?.LogDebug($"AB#43044 {TabTitle} tree '{tree.ProductType}' has no BindingViewModel/AllVendors/Vendors — skipping");
                    continue;
                }

                foreach (var vendor in binding.AllVendors.Vendors)
                {
                    foreach (var pw in vendor.Products)
                    {
                        productsTotal++;
                        var id = pw.Model?.ProductId;
                        if (id.HasValue)
                        {
                            // The event's ID set replaces the previous state instead of adding to
                            // it. With IDs {A, B}, a product C that was expired before is cleared,
                            // and an empty or null set clears every product in the matching trees.
                            bool wasMarked = expiredIds.Contains(id.Value);
                            if (wasMarked && !pw.Model.IsExpired) productsMarkedExpired++;
                            if (!wasMarked && pw.Model.IsExpired) productsCleared++;
                            pw.Model.IsExpired = wasMarked;
                        }
                        // Notification is raised for every wrapper, including those without a
                        // product ID whose flag was left as it was.
                        pw.NotifyIsExpiredChanged();
                    }
                }

                // Group view models are notified after all products in the tree are updated, so
                // any aggregate they show reads the final flags.
                binding.NotifyGroupViewModelsIsExpiredChanged();
            }

            _uiLogger?.LogDebug($"AB#43044 {TabTitle} expired notification complete. " +
                $"Products visited: {productsTotal}, " +
                $"newly marked expired: {productsMarkedExpired}, " +
                $"cleared expired: {productsCleared}");
        }

        // -------------------------------------------------------------
        // AB#54210: per-tenant missing-content notification handler.
        //
        // Bridges the engine's CustomAppContentMissingEvent to the custom
        // tree: every product's HasMissingCloudContent flag is set from the
        // event's ID set and the wrappers and group view models are notified,
        // so the tree updates without a tab rebuild.
        // -------------------------------------------------------------
        private void OnCustomAppContentMissing(CustomAppContentMissingEvent e)
        {
            _uiLogger?.LogDebug($"AB#54210 {TabTitle} received CustomAppContentMissingEvent " +
                $"with {e?.ProductIds?.Count ?? 0} product IDs. " +
                $"OnUIThread={_uiDispatcher?.CheckAccess()}, TreeCount={_productTreeViewModels.Count}");

            if (_uiDispatcher != null && !_uiDispatcher.CheckAccess())
            {
                // Same re-entry on the UI thread as the expired handler.
                _uiDispatcher.InvokeAsync(() => OnCustomAppContentMissing(e));
                return;
            }

            // Only the custom tree surfaces the missing-content state.
            var missingIds = e?.ProductIds ?? new HashSet<Guid>();

            int productsTotal = 0;
            int productsMarkedMissing = 0;
            int productsCleared = 0;

            foreach (var tree in _productTreeViewModels)
            {
                // Every tree but the custom one is skipped.
                if (!ReferenceEquals(tree, CustomTree)) continue;

                var binding = tree.BindingViewModel;
                if (binding?.AllVendors?.Vendors == null)
                {
                    _uiLogger?.LogDebug($"AB#54210 {TabTitle} tree '{tree.ProductType}' has no BindingViewModel/AllVendors/Vendors — skipping");
                    continue;
                }

                foreach (var vendor in binding.AllVendors.Vendors)
                {
                    foreach (var pw in vendor.Products)
                    {
                        productsTotal++;
                        var id = pw.Model?.ProductId;
                        if (id.HasValue)
                        {
                            // Same replacement rule as the expired handler: a custom product
                            // missing from the event's set has its missing-content flag cleared,
                            // so an empty set clears all of them.
                            bool wasMissing = missingIds.Contains(id.Value);
                            if (wasMissing && !pw.Model.HasMissingCloudContent) productsMarkedMissing++;
                            if (!wasMissing && pw.Model.HasMissingCloudContent) productsCleared++;
                            pw.Model.HasMissingCloudContent = wasMissing;
                        }
                        pw.NotifyHasMissingCloudContentChanged();
                    }
                }

                // Raised after the tree's products are updated so groups see the final state.
                binding.NotifyGroupViewModelsHasMissingCloudContentChanged();
            }

            _uiLogger?.LogDebug($"AB#54210 {TabTitle} missing-content notification complete. " +
                $"Products visited: {productsTotal}, " +
                $"newly marked: {productsMarkedMissing}, " +
                $"cleared: {productsCleared}");
        }

        // -------------------------------------------------------------
        // AB#33012: live tree & selection sync for engine auto-enrollment.
        //
        // The engine enables products on its own and reports them here.
        // This handler reflects that in the UI by:
        //   1. reloading the core settings
        //   2. selecting the reported products in the matching tree, or
        //      queueing them until that tree (and tenant) is available.
        // -------------------------------------------------------------
        private void OnProductsAutoEnrolled(ProductsAutoEnrolledEvent e)
        {
            // Empty events and unsupported product types are dropped before any thread switch.
            if (e?.ProductIds == null || e.ProductIds.Count == 0) return;
            if (!SupportedProductTypes.Contains(e.ProductType)) return;

            // Marshal to the UI thread — these mutations touch ObservableCollection bindings.
            if (_uiDispatcher != null && !_uiDispatcher.CheckAccess())
            {
                _uiDispatcher.InvokeAsync(() => OnProductsAutoEnrolled(e));
                return;
            }

            _uiLogger?.LogDebug($"AB#33012 {TabTitle} received ProductsAutoEnrolledEvent for " +
                $"{e.ProductType} with {e.ProductIds.Count} product ID(s).");

            // Reload so we read the engine's merged enabled set.
            try
            {
                // A failed reload is logged and the tree is still updated from the event.
                _coreSettingsService.ReloadCoreSettings();
            }
            catch (Exception ex)
            {
                _logger?.LogException("while refreshing settings after auto-enrollment", ex);
            }

            // The first tree of the event's product type is used. Without one the event is
            // dropped, not queued.
            var tree = _productTreeViewModels
                .FirstOrDefault(candidate => candidate.ProductType == e.ProductType);
            if (tree == null) return;

            // Non-Intune types always use a null tenant, so their queue keys match the normalized
            // key built in ReplayPendingAutoEnrollments.
            var tenantId = IsIntuneProductType(e.ProductType)
                ? e.TenantId ?? GetTenantId()
                : null;
            // An Intune event with no tenant from either the event or the active tab cannot be
            // keyed, so it is dropped.
            if (IsIntuneProductType(e.ProductType) && !tenantId.HasValue)
            {
                _logger?.LogWarning($"Ignoring auto-enrollment event for {e.ProductType} because no tenant ID was provided and no tenant is active.");
                return;
            }

            // Operator precedence groups this as (Intune type and tenant differs from the active
            // one) or (tree not built yet). Either case queues the IDs instead of applying them.
            if (IsIntuneProductType(e.ProductType) && tenantId != GetTenantId()
                || tree.BindingViewModel?.AllVendors?.Vendors == null)
            {
                QueueAutoEnrollment(e.ProductType, tenantId, e.ProductIds);
                return;
            }

            // The event's IDs are copied into a fresh set for the lookup.
            ApplyAutoEnrolledProducts(tree, new HashSet<Guid>(e.ProductIds), tenantId);
        }

        /// <summary>
        /// Sideloaded is grouped with the Intune types, so its events are keyed by tenant too.
        /// </summary>
        private static bool IsIntuneProductType(ProductType productType) =>
            productType == ProductType.IntuneCustom ||
            productType == ProductType.IntuneScripting ||
            productType == ProductType.IntuneSideloaded ||
            productType == ProductType.Sideloaded;

        private void QueueAutoEnrollment(ProductType productType, Guid? tenantId, IEnumerable<Guid> productIds)
        {
            // The pending map is shared with ReplayPendingAutoEnrollments and only changes under
            // this lock.
            lock (_pendingAutoEnrollmentLock)
            {
                // The key is product type plus tenant. For non-Intune types the tenant is null.
                var key = (productType, tenantId);
                if (!_pendingAutoEnrollmentIds.TryGetValue(key, out var ids))
                {
                    ids = new HashSet<Guid>();
                    _pendingAutoEnrollmentIds[key] = ids;
                }
                // Repeated events for the same key merge into one set, and duplicate IDs collapse.
                ids.UnionWith(productIds);
            }
            _uiLogger?.LogDebug($"Queued auto-enrollment for {productType}, tenant {tenantId?.ToString() ?? "none"}, until the matching tree is initialized.");
        }

        private void ReplayPendingAutoEnrollments(ProductTreeViewModel tree, Guid? tenantId)
        {
            // Normalize the tenant the same way OnProductsAutoEnrolled does, or a non-Intune
            // replay would miss its queued entry.
            var normalizedTenantId = IsIntuneProductType(tree.ProductType) ? tenantId : null;
            var key = (tree.ProductType, normalizedTenantId);
            HashSet<Guid> ids;
            lock (_pendingAutoEnrollmentLock)
            {
                // The entry is taken out under the lock before it is applied, so IDs queued
                // afterwards start a new set and are not lost.
                if (!_pendingAutoEnrollmentIds.TryGetValue(key, out ids)) return;
                _pendingAutoEnrollmentIds.Remove(key);
            }
            // If the tree is still not built, put the IDs back under the normalized key for a
            // later replay.
            if (tree.BindingViewModel?.AllVendors?.Vendors == null)
            {
                QueueAutoEnrollment(tree.ProductType, normalizedTenantId, ids);
                return;
            }
            ApplyAutoEnrolledProducts(tree, ids, normalizedTenantId);
        }

        private void ApplyAutoEnrolledProducts(ProductTreeViewModel tree, HashSet<Guid> productIds, Guid? tenantId)
        {
            // #42999 Part B (was #43072): treat engine auto-enrollment as an established baseline.
            bool previousHasChanges = HasChanges;
            // HasChanges was captured above, so selecting engine-enrolled products does not mark
            // the tab dirty.
            var binding = tree.BindingViewModel;
            foreach (var vendorWrapper in binding.AllVendors.Vendors)
            {
                foreach (var productWrapper in vendorWrapper.Products)
                {
                    var id = productWrapper.Model?.ProductId;
                    if (id.HasValue && productIds.Contains(id.Value))
                    {
                        // Only unselected products are touched. The suppression flag is always
                        // reset, even if the setter throws.
                        if (productWrapper.Selected != true)
                        {
                            productWrapper.SuppressSelectionChanging = true;
                            try { productWrapper.Selected = true; }
                            finally { productWrapper.SuppressSelectionChanging = false; }
                        }

                        // Stamp engine-enabled product IDs as committed so dirty detection stays accurate.
                        var baselineKey = GetSelectionBaselineKey(tree.ProductType);
                        // There is one baseline set per selection key, created on first use.
                        if (!_baselineEnabledProductIds.TryGetValue(baselineKey, out var baseline))
                        {
                            baseline = new HashSet<Guid>();
                            _baselineEnabledProductIds[baselineKey] = baseline;
                        }
                        // The ID joins the baseline even when the product was already selected, so
                        // a later dirty check treats it as committed.
                        baseline.Add(id.Value);
                    }
                }
            }
            // Recompute the in-tab counters after the merge.
            UpdateSelectedCount();

            // Engine auto-enrollment is already committed; preserve committed state.
            HasChanges = previousHasChanges;

            _uiLogger?.LogInformation($"Updated the live {tree.ProductType} tree after auto-enrolling {productIds.Count} product(s) for tenant {tenantId?.ToString() ?? "none"}.");
        }

        protected void OnProductSelectionChanged(Product product, bool isChecked)
        {
            // A null product is ignored, and the count and change notice are skipped.
            if (product == null) return;
            UpdateSelectedCount();
            PublishSettingsChanged(true);
        }

        /// <summary>
        /// Strips a filter-wrapper container (<see cref="AllVendorsWrapper"/>,
        /// <see cref="VendorWrapper"/>, or <see cref="ProductWrapper"/>) down to
        /// its underlying model. The "AllProducts" root tag becomes a synthetic
        /// <see cref="AllVendors"/> holding every vendor. Other types are
        /// returned unchanged.
        /// </summary>
        private object UnwrapSelectedItem(object selectedItem)
        {
            // AllProducts selected at the root: synthetic vendor collection.
            if (selectedItem is string tabTagToken && tabTagToken == "AllProducts")
            {
                // A new AllVendors is built on every call. It is empty when Vendors is null.
                var syntheticAllVendors = new AllVendors();
                if (Vendors != null)
                    foreach (var vendor in Vendors)
                        syntheticAllVendors.Vendors.Add(vendor);
                return syntheticAllVendors;
            }

            // Filter-wrapper containers: unwrap all three levels down to the underlying model.
            if (selectedItem is AllVendorsWrapper allVendorsWrapper)
                return allVendorsWrapper.Model;
            if (selectedItem is VendorWrapper vendorWrapper)
                return vendorWrapper.Model;
            if (selectedItem is ProductWrapper productWrapper)
                return productWrapper.Model;

            // Types other than the root tag and the three wrappers pass through unchanged.
            return selectedItem;
        }

        /// <summary>
        /// Flushes the shared <see cref="PendingRightClickOptionsOverlay"/>
        /// edits into every <c>Product.RightClickOptions</c> in the model:
        /// products with a pending product-keyed edit are resolved first,
        /// then every other enabled (or auto-enroll-excluded) product gets a
        /// freshly resolved snapshot. The custom and WinGet trees and the
        /// configuration-scoped edits are flushed afterwards.
        /// </summary>
        protected void FlushOverlayToProducts()
        {
            // With no primary vendors nothing is flushed at all, including the custom and WinGet
            // trees and the configuration-scoped edits below.
            if (Vendors == null) return;

            var productType = PrimaryProductType;
            var tenantId = GetTenantId();

            // Resolve the products that have pending product-keyed overlay edits for this tab's type and tenant.
            var handledProductIds = new HashSet<Guid>();
            if (_rcoOverlay.HasPendingEdits)
            {
                foreach (var kvp in _rcoOverlay.PendingEntries)
                {
                    // Only scope keys that parse as a Guid are treated as product-keyed here. Keys
                    // from other tabs' types or tenants are skipped too.
                    if (!Guid.TryParse(kvp.Key.ScopeKey, out var productId)) continue;
                    if (kvp.Key.ProductType != productType) continue;
                    if (kvp.Key.TenantId != tenantId) continue;
                    foreach (var vendor in Vendors)
                    {
                        // The first vendor holding the product wins, and the break stops the
                        // search there.
                        var product = vendor.Products.FirstOrDefault(p => p.ProductId == productId);
                        if (product == null) continue;
                        var liveSnapshot = _rcoResolver.ResolveForProduct(
                            productType, tenantId, productId,
                            vendor.Name, product.McpDefaultEnabled, vendor.VendorId);
                        // #43050: keep the product's current exclusion bit.
                        liveSnapshot.ExcludedFromAutoEnroll = product.RightClickOptions?.ExcludedFromAutoEnroll ?? false;
                        // The resolved snapshot replaces the product's options object as a whole.
                        // Only the exclusion bit is carried over from the old one.
                        product.RightClickOptions = liveSnapshot;
                        handledProductIds.Add(productId);
                        break;
                    }
                }
            }

            // Resolve every remaining enabled or auto-enroll-excluded product into the model.
            foreach (var vendor in Vendors)
            {
                foreach (var product in vendor.Products)
                {
                    // Disabled products keep their current options unless they are marked as
                    // excluded from auto-enroll.
                    if (!product.Enabled && product.RightClickOptions?.ExcludedFromAutoEnroll != true) continue;
                    if (product.ProductId == null) continue;
                    // Products resolved in the pending pass above are not resolved a second time.
                    if (handledProductIds.Contains(product.ProductId.Value)) continue;
                    var liveSnapshot = _rcoResolver.ResolveForProduct(
                        productType, tenantId, product.ProductId.Value,
                        vendor.Name, product.McpDefaultEnabled, vendor.VendorId);
                    liveSnapshot.ExcludedFromAutoEnroll = product.RightClickOptions?.ExcludedFromAutoEnroll ?? false;
                    product.RightClickOptions = liveSnapshot;
                }
            }

            // Custom and WinGet trees hold their own products; flush them the same way.
            FlushOverlayToTree(CustomTree, tenantId);
            // Both trees are flushed for the tenant of the primary tab. A tree that does not exist
            // is skipped inside.
            FlushOverlayToTree(WinGetTree, tenantId);

            // Also flush configuration-scoped edits into the products'
            // AdditionalConfigurations entries.
            FlushOverlayToConfigurations();

        }

        /// <summary>Live snapshot flush for the custom / WinGet trees; products with a pending overlay edit are resolved first and then skipped.</summary>
        private void FlushOverlayToTree(ProductTreeViewModel tree, Guid? tenantId)
        {
            var vendors = tree?.BindingViewModel?.AllVendors?.Vendors;
            if (vendors == null)
                return;

            var productType = tree.ProductType;
            var handledProductIds = new HashSet<Guid>();

            if (_rcoOverlay.HasPendingEdits)
            {
                foreach (var kvp in _rcoOverlay.PendingEntries)
                {
                    // The same product-key filter as in FlushOverlayToProducts, matched against
                    // this tree's own product type.
                    if (!Guid.TryParse(kvp.Key.ScopeKey, out var productId)) continue;
                    if (kvp.Key.ProductType != productType) continue;
                    if (kvp.Key.TenantId != tenantId) continue;
                    foreach (var vendorWrapper in vendors)
                    {
                        var product = vendorWrapper.Products.Select(pw => pw.Model).FirstOrDefault(p => p.ProductId == productId);
                        if (product == null) continue;
                        var liveSnapshot = _rcoResolver.ResolveForProduct(
                            productType, tenantId, productId,
                            vendorWrapper.Model.Name, product.McpDefaultEnabled,
                            vendorWrapper.Model.VendorId);
                        liveSnapshot.ExcludedFromAutoEnroll = product.RightClickOptions?.ExcludedFromAutoEnroll ?? false;
                        product.RightClickOptions = liveSnapshot;
                        handledProductIds.Add(productId);
                        break;
                    }
                }
            }

            foreach (var vendorWrapper in vendors)
            {
                var vendor = vendorWrapper.Model;
                foreach (var pw in vendorWrapper.Products)
                {
                    var product = pw.Model;
                    // Same rule as the primary flush: disabled products are skipped unless
                    // excluded from auto-enroll.
                    if (!product.Enabled && product.RightClickOptions?.ExcludedFromAutoEnroll != true) continue;
                    if (product.ProductId == null) continue;
                    if (handledProductIds.Contains(product.ProductId.Value)) continue;
                    var liveSnapshot = _rcoResolver.ResolveForProduct(
                        productType, tenantId, product.ProductId.Value,
                        vendor.Name, product.McpDefaultEnabled, vendor.VendorId);
                    liveSnapshot.ExcludedFromAutoEnroll = product.RightClickOptions?.ExcludedFromAutoEnroll ?? false;
                    product.RightClickOptions = liveSnapshot;
                }
            }
        }

        /// <summary>
        /// Walks the pending overlay for configuration-scoped edits of the
        /// current tenant and copies each edit into the owning product's
        /// matching AdditionalConfigurations entry. No-op when there are no
        /// pending edits.
        /// </summary>
        protected void FlushOverlayToConfigurations()
        {
            // The earlier snapshot passes run even without pending edits, but this one only runs
            // when there are some.
            if (!_rcoOverlay.HasPendingEdits) return;

            var tenantId = GetTenantId();

            foreach (var kvp in _rcoOverlay.PendingEntries)
            {
                // Entries that do not decode as a product and configuration pair are skipped. The
                // product type comes from the key, not from this tab.
                if (!ConfigurationOverlayScopeKey.TryDecode(kvp.Key.ScopeKey, out var productId, out var configId))
                    continue;
                if (kvp.Key.TenantId != tenantId) continue;

                var product = FindProductForConfigurationFlush(kvp.Key.ProductType, productId);
                // Edits for a product that cannot be found, or that has no additional
                // configurations, are dropped.
                if (product?.AdditionalConfigurations == null) continue;

                var wrapper = product.AdditionalConfigurations.FirstOrDefault(pw =>
                    pw.Model?.ConfigurationId == configId);
                // Only the first configuration with a matching ID gets the edit. It receives a
                // clone of the pending value, not the overlay's own instance.
                if (wrapper != null)
                    wrapper.RightClickOptions = kvp.Value.Clone();
            }
        }
    }
}
