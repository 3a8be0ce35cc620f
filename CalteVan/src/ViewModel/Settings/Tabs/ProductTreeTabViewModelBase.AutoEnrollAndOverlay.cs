/*
 * Keeps the product trees' wrapper view models in step with service events and pending edits.
 * Expiry and missing-content events are moved onto the UI thread, then every product in the
 * matching trees gets its flag set from the event's ID set and raises change notifications.
 * Auto-enrolled product IDs are either applied at once, selecting products and recording them in
 * `_baselineEnabledProductIds`, or merged into `_pendingAutoEnrollmentIds` under
 * `_pendingAutoEnrollmentLock` until `ReplayPendingAutoEnrollments` runs for a bound tree. The
 * flush methods copy resolved right-click options from `_rcoResolver` and `_rcoOverlay` into the
 * `Product` models of `Vendors`, the custom and WinGet trees and their additional configurations.
 * `CanRebindTree` decides whether an existing tree can be reused.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Input;
using AlroRex.Services.Interfaces;
using static PelbeFen.Enums;
using velveren.Logger;
using velveren.Logger.Extensions;
using TordeNia;
using CalteVan.ViewModel.Settings;
using CalteVan.Wrapper;
using AlroRex.Events;

namespace CalteVan.ViewModel.Settings.Tabs
{
    /// <summary>
    /// Shared base class for tabs that host a product tree.
    /// </summary>
    public abstract partial class ProductTreeTabViewModelBase : ViewModelBase
    {
        /// <summary>
        /// Sets `IsExpired` on every product in the trees whose source matches the event's source.
        /// IDs in the event set become true and all others become false, so the set fully decides
        /// the flag. Each product and each tree's group view models are then notified.
        /// </summary>
        private void OnExpiredProductsMarked(ExpiredProductsMarkedEvent e)
        {
            _uiLogger?.LogDebug(
                $"AB#43044 {TabTitle} received ExpiredProductsMarkedEvent with {e.ExpiredProductIds.Count} expired IDs. " +
                $"OnUIThread={_uiDispatcher?.CheckAccess()}, TreeCount={_productTreeViewModels.Count}");

            // When called off the UI thread, the same handler is queued on the dispatcher and this
            // call returns, so all wrapper changes and notifications happen on the UI thread. With
            // no dispatcher the handler runs on the calling thread.
            if (_uiDispatcher != null && !_uiDispatcher.CheckAccess())
            {
                _uiLogger?.LogDebug("AB#43044 " + TabTitle + " marshalling to UI thread via InvokeAsync");
                _uiDispatcher.InvokeAsync(() => OnExpiredProductsMarked(e));
                return;
            }

            // A missing set is treated as empty, which clears `IsExpired` on every product of the
            // matching trees.
            var source     = e?.Source ?? default(PelbeFen.Enums.PackageSource);
            var expiredIds = e?.ExpiredProductIds ?? new HashSet<Guid>();

            // These counters only feed the closing log line.
            var productsVisited    = 0;
            var productsMarkedNow  = 0;
            var productsClearedNow = 0;

            foreach (var tree in _productTreeViewModels)
            {
                // Only WinGetTree and CustomTree are identified by reference; every other tree
                // counts as the VELVEREN catalog. Trees whose source differs from the event's source keep their
                // current flags.
                var treeSource = ReferenceEquals(tree, WinGetTree) ? PelbeFen.Enums.PackageSource.WinGet
                                : ReferenceEquals(tree, CustomTree) ? PelbeFen.Enums.PackageSource.Customer
                                : PelbeFen.Enums.PackageSource.VELVEREN;
                // For example, a WinGet event touches only `WinGetTree`, while a VELVEREN event
                // touches every tree other than `WinGetTree` and `CustomTree`.
                if (treeSource != source) continue;

                var bindingVm = tree.BindingViewModel;
                // A tree that is not yet bound has no wrappers to update and keeps its old flags
                // until a later event.
                if (bindingVm?.AllVendors?.Vendors == null)
                {
                    _uiLogger?.LogDebug($"AB#43044 {TabTitle} tree '{tree.ProductType}' has no BindingViewModel/AllVendors/Vendors — skipping");
                    continue;
                }

                foreach (var vendorWrapper in bindingVm.AllVendors.Vendors)
                {
                    foreach (var productWrapper in vendorWrapper.Products)
                    {
                        productsVisited++;
                        // Products without a `ProductId` keep their current flag but still raise
                        // the notification below.
                        var productId = productWrapper.Model?.ProductId;
                        if (productId.HasValue)
                        {
                            var isExpired = expiredIds.Contains(productId.Value);
                            // Only real transitions are counted. A product that is already expired
                            // and is in the set counts as neither marked nor cleared.
                            if (isExpired && !productWrapper.Model.IsExpired)
                            {
                                productsMarkedNow++;
                            }
                            if (!isExpired && productWrapper.Model.IsExpired)
                            {
                                productsClearedNow++;
                            }
                            productWrapper.Model.IsExpired = isExpired;
                        }
                        productWrapper.NotifyIsExpiredChanged();
                    }
                }

                // Runs after all products of this tree are updated, so group-level view models
                // recompute from the final flags.
                bindingVm.NotifyGroupViewModelsIsExpiredChanged();
            }

            _uiLogger?.LogDebug(
                $"AB#43044 {TabTitle} expired notification complete. " +
                $"Products visited: {productsVisited}, newly marked expired: {productsMarkedNow}, " +
                $"cleared expired: {productsClearedNow}");
        }

        /// <summary>
        /// Same pattern as `OnExpiredProductsMarked`, but it sets `HasMissingCloudContent`, and
        /// only products in `CustomTree` are touched.
        /// </summary>
        private void OnCustomAppContentMissing(CustomAppContentMissingEvent e)
        {
            _uiLogger?.LogDebug(
                $"AB#54210 {TabTitle} received CustomAppContentMissingEvent with {e?.ProductIds?.Count ?? 0} " +
                $"product IDs. OnUIThread={_uiDispatcher?.CheckAccess()}, TreeCount={_productTreeViewModels.Count}");

            if (_uiDispatcher != null && !_uiDispatcher.CheckAccess())
            {
                _uiDispatcher.InvokeAsync(() => OnCustomAppContentMissing(e));
                return;
            }

            // A null event or null ID set leaves an empty set, which clears the flag on every
            // custom product.
            var productsNeedingContent = e?.ProductIds ?? new HashSet<Guid>();

            var productsVisited = 0;
            var productsMarkedNow = 0;
            var productsClearedNow = 0;

            // If `CustomTree` is not in `_productTreeViewModels`, the loop changes nothing and the
            // counters stay zero.
            foreach (var tree in _productTreeViewModels)
            {
                // Only the custom tree is checked for missing content.
                if (!ReferenceEquals(tree, CustomTree)) continue;

                var bindingVm = tree.BindingViewModel;
                if (bindingVm?.AllVendors?.Vendors == null)
                {
                    _uiLogger?.LogDebug($"AB#54210 {TabTitle} tree '{tree.ProductType}' has no BindingViewModel/AllVendors/Vendors — skipping");
                    continue;
                }

                foreach (var vendorWrapper in bindingVm.AllVendors.Vendors)
                {
                    foreach (var productWrapper in vendorWrapper.Products)
                    {
                        productsVisited++;
                        var productId = productWrapper.Model?.ProductId;
                        if (productId.HasValue)
                        {
                            var needsContent = productsNeedingContent.Contains(productId.Value);
                            if (needsContent && !productWrapper.Model.HasMissingCloudContent)
                            {
                                productsMarkedNow++;
                            }
                            if (!needsContent && productWrapper.Model.HasMissingCloudContent)
                            {
                                productsClearedNow++;
                            }
                            // Assigned every time, so the event's set fully decides the flag for
                            // each custom product with an ID.
                            productWrapper.Model.HasMissingCloudContent = needsContent;
                        }
                        productWrapper.NotifyHasMissingCloudContentChanged();
                    }
                }

                // Refreshes group-level view models once per tree, after all of its products are
                // updated.
                bindingVm.NotifyGroupViewModelsHasMissingCloudContentChanged();
            }

            _uiLogger?.LogDebug(
                $"AB#54210 {TabTitle} missing-content notification complete. " +
                $"Products visited: {productsVisited}, newly marked: {productsMarkedNow}, cleared: {productsClearedNow}");
        }

        /// <summary>
        /// Handles newly auto-enrolled products. Events are filtered first, then moved to the UI
        /// thread, then settings are reloaded. The IDs are applied to the live tree when it is
        /// bound and shows the event's tenant; otherwise they are queued for
        /// `ReplayPendingAutoEnrollments`.
        /// </summary>
        private void OnProductsAutoEnrolled(ProductsAutoEnrolledEvent e)
        {
            // These checks run before marshalling, so ignored events are never queued on the
            // dispatcher.
            if (e?.ProductIds == null || e.ProductIds.Count == 0)
            {
                return;
            }

            if (!SupportedProductTypes.Contains(e.ProductType))
            {
                return;
            }

            if (_uiDispatcher != null && !_uiDispatcher.CheckAccess())
            {
                _uiDispatcher.InvokeAsync(() => OnProductsAutoEnrolled(e));
                return;
            }

            _uiLogger?.LogDebug(
                $"AB#33012 {TabTitle} received ProductsAutoEnrolledEvent for {e.ProductType} with {e.ProductIds.Count} product ID(s).");

            try
            {
                // A reload failure is only logged, and the tree update still goes ahead.
                _coreSettingsService.ReloadCoreSettings();
            }
            catch (Exception ex)
            {
                _logger?.LogException("while refreshing settings after auto-enrollment", ex);
            }

            // The first tree with the event's `ProductType` is used. If there is none, the event
            // is dropped and not queued.
            var tree = _productTreeViewModels.FirstOrDefault(candidate => candidate.ProductType == e.ProductType);
            if (tree == null)
            {
                return;
            }

            // For types accepted by `IsIntuneProductType`, the tenant comes from the event or
            // falls back to `GetTenantId()`. For all other types the tenant is null, which makes
            // the queue key `(type, null)`.
            var tenantId = IsIntuneProductType(e.ProductType) ? e.TenantId ?? GetTenantId() : null;
            if (IsIntuneProductType(e.ProductType) && tenantId == null)
            {
                _logger?.LogWarning($"Ignoring auto-enrollment event for {e.ProductType} because no tenant ID was provided and no tenant is active.");
                return;
            }

            // The IDs are queued when the event's tenant differs from the active one (an event for
            // tenant A while tenant B is shown) or when the tree has no bound vendors yet.
            if ((IsIntuneProductType(e.ProductType) && tenantId != GetTenantId()) ||
                tree.BindingViewModel?.AllVendors?.Vendors == null)
            {
                QueueAutoEnrollment(e.ProductType, tenantId, e.ProductIds);
                return;
            }

            // A fresh `HashSet` is built so lookups in `ApplyAutoEnrolledProducts` do not depend
            // on the event's collection type.
            ApplyAutoEnrolledProducts(tree, new HashSet<Guid>(e.ProductIds), tenantId);
        }

        /// <summary>
        /// True for exactly six `ProductType` values. Only these carry a tenant in the
        /// auto-enrollment queue key.
        /// </summary>
        private static bool IsIntuneProductType(ProductType productType)
        {
            return productType == ProductType.IntuneApp
                || productType == ProductType.IntuneUpdate
                || productType == ProductType.IntuneCustomApp
                || productType == ProductType.IntuneCustomUpdate
                || productType == ProductType.IntuneWinGetApp
                || productType == ProductType.IntuneWinGetUpdate;
        }

        /// <summary>
        /// Merges IDs into the pending set for `(productType, tenantId)`, creating it on first use.
        /// `UnionWith` collapses duplicates: queuing {1,2} and then {2,3} for the same key leaves
        /// {1,2,3}. The lock guards both the dictionary and the sets inside it.
        /// </summary>
        private void QueueAutoEnrollment(ProductType productType, Guid? tenantId, IEnumerable<Guid> productIds)
        {
            lock (_pendingAutoEnrollmentLock)
            {
                var key = (productType, tenantId);
                if (!_pendingAutoEnrollmentIds.TryGetValue(key, out var pendingProductIds))
                {
                    pendingProductIds = new HashSet<Guid>();
                    _pendingAutoEnrollmentIds[key] = pendingProductIds;
                }

                pendingProductIds.UnionWith(productIds);
            }

            _uiLogger?.LogDebug($"Queued auto-enrollment for {productType}, tenant {tenantId?.ToString() ?? "none"}, until the matching tree is initialized.");
        }

        /// <summary>
        /// Takes the pending set for this tree's type and tenant, applying it when the tree is
        /// bound and re-queuing it otherwise. The tenant is forced to null for types outside
        /// `IsIntuneProductType`, matching the key built in `OnProductsAutoEnrolled`.
        /// </summary>
        private void ReplayPendingAutoEnrollments(ProductTreeViewModel tree, Guid? tenantId)
        {
            var treeTenantId = IsIntuneProductType(tree.ProductType) ? tenantId : null;
            var key = (tree.ProductType, treeTenantId);
            HashSet<Guid> productIds;
            lock (_pendingAutoEnrollmentLock)
            {
                if (!_pendingAutoEnrollmentIds.TryGetValue(key, out productIds))
                {
                    return;
                }

                // Removing the key inside the lock means a second concurrent replay finds nothing
                // and cannot apply the same set twice.
                _pendingAutoEnrollmentIds.Remove(key);
            }

            // Re-queuing uses the same key, so these IDs merge with any that arrived meanwhile.
            if (tree.BindingViewModel?.AllVendors?.Vendors == null)
            {
                QueueAutoEnrollment(tree.ProductType, treeTenantId, productIds);
                return;
            }

            ApplyAutoEnrolledProducts(tree, productIds, treeTenantId);
        }

        /// <summary>
        /// Requires `tree.BindingViewModel.AllVendors.Vendors` to be non-null, and both callers
        /// check this first. Each matching product is selected and its ID added to the baseline set
        /// for the tree's product type, so these selections count as already-saved state.
        /// </summary>
        private void ApplyAutoEnrolledProducts(ProductTreeViewModel tree, HashSet<Guid> productIds, Guid? tenantId)
        {
            // `HasChanges` is restored at the end, so auto-enrollment leaves the tab's dirty flag
            // as it was, whatever selecting and recounting did to it.
            var savedHasChanges = HasChanges;
            var bindingVm = tree.BindingViewModel;
            foreach (var vendorWrapper in bindingVm.AllVendors.Vendors)
            {
                foreach (var productWrapper in vendorWrapper.Products)
                {
                    var productId = productWrapper.Model?.ProductId;
                    if (productId.HasValue && productIds.Contains(productId.Value))
                    {
                        // Only products not yet selected (false or null) are flipped.
                        // Already-selected ones still get a baseline entry.
                        if (productWrapper.Selected != true)
                        {
                            // The `finally` resets the flag even if the setter throws, so the
                            // wrapper does not stay in suppressed mode.
                            productWrapper.SuppressSelectionChanging = true;
                            try
                            {
                                productWrapper.Selected = true;
                            }
                            finally
                            {
                                productWrapper.SuppressSelectionChanging = false;
                            }
                        }

                        // Baseline sets are keyed by `GetSelectionBaselineKey` and created lazily
                        // on the first matching product.
                        var key = GetSelectionBaselineKey(tree.ProductType);
                        if (!_baselineEnabledProductIds.TryGetValue(key, out var baselineProductIds))
                        {
                            baselineProductIds = new HashSet<Guid>();
                            _baselineEnabledProductIds[key] = baselineProductIds;
                        }
                        baselineProductIds.Add(productId.Value);
                    }
                }
            }

            // Runs once after the whole walk rather than for each product.
            UpdateSelectedCount();
            HasChanges = savedHasChanges;
            _uiLogger?.LogInformation($"Updated the live {tree.ProductType} tree after auto-enrolling {productIds.Count} product(s) for tenant {tenantId?.ToString() ?? "none"}.");
        }

        /// <summary>
        /// Runs for a user-driven selection change: it recounts selections and publishes a settings
        /// change. A null product does nothing.
        /// </summary>
        protected void OnProductSelectionChanged(Product product, bool isChecked)
        {
            if (product == null)
            {
                return;
            }

            UpdateSelectedCount();
            PublishSettingsChanged(true);
        }

        /// <summary>
        /// Converts a WPF tree selection into the domain model expected by right-click flows.
        /// </summary>
        private object UnwrapSelectedItem(object selectedItem)
        {
            // The `"AllProducts"` string selection becomes a new `AllVendors` holding the same
            // `Vendor` objects as `Vendors`, or no vendors when `Vendors` is null.
            if (selectedItem is string stringSelection && stringSelection == "AllProducts")
            {
                var allVendors = new AllVendors();
                if (Vendors != null)
                {
                    foreach (var vendor in Vendors)
                    {
                        allVendors.Vendors.Add(vendor);
                    }
                }
                return allVendors;
            }

            if (selectedItem is AllVendorsWrapper allVendorsWrapper)
            {
                return allVendorsWrapper.Model;
            }

            if (selectedItem is VendorWrapper vendorWrapper)
            {
                return vendorWrapper.Model;
            }

            if (selectedItem is ProductWrapper productWrapper)
            {
                return productWrapper.Model;
            }

            // Any other selection, including non-wrapper objects, is returned unchanged.
            return selectedItem;
        }

        /// <summary>
        /// Stamps resolved right-click options onto the Product models, giving products with
        /// pending overlay entries priority, then flushes the custom and WinGet trees and
        /// the product configurations.
        /// </summary>
        protected void FlushOverlayToProducts()
        {
            // With no `Vendors`, this returns before the tree and configuration flushes at the
            // end, so those are skipped too.
            if (Vendors == null)
            {
                return;
            }

            // Only overlay entries for the primary product type and the current tenant are applied
            // in this pass.
            var flushProductType = PrimaryProductType;
            var flushTenantId    = GetTenantId();

            // Resolve all products that have a pending overlay entry.
            var overlaidProductIds = new HashSet<Guid>();
            if (_rcoOverlay.HasPendingEdits)
            {
                foreach (var pair in _rcoOverlay.PendingEntries)
                {
                    // Entries whose `ScopeKey` is not a plain Guid are skipped here, since this
                    // pass handles product-level entries only.
                    if (!Guid.TryParse(pair.Key.ScopeKey, out var productId)) continue;
                    if (pair.Key.ProductType != flushProductType) continue;
                    if (pair.Key.TenantId != flushTenantId) continue;

                    foreach (var vendor in Vendors)
                    {
                        // The first vendor holding the product wins, and the `break` stops the
                        // search for this entry.
                        var product = vendor.Products.FirstOrDefault(p => p.ProductId == productId);
                        if (product != null)
                        {
                            var resolved = _rcoResolver.ResolveForProduct(
                                flushProductType, flushTenantId, productId, vendor.Name, product.McpDefaultEnabled, vendor.VendorId);
                            // The product's existing `ExcludedFromAutoEnroll` overwrites the
                            // resolved value, so flushing never changes that flag. Missing options
                            // count as false.
                            resolved.ExcludedFromAutoEnroll = product.RightClickOptions?.ExcludedFromAutoEnroll ?? false;
                            product.RightClickOptions = resolved;
                            overlaidProductIds.Add(productId);
                            break;
                        }
                    }
                }
            }

            // Re-resolve the remaining enabled or auto-enroll-excluded products so they
            // receive the current resolved values rather than the ones set at load time.
            foreach (var vendor in Vendors)
            {
                foreach (var product in vendor.Products)
                {
                    // A disabled product is skipped unless it is marked excluded from auto-enroll.
                    // Products without a `ProductId` are never re-resolved.
                    if (!product.Enabled && product.RightClickOptions?.ExcludedFromAutoEnroll != true) continue; // disabled — preserve as-is
                    if (product.ProductId.HasValue && overlaidProductIds.Contains(product.ProductId.Value)) continue; // handled by overlay loop above
                    if (product.ProductId.HasValue)
                    {
                        var resolved = _rcoResolver.ResolveForProduct(flushProductType, flushTenantId,
                            product.ProductId.Value, vendor.Name, product.McpDefaultEnabled, vendor.VendorId);
                        resolved.ExcludedFromAutoEnroll = product.RightClickOptions?.ExcludedFromAutoEnroll ?? false;
                        product.RightClickOptions = resolved;
                    }
                }
            }

            // Both trees use the same tenant, but each resolves with its own `ProductType`.
            FlushOverlayToTree(CustomTree, flushTenantId);
            FlushOverlayToTree(WinGetTree, flushTenantId);
            FlushOverlayToConfigurations();
        }

        /// <summary>
        /// Runs the same two passes as `FlushOverlayToProducts` against the models inside a tree's
        /// wrappers. A null or unbound tree is a no-op.
        /// </summary>
        private void FlushOverlayToTree(ProductTreeViewModel tree, Guid? tenantId)
        {
            var allVendors = tree?.BindingViewModel?.AllVendors?.Vendors;
            if (allVendors == null) return;

            var productType = tree.ProductType;

            var overlaidProductIds = new HashSet<Guid>();
            if (_rcoOverlay.HasPendingEdits)
            {
                foreach (var pair in _rcoOverlay.PendingEntries)
                {
                    if (!Guid.TryParse(pair.Key.ScopeKey, out var productId)) continue;
                    if (pair.Key.ProductType != productType) continue;
                    if (pair.Key.TenantId != tenantId) continue;

                    foreach (var vw in allVendors)
                    {
                        // Unwraps to models first, so the resolved options land on the shared
                        // `Product` rather than on the wrapper.
                        var product = vw.Products.Select(pw => pw.Model).FirstOrDefault(p => p.ProductId == productId);
                        if (product != null)
                        {
                            var resolved = _rcoResolver.ResolveForProduct(productType, tenantId, productId, vw.Model.Name, product.McpDefaultEnabled, vw.Model.VendorId);
                            resolved.ExcludedFromAutoEnroll = product.RightClickOptions?.ExcludedFromAutoEnroll ?? false;
                            product.RightClickOptions = resolved;
                            overlaidProductIds.Add(productId);
                            break;
                        }
                    }
                }
            }

            foreach (var vw in allVendors)
            {
                var vendor = vw.Model;
                foreach (var pw in vw.Products)
                {
                    var product = pw.Model;
                    // Same filter as the primary pass: disabled products are kept as they are
                    // unless excluded from auto-enroll.
                    if (!product.Enabled && product.RightClickOptions?.ExcludedFromAutoEnroll != true) continue;
                    if (product.ProductId.HasValue && overlaidProductIds.Contains(product.ProductId.Value)) continue;
                    if (product.ProductId.HasValue)
                    {
                        var resolved = _rcoResolver.ResolveForProduct(productType, tenantId,
                            product.ProductId.Value, vendor.Name, product.McpDefaultEnabled, vendor.VendorId);
                        resolved.ExcludedFromAutoEnroll = product.RightClickOptions?.ExcludedFromAutoEnroll ?? false;
                        product.RightClickOptions = resolved;
                    }
                }
            }
        }

        /// <summary>
        /// Copies pending overlay entries whose scope key decodes to a product and configuration ID
        /// onto that configuration. A clone is assigned rather than the overlay's own instance.
        /// </summary>
        protected void FlushOverlayToConfigurations()
        {
            if (!_rcoOverlay.HasPendingEdits)
                return;

            var flushTenantId = GetTenantId();
            foreach (var pair in _rcoOverlay.PendingEntries)
            {
                if (!AlroRex.Services.ProductTree.ConfigurationOverlayScopeKey.TryDecode(pair.Key.ScopeKey, out var productId, out var configId))
                    continue;

                // Unlike the product passes, this loop does not filter on product type here. The
                // type only steers the lookup in `FindProductForConfigurationFlush`.
                if (pair.Key.TenantId != flushTenantId)
                    continue;

                var product = FindProductForConfigurationFlush(pair.Key.ProductType, productId);
                // An entry is skipped when the product, its configuration list, or the matching
                // `ConfigId` is not found.
                var configuration = product?.AdditionalConfigurations?.FirstOrDefault(config => config.ConfigId == configId);
                if (configuration != null)
                {
                    configuration.RightClickOptions = pair.Value.Clone();
                }
            }
        }

        /// <summary>
        /// Looks in `Vendors` when the type is `PrimaryProductType`, then in `CustomTree`'s wrapped
        /// models when the type matches that tree. If the primary search misses and the type also
        /// matches the custom tree, the search falls through to it. The WinGet tree is not
        /// searched, and null means no match.
        /// </summary>
        private Product FindProductForConfigurationFlush(ProductType productType, Guid productId)
        {
            if (productType == PrimaryProductType && Vendors != null)
            {
                foreach (var vendor in Vendors)
                {
                    var product = vendor.Products.FirstOrDefault(candidate => candidate.ProductId == productId);
                    if (product != null)
                    {
                        return product;
                    }
                }
            }

            var customTree = CustomTree;
            if (customTree != null && productType == customTree.ProductType)
            {
                var customVendors = customTree.BindingViewModel?.AllVendors?.Vendors;
                if (customVendors != null)
                {
                    foreach (var vendor in customVendors)
                    {
                        var product = vendor.Products.Select(wrapper => wrapper.Model).FirstOrDefault(candidate => candidate.ProductId == productId);
                        if (product != null)
                        {
                            return product;
                        }
                    }
                }
            }

            return null;
        }

        // ===== Deferred Tree Helpers =====

        /// <summary>
        /// True when <paramref name="product"/> is flagged as an ARM-only catalog product.
        /// </summary>
        internal static bool IsArmOnlyCatalogProduct(Product product)
        {
            // A null product yields false.
            return product?.IsArmOnlyCatalogProduct == true;
        }

        // True when the existing tree was built with the current multiple-configurations
        // setting and holds exactly the incoming product set, so it can be rebound
        // instead of rebuilt.
        private bool CanRebindTree(ProductTreeViewModel tree, List<Vendor> vendors)
        {
            // The custom and WinGet trees are never rebound, and a null tree or vendor list rules
            // rebinding out.
            if (tree == null ||
                ReferenceEquals(tree, CustomTree) ||
                ReferenceEquals(tree, WinGetTree) ||
                vendors == null)
            {
                return false;
            }

            var bindingVm = tree.BindingViewModel;
            if (bindingVm?.AllVendors?.Vendors == null)
            {
                return false;
            }

            // A tree built with a different multiple-configurations setting must be rebuilt even
            // when its products match.
            if (tree.BuiltWithMultipleConfigurations != _allowMultipleConfigurations)
            {
                return false;
            }

            // Walk the current tree's wrappers, recording each ProductId we see.
            var treeProductIds = new HashSet<Guid>();
            var treeProductCount = 0;
            // Products without a `ProductId` are counted but not recorded, so they can never be
            // matched.
            foreach (var vendorWrapper in bindingVm.AllVendors.Vendors)
            {
                foreach (var productWrapper in vendorWrapper.Products)
                {
                    treeProductCount++;
                    if (productWrapper.Model?.ProductId != null)
                    {
                        treeProductIds.Add(productWrapper.Model.ProductId.Value);
                    }
                }
            }

            // Every productId in the incoming vendors must exist in the tree.
            var incomingProductCount = 0;
            var matchedProductIds = 0;
            // Returns false on the first incoming ID the tree does not hold.
            foreach (var incomingVendor in vendors)
            {
                foreach (var incomingProduct in incomingVendor.Products)
                {
                    incomingProductCount++;
                    if (incomingProduct.ProductId != null)
                    {
                        if (!treeProductIds.Contains(incomingProduct.ProductId.Value))
                        {
                            return false;
                        }
                        matchedProductIds++;
                    }
                }
            }

            // The counts must match so the tree holds no products beyond the incoming ones.
            if (treeProductCount != incomingProductCount)
            {
                return false;
            }
            // A tree {A, product without ID} against incoming {A, product without ID} has equal
            // counts of 2 but only 1 match, so any tree product without an ID blocks rebinding.
            if (matchedProductIds != treeProductCount)
            {
                return false;
            }

            return true;
        }
    }
}
