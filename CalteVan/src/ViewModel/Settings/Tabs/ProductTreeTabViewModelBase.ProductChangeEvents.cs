using System.Linq;
using System.Collections;
using System.Collections.Generic;
using System.Collections.Concurrent;
using System.ComponentModel;
using System.Runtime.CompilerServices;
using System;
using System.Windows;
using System.Windows.Threading;
using AlroRex.Services;
using AlroRex.Services.Interfaces;
using AlroRex.Events;
using AlroRex.Providers.Interfaces;
using AlroRex.Services.ProductTree;
using static PelbeFen.Enums;
using TordeNia;
using CalteVan.ViewModel;
using CalteVan.ViewModel.ProductTree;
using CalteVan.Wrapper;
using velveren.Logger.Extensions;
// Alias to resolve ambiguity with AlroRex.Events
using RoutedEventArgs = System.Windows.RoutedEventArgs;

namespace CalteVan.ViewModel.Settings.Tabs
{
    /// <summary>
    /// Base ViewModel for the product tree tabs.
    /// Contains shared logic for product tree management, filtering, and configuration.
    /// </summary>
    public abstract partial class ProductTreeTabViewModelBase : ViewModelBase
    {
        /// <summary>
        /// Tries to apply a scan result to a single <see cref="Product"/> wrapper, returning
        /// <c>true</c> if the wrapper's <c>Selected</c> value was updated. Delegates the lookup
        /// and update to <see cref="UpdateProductWrapperInTree"/> when the scan membership
        /// differs from the initial selection.
        /// </summary>
        private bool TryApplyScanResultToProduct(
            Product product,
            Vendor vendor,
            HashSet<string> selectedAppNames,
            IDictionary<string, ManagedApp> initiallySelectedApps,
            ProductTreeViewModel currentTree)
        {
            // The scan result and the initial selection are both keyed by product name. Only a
            // disagreement between them touches the wrapper. When they agree, the wrapper keeps
            // whatever state it has now, including edits made since.
            bool shouldBeChecked = selectedAppNames.Contains(product.Name);
            bool wasChecked = initiallySelectedApps.ContainsKey(product.Name);

            // Agreement reports no tree change.
            if (shouldBeChecked == wasChecked)
            {
                return false;
            }

            // Update the tree view to reflect the new checkbox state
            bool currentTreeChanged = UpdateProductWrapperInTree(product, vendor, shouldBeChecked, currentTree);

            return currentTreeChanged;
        }

        /// <summary>
        /// Finds the matching wrapper for a scanned product and sets its <c>Selected</c> state.
        /// Returns <c>true</c> when the wrapper was found and updated.
        /// </summary>
        private bool UpdateProductWrapperInTree(
            Product product,
            Vendor vendor,
            bool shouldBeSelected,
            ProductTreeViewModel currentTree)
        {
            var bindingViewModel = currentTree?.BindingViewModel;
            if (bindingViewModel?.AllVendors?.Vendors == null)
            {
                return false;
            }

            // The lookup below matches on GUIDs only, so a vendor or product without an id cannot
            // be found and is reported as unchanged.
            if (!vendor.VendorId.HasValue || !product.ProductId.HasValue)
            {
                return false;
            }

            var productWrapper = FindProductWrapper(bindingViewModel, vendor.VendorId.Value, product.ProductId.Value);

            if (productWrapper != null)
            {
                productWrapper.Selected = shouldBeSelected;
                _uiLogger?.LogDebug(
                    $"Scan result applied to {currentTree.Title}: {product.Name} -> Selected={shouldBeSelected}");
                return true;
            }

            return false;
        }

        /// <summary>
        /// Locates a <see cref="ProductWrapper"/> by composite key (vendor + product GUID).
        /// Uses GUID matching — never name matching, which would mis-identify peers.
        /// </summary>
        private static ProductWrapper FindProductWrapper(
            ProductTreeBindingViewModelBase bindingViewModel,
            Guid vendorId,
            Guid productId)
        {
            // The first vendor with a matching VendorId wins. The product is searched only under
            // that vendor.
            var vendorWrapper = bindingViewModel.AllVendors.Vendors
                .FirstOrDefault(v => v.Model.VendorId == vendorId);

            return vendorWrapper?.Products
                .FirstOrDefault(p => p.Model.ProductId == productId);
        }
        #region Event Subscription Management

        /// <summary>
        /// Wires <see cref="ProductWrapper_PropertyChanged"/> onto the
        /// <see cref="VendorWrapper"/> and <see cref="ProductWrapper"/> instances
        /// that live inside <paramref name="viewModel"/>'s
        /// <see cref="AllVendorsWrapper"/> tree, and onto the <see cref="AllVendorsWrapper"/> itself.
        /// Safe to call multiple times: guards against a null view model, a null
        /// vendor collection, and duplicate subscriptions per view model via
        /// <see cref="_subscribedBindingViewModels"/>.
        /// </summary>
        /// <param name="viewModel">
        /// The per-tree binding view model. No-op when already
        /// subscribed to this exact instance.
        /// </param>
        protected virtual void SubscribeToProductChanges(ProductTreeBindingViewModelBase viewModel)
        {
            // The null check runs before the set is touched, so a view model whose vendors are not
            // loaded yet is not recorded and can still subscribe later.
            if (viewModel?.AllVendors?.Vendors == null)
            {
                return;
            }

            // Reference-equality guard against subscribing the same view model twice.
            if (!_subscribedBindingViewModels.Add(viewModel))
            {
                return;
            }

            // Only wrappers present at this moment are hooked. Wrappers added afterwards need an
            // unsubscribe and resubscribe of the view model to be covered.
            foreach (VendorWrapper vendor in viewModel.AllVendors.Vendors)
            {
                // Vendor wrappers share the product handler, which tells senders apart by type.
                vendor.PropertyChanged += ProductWrapper_PropertyChanged;

                foreach (ProductWrapper product in vendor.Products)
                {
                    product.PropertyChanged += ProductWrapper_PropertyChanged;
                }
            }

            // The "All Vendors" row at the top of the tree is its own
            // AllVendorsWrapper, outside the Vendors collection. Subscribing
            // here keeps the tenant-wide "Select All Apps" checkbox path
            // correct: without it, the filter index and chip count would
            // miss every product toggled via that row.
            viewModel.AllVendors.PropertyChanged += ProductWrapper_PropertyChanged;
        }

        /// <summary>
        /// Symmetric counterpart to <see cref="SubscribeToProductChanges"/>.
        /// Also removes the view model from <see cref="_subscribedBindingViewModels"/>
        /// so a later subscription re-attaches correctly.
        /// </summary>
        /// <param name="viewModel">The per-tree binding view model.</param>
        protected virtual void UnsubscribeFromProductChanges(ProductTreeBindingViewModelBase viewModel)
        {
            // This takes the same null guard as subscribe, so a view model skipped there is
            // skipped here too.
            if (viewModel?.AllVendors?.Vendors == null)
            {
                return;
            }

            // HashSet.Remove returns false when the view model was never
            // subscribed; skip the detach sweep in that case to keep
            // the call idempotent.
            if (!_subscribedBindingViewModels.Remove(viewModel))
            {
                return;
            }

            foreach (VendorWrapper vendor in viewModel.AllVendors.Vendors)
            {
                vendor.PropertyChanged -= ProductWrapper_PropertyChanged;

                foreach (ProductWrapper product in vendor.Products)
                {
                    product.PropertyChanged -= ProductWrapper_PropertyChanged;
                }
            }

            // Mirror of SubscribeToProductChanges.
            viewModel.AllVendors.PropertyChanged -= ProductWrapper_PropertyChanged;
        }

        /// <summary>
        /// Hooks <see cref="AdvancedFilter_FilterChanged"/> onto the pane's
        /// <see cref="AdvancedFilterPaneViewModel.FilterChanged"/> event.
        /// </summary>
        /// <param name="filterViewModel">
        /// The pane's advanced-filter view model. No-op when null.
        /// </param>
        protected virtual void SubscribeToAdvancedFilterChanges(AdvancedFilterPaneViewModel filterViewModel)
        {
            if (filterViewModel == null)
            {
                return;
            }

            // There is no duplicate guard: each call adds another invocation, so the handler runs
            // once per call until it is removed once per call.
            filterViewModel.FilterChanged += AdvancedFilter_FilterChanged;
        }

        /// <summary>
        /// Symmetric counterpart to <see cref="SubscribeToAdvancedFilterChanges"/>.
        /// </summary>
        /// <param name="filterViewModel">The pane's advanced-filter view model.</param>
        protected virtual void UnsubscribeFromAdvancedFilterChanges(AdvancedFilterPaneViewModel filterViewModel)
        {
            if (filterViewModel == null)
            {
                return;
            }

            filterViewModel.FilterChanged -= AdvancedFilter_FilterChanged;
        }

        /// <summary>
        /// Wires this tab's tree to the filter pane's live, on-demand providers: the enabled
        /// product ids, a product's effective RightClickOptions, and a configuration's
        /// RightClickOptions. The product type is captured here, falling back to
        /// <see cref="PrimaryProductType"/> when the tree is null.
        /// </summary>
        private void ConfigureLiveFilterProviders(AdvancedFilterPaneViewModel filterViewModel, ProductTreeViewModel tree)
        {
            if (filterViewModel == null)
            {
                return;
            }

            // The product wrappers of the tree as it is loaded now, read on each call.
            IEnumerable<ProductWrapper> TreeProducts() =>
                tree?.BindingViewModel?.AllVendors?.Vendors?.SelectMany(vendor => vendor.Products) ?? Enumerable.Empty<ProductWrapper>();

            // The live enabled set counts ALL descendants (no scope flag) so a product wins if
            // any configuration is checked (a partly checked product reads null, not false).
            filterViewModel.LiveEnabledProductIdsProvider = () =>
                new HashSet<Guid>(TreeProducts()
                    .Where(product => product.Selected != false && product.Model.ProductId.HasValue)
                    .Select(product => product.Model.ProductId.Value));

            // The product type is captured at configuration time; the resolver is read on demand
            // so a committed change is seen by the next RefreshFilter.
            var productType = tree?.ProductType ?? PrimaryProductType;
            // Resolves per product id on each call: the resolver takes a pending overlay entry
            // first (keyed by product type, tenant and the product id in "D" format, the same key
            // SyncPendingAutoEnrollExclusion writes through). The tenant id is read per call too.
            filterViewModel.LiveRightClickOptionsProvider = productId =>
            {
                ProductWrapper rcoProduct = TreeProducts().FirstOrDefault(product => product.Model.ProductId == productId);

                // No loaded Product -> an empty RightClickOptions.
                if (rcoProduct == null)
                {
                    return new RightClickOptions();
                }

                return _rcoResolver?.ResolveForProduct(productType, GetTenantId(), productId,
                    rcoProduct.Vendor?.Model?.Name, rcoProduct.Model.McpDefaultEnabled, rcoProduct.Vendor?.Model?.VendorId);
            };

            // One child (Group/Configuration) Product's RightClickOptions by id, looked up on the
            // loaded group product.
            filterViewModel.LiveConfigurationRightClickOptionsProvider = (groupProductId, configurationProductId) =>
                TreeProducts().FirstOrDefault(product => product.Model.ProductId == groupProductId)?.Model
                    .AdditionalConfigurations?.FirstOrDefault(configuration => configuration.ConfigId == configurationProductId)?.RightClickOptions;
        }

        #endregion

        #region Event Handlers

        /// <summary>
        /// Reacts to selection changes on the product, vendor and all-vendors wrappers subscribed by
        /// <see cref="SubscribeToProductChanges"/>: confirms the external-app risk, updates the dirty
        /// flag and the selected count, refreshes the filter indexes, views and stats (deferred for
        /// bulk changes and selection-dependent filters), and publishes product toggles for the scan
        /// window. Auto-enroll exclusion changes are synced to the pending overlay and the group
        /// and vendor indicators.
        /// </summary>
        protected virtual void ProductWrapper_PropertyChanged(object sender, PropertyChangedEventArgs e)
        {
            // Also fires on Configurations: a toggle there changes effective selection
            // without raising Selected on the parent.
            if (e.PropertyName == "Selected" || e.PropertyName == "Configurations")
            {
                // Declining the external-app risk reverts and skips the rest of the refresh.
                if (!ConfirmExternalAppRisk(sender))
                {
                    // A declined change is reverted inside ConfirmExternalAppRisk. Any Selected
                    // change raised during that revert re-enters this handler and passes the
                    // check, because the reverting flag is set. That nested call is what refreshes
                    // the counts for the reverted state.
                    return;
                }

                // Write-ahead: keep the dirty flag in step with the user-facing selection.
                bool hasSelection = HasProductSelectionChanges();
                // The setter is called only when the flag actually changes. Otherwise
                // settings-changed is published directly, so every selection event still announces
                // a change.
                if (hasSelection != HasChanges)
                {
                    HasChanges = hasSelection;
                }
                else
                {
                    PublishSettingsChanged(hasSelection);
                }

                // The count updates synchronously even on the bulk path. The deferred bulk pass
                // recounts and updates it again once the burst settles.
                UpdateSelectedCount();

                // A bulk select-all/deselect-all fires one event per product, so the bulk path
                // is debounced.
                bool isBulkOrVendorSelectAll = sender is AllVendorsWrapper || sender is VendorWrapper;

                if (isBulkOrVendorSelectAll)
                {
                    ScheduleDeferredBulkRebuild(ResolveOwningTree(sender));
                }
                else
                {
                    var changedTree = ResolveOwningTree(sender);

                    // A tree with selection-dependent filters (or an unresolved tree) takes the
                    // debounced refresh.
                    if (changedTree?.FilterViewModel?.HasSelectionDependentFilters != false)
                    {
                        // Null counts as true in the check above, so an unresolved tree or a
                        // missing filter view model also takes this debounced path.
                        ScheduleDeferredSelectionRefresh();
                    }
                    else
                    {
                        // Single-product changes stay synchronous so the filter view reflects
                        // the toggle immediately; scoped to the owning tree when resolvable.
                        if (changedTree != null)
                        {
                            changedTree.FilterViewModel?.RebuildFilterIndexFromLiveState();
                        }
                        else
                        {
                            RebuildAllFilterIndices();
                        }

                        // Views and stats refresh for every tree even when only one index was
                        // rebuilt.
                        RefreshAllFilterViewsAfterSelectionChange();
                        UpdateAllStats();
                    }
                }

                // Publish the change for the scan window tree sync, only on the product branch so vendor-level
                // select-all stays subscriber-silent.
                if (!_suppressTreeProductSelectionEvent
                    && ScanTabTarget.HasValue
                    && sender is ProductWrapper productWrapper
                    && productWrapper.Model?.ProductId is Guid publishedProductId)
                {
                    // Nothing is published while _suppressTreeProductSelectionEvent is set, when
                    // ScanTabTarget is unset, or for a product without an id. An indeterminate
                    // Selected is published as false.
                    EventAggregator?.Publish(new TreeProductSelectionChangedEvent(
                        ScanTabTarget.Value,
                        publishedProductId,
                        productWrapper.Selected ?? false));
                }
            }
            else if (e.PropertyName == "IsExcludedFromAutoEnroll")
            {
                // Toggling a product's "Exclude from Auto-Enroll" flips the vendor parent's tri-state
                // exclude indicator, independent of the Selected propagation above.
                if (sender is ProductWrapper productWrapper)
                {
                    // The pending overlay is synced before the indicators are notified, so they
                    // read the updated entry.
                    SyncPendingAutoEnrollExclusion(productWrapper);
                }

                // All three trees are notified regardless of which tree owns the sender.
                PublicTree?.BindingViewModel?.NotifyGroupViewModelsExcludedFromAutoEnrollChanged();
                CustomTree?.BindingViewModel?.NotifyGroupViewModelsExcludedFromAutoEnrollChanged();
                WinGetTree?.BindingViewModel?.NotifyGroupViewModelsExcludedFromAutoEnrollChanged();
                if (sender is ProductWrapper changedProduct)
                {
                    // Only product senders notify a vendor indicator.
                    changedProduct.Vendor?.NotifyExcludedFromAutoEnrollChanged();
                }
            }
        }

        /// <summary>
        /// Re-applies the product's current <c>ExcludedFromAutoEnroll</c> to
        /// the pending RCO overlay entry when one exists. No-op when no entry exists for
        /// the product or the values already agree.
        /// </summary>
        private void SyncPendingAutoEnrollExclusion(ProductWrapper productWrapper)
        {
            Product product = productWrapper?.Model;
            // Without a ProductId there is no overlay key to look up.
            if (product?.ProductId == null)
            {
                return;
            }

            // Resolve the overlay entry per product, falling back to this tab's type
            // when the owning tree cannot be resolved.
            ProductType productType = ResolveOwningTree(productWrapper)?.ProductType ?? PrimaryProductType;
            // This uses the same "D" format the live provider uses, e.g.
            // "xxxxxxxx-xxxx-xxxx-xxxx-xxxxxxxxxxxx", lowercase with hyphens and no braces, so
            // both read the same overlay key.
            string productIdString = product.ProductId.Value.ToString("D");
            // This only updates an existing pending entry and never creates one. A product with no
            // pending edit is left to the resolver.
            if (!_rcoOverlay.TryGet(productType, GetTenantId(), productIdString, out RightClickOptions pending)
                || pending == null)
            {
                return;
            }

            // A model with no RightClickOptions counts as not excluded.
            bool wrapperValue = product.RightClickOptions?.ExcludedFromAutoEnroll ?? false;
            if (pending.ExcludedFromAutoEnroll == wrapperValue)
            {
                return;
            }

            pending.ExcludedFromAutoEnroll = wrapperValue;
            _uiLogger?.LogDebug(
                $"AB#50015 {TabTitle}: pending auto-enroll exclusion for product {productIdString} synced to {wrapperValue} from the live model.");
        }

        #endregion

        #region Helper Methods

        /// <summary>
        /// Finds the vendor name for a given ProductId from the lookup table.
        /// </summary>
        /// <param name="productId">The ProductId to look up.</param>
        /// <returns>The vendor name, or null if not found.</returns>
        private string FindVendorNameForProduct(Guid productId)
        {
            // A null table or an unknown id gives null rather than throwing.
            if (_productIdToVendorInfo != null &&
                _productIdToVendorInfo.TryGetValue(productId, out var info))
            {
                return info.VendorName;
            }

            return null;
        }

        /// <summary>
        /// Finds the VendorId for a given ProductId from the lookup table.
        /// </summary>
        /// <param name="productId">The ProductId to look up.</param>
        /// <returns>The VendorId, or null if not found.</returns>
        private Guid? FindVendorIdForProduct(Guid productId)
        {
            if (_productIdToVendorInfo != null &&
                _productIdToVendorInfo.TryGetValue(productId, out var info))
            {
                return info.VendorId;
            }

            return null;
        }

        /// <summary>
        /// Catalog default of IsMicrosoftPatch for a product from the lookup table.
        /// </summary>
        private bool FindMcpDefaultEnabled(Guid productId)
        {
            // A null table or an unknown product counts as not enabled by default.
            return _productIdToVendorInfo != null &&
                   _productIdToVendorInfo.TryGetValue(productId, out var info) &&
                   info.HasMcpDefault;
        }

        /// <summary>
        /// Assigns a vendor's resolved RCO to its dict key, stamping the matching VendorId so a
        /// consumer can recover the vendor from VendorId without a name lookup (two vendors can
        /// share a name).
        /// </summary>
        protected static void StampAndStoreVendorRco(
            Dictionary<string, RightClickOptions> dict,
            Vendor vendor,
            RightClickOptions resolvedRco)
        {
            // This mutates the passed RightClickOptions. With two vendors of the same Name, the
            // later call replaces the entry, and its VendorId shows which vendor holds it.
            resolvedRco.VendorId = vendor.VendorId;
            dict[vendor.Name] = resolvedRco;
        }

        /// <summary>
        /// Assigns the <c>AllVendors</c> pseudo-vendor's resolved RCO, pinned to the sentinel
        /// <see cref="AllVendors.AllVendorsId"/> VendorId.
        /// </summary>
        protected static void StampAndStoreAllVendorsRco(
            Dictionary<string, RightClickOptions> dict,
            RightClickOptions resolvedRco)
        {
            // This always uses the fixed "AllVendors" key and the sentinel id, whatever was
            // stamped on the instance before.
            resolvedRco.VendorId = AllVendors.AllVendorsId;
            dict["AllVendors"] = resolvedRco;
        }

        /// <summary>
        /// Rebuilds the per-vendor resolved-options dict for a product-type tree via the
        /// resolver: one entry for AllVendors and one per vendor.
        /// Best-effort — exceptions drop to an empty RCO and continue.
        /// </summary>
        protected void RebuildRcoDict(
            Dictionary<string, RightClickOptions> dict,
            ProductType productType,
            Guid? tenantId,
            IEnumerable<Vendor> vendors)
        {
            RightClickOptions allVendorsRcoResolver;
            try
            {
                // Everything is resolved into a scratch dictionary first. The target dictionary is
                // cleared and refilled only after every resolver call has returned.
                allVendorsRcoResolver = _rcoResolver.ResolveForAllVendors(productType, tenantId);
            }
            catch (Exception exception)
            {
                _uiLogger?.LogException($"while resolving AllVendors RCO for {productType}", exception);
                allVendorsRcoResolver = new RightClickOptions();
            }

            var resolvedPerVendor = new Dictionary<string, RightClickOptions>();
            // The vendor sequence is enumerated twice, here and in the refill loop, so a lazy
            // sequence is evaluated twice.
            foreach (Vendor vendor in vendors)
            {
                try
                {
                    resolvedPerVendor[vendor.Name] =
                        _rcoResolver.ResolveForVendor(productType, tenantId, vendor.Name, vendor.VendorId);
                }
                catch (Exception exception)
                {
                    _uiLogger?.LogException($"while resolving vendor RCO for '{vendor.Name}' ({productType})", exception);
                    // A failed vendor still gets an entry, an empty RightClickOptions, so every
                    // vendor ends up in the dictionary.
                    resolvedPerVendor[vendor.Name] = new RightClickOptions();
                }
            }

            // The AllVendors entry is stored first, then one entry per vendor in sequence order.
            dict.Clear();
            StampAndStoreAllVendorsRco(dict, allVendorsRcoResolver);
            foreach (Vendor vendor in vendors)
            {
                if (resolvedPerVendor.TryGetValue(vendor.Name, out var resolvedRcoStamp))
                {
                    StampAndStoreVendorRco(dict, vendor, resolvedRcoStamp);
                }
            }
        }

        /// <summary>
        /// Rebuilds the filter index for ALL trees. Use sparingly - prefer rebuilding only the affected tree.
        /// </summary>
        private void RebuildAllFilterIndices()
        {
            foreach (var tree in _productTreeViewModels)
            {
                tree.FilterViewModel?.RebuildFilterIndexFromLiveState();
            }
        }

        /// <summary>
        /// Refreshes filters for ALL trees. Use sparingly - prefer refreshing only the affected tree.
        /// </summary>
        private void RefreshAllFilterViews()
        {
            foreach (var tree in _productTreeViewModels)
            {
                tree.BindingViewModel?.RefreshFilter();
            }
        }

        /// <summary>
        /// Refreshes filters for all trees after a SELECTION change.
        /// </summary>
        private void RefreshAllFilterViewsAfterSelectionChange()
        {
            foreach (var tree in _productTreeViewModels)
            {
                tree.BindingViewModel?.RefreshAfterSelectionChange();
            }
        }

        /// <summary>
        /// Updates stats for all trees.
        /// </summary>
        private void UpdateAllStats()
        {
            foreach (var tree in _productTreeViewModels)
            {
                tree.BindingViewModel?.UpdateStats();
            }
        }

        /// <summary>
        /// Schedules the debounced bulk recount + filter + stats pass on the UI dispatcher.
        /// <para>
        /// Each event only bumps a generation and queues one <see cref="DispatcherPriority.Background"/>
        /// pass; a queued pass whose generation is stale when it runs aborts, so only the
        /// trailing edge of an event burst runs the pass. The pass first recounts every tree's
        /// selection from the settled wrapper state, then updates the selected count, rebuilds
        /// the filter index, refreshes the filter views and updates the stats.
        /// </para>
        /// </summary>
        /// <param name="changedTree">
        /// The tree that owns the changed product. The index rebuild runs against it when
        /// available; <c>null</c> falls back to rebuilding all trees.
        /// </param>
        private void ScheduleDeferredBulkRebuild(ProductTreeViewModel changedTree = null)
        {
            // Each event bumps the generation and queues its own pass; a pass compares against the
            // field when it runs. For example, three events in a burst set it to 1, 2 and 3, so
            // passes 1 and 2 see 3 and return, and only pass 3 does the work.
            int generation = ++_bulkRebuildGeneration;

            // With no Application or dispatcher, nothing is queued and the pass never runs.
            Application.Current?.Dispatcher?.InvokeAsync(() =>
            {
                if (_bulkRebuildGeneration != generation)
                {
                    return;
                }

                // Recount runs before UpdateSelectedCount so the count reads the settled per-tree
                // totals rather than the mid-burst values.
                foreach (var tree in _productTreeViewModels)
                {
                    tree.BindingViewModel?.RecountSelectedAfterBulkChange();
                }

                UpdateSelectedCount();

                // The tree is the one captured by the surviving pass, which is the last event's.
                // Trees touched only by earlier events in the same burst are not rebuilt here.
                if (changedTree?.FilterViewModel != null)
                {
                    changedTree.FilterViewModel.RebuildFilterIndexFromLiveState();
                }
                else
                {
                    RebuildAllFilterIndices();
                }

                RefreshAllFilterViewsAfterSelectionChange();
                UpdateAllStats();
            }, DispatcherPriority.Background);
        }

        /// <summary>
        /// Schedules the debounced single-product <see cref="RebuildAllFilterIndices"/> +
        /// <see cref="RefreshAllFilterViewsAfterSelectionChange"/> + <see cref="UpdateAllStats"/>
        /// pass on the UI dispatcher.
        /// <para>
        /// Each call bumps a generation; a queued pass whose generation is stale when it runs
        /// aborts, so only the trailing edge of an event burst runs the work. When the current
        /// application dispatcher is not the UI dispatcher, the pass runs immediately.
        /// </para>
        /// </summary>
        private void ScheduleDeferredSelectionRefresh()
        {
            int generation = ++_selectionRefreshGeneration;

            Dispatcher dispatcher = Application.Current?.Dispatcher;
            // Off the UI dispatcher, or with no Application at all, the work runs synchronously.
            // The generation was bumped just above, so its own guard passes.
            if (dispatcher != _uiDispatcher)
            {
                ExecuteDeferredSelectionRefresh(generation);
                return;
            }

            // Background priority lets queued input and render work go first, so a burst of events
            // collapses into one trailing pass.
            dispatcher.InvokeAsync(() => ExecuteDeferredSelectionRefresh(generation), DispatcherPriority.Background);
        }

        /// <summary>Generation-guarded body of the deferred selection-refresh work item.</summary>
        private void ExecuteDeferredSelectionRefresh(int generation)
        {
            if (_selectionRefreshGeneration != generation)
            {
                return;
            }

            // The debounced path always rebuilds every tree's index, not just the owning tree's.
            RebuildAllFilterIndices();
            RefreshAllFilterViewsAfterSelectionChange();
            UpdateAllStats();
        }

        /// <summary>
        /// Resolves the <see cref="ProductTreeViewModel"/> that owns a changed selection
        /// <paramref name="sender"/> by identity-matching the sender's <see cref="AllVendorsWrapper"/>
        /// against each tree's <c>BindingViewModel.AllVendors</c>. Returns <c>null</c> when the
        /// sender does not resolve to a tab tree.
        /// </summary>
        /// <param name="sender">
        /// The property-changed sender: a <see cref="ProductWrapper"/>, the sibling
        /// <see cref="VendorWrapper"/>, or the tenant-wide <see cref="AllVendorsWrapper"/>.
        /// </param>
        private ProductTreeViewModel ResolveOwningTree(object sender)
        {
            // The sender is tried as a product (through its vendor), then as a vendor, then as the
            // all-vendors row. Ownership is by reference, so a wrapper from a tree no longer bound
            // to a tab resolves to null.
            AllVendorsWrapper owningVendors = (sender as ProductWrapper)?.Vendor?.AllVendors
                                              ?? (sender as VendorWrapper)?.AllVendors
                                              ?? (sender as AllVendorsWrapper);
            if (owningVendors == null)
            {
                return null;
            }

            return _productTreeViewModels
                .FirstOrDefault(tree => ReferenceEquals(tree.BindingViewModel?.AllVendors, owningVendors));
        }

        /// <summary>
        /// Acknowledges the external-app risk disclaimer once per tab entry. A confirmed
        /// acknowledgement lets the selection proceed; a declined one reverts the selection change
        /// and returns false so the caller skips the rest of its selection refresh. Only selections
        /// becoming checked in the WinGet tree prompt.
        /// </summary>
        private bool ConfirmExternalAppRisk(object sender)
        {
            // The guard order checks the cheap flags before ResolveOwningTree scans the trees. The
            // reverting flag keeps events raised by RevertSelection from prompting again.
            // Unchecking never prompts, and only senders owned by WinGetTree do.
            if (_externalAppRiskAcknowledged || _revertingExternalAppSelection
                || _suppressTreeProductSelectionEvent || WinGetTree == null
                || IsProgrammaticSelection(sender) || !IsBecomingSelected(sender)
                || !ReferenceEquals(ResolveOwningTree(sender), WinGetTree))
            {
                return true;
            }

            var confirmation = MessageDialogService.ShowWarning(
                "This app is sourced from an external catalog and does not go through the same " +
                "validation, security checks, or quality controls as apps in the RallaTix catalog. " +
                "As a result, its security, behavior, and reliability cannot be guaranteed.\n\n" +
                $"Technical support for external apps is limited. [See what's covered]({ExternalAppsSupportStatementUrl})\n\n" +
                "Do you want to continue?",
                "Risk of External App",
                MessageDialogButton.YesNo,
                ExternalAppsSupportStatementUrl,
                true);

            // Any result other than Yes, including closing the dialog, counts as a decline.
            if (confirmation == MessageDialogResult.Yes)
            {
                // The flag stays set after a Yes, so later selections pass without a prompt until
                // it is cleared elsewhere.
                _externalAppRiskAcknowledged = true;
                _uiLogger?.LogInformation($"{TabTitle} tab: the external app risk was acknowledged.");
                return true;
            }

            _uiLogger?.LogInformation(
                $"{TabTitle} tab: the external app risk was declined, so the selection is reverted.");
            // The revert happens before returning false, so the caller skips its refresh for the
            // declined change.
            RevertSelection(sender);
            return false;
        }

        /// <summary>
        /// A null (indeterminate) Selected counts as not becoming selected. Senders of any other
        /// type return false.
        /// </summary>
        private static bool IsBecomingSelected(object sender)
        {
            if (sender is ProductWrapper product)
            {
                return product.Selected == true;
            }

            if (sender is VendorWrapper vendor)
            {
                return vendor.Selected == true;
            }

            if (sender is AllVendorsWrapper allVendors)
            {
                return allVendors.Selected == true;
            }

            return false;
        }

        /// <summary>
        /// True when the product wrapper's selection change is flagged as programmatic
        /// (<see cref="ProductWrapper.SuppressSelectionChanging"/>) and must not trigger the
        /// external-app risk disclaimer. Only product wrappers carry the flag.
        /// </summary>
        private static bool IsProgrammaticSelection(object sender)
        {
            // Vendor and all-vendors senders never count as programmatic.
            return sender is ProductWrapper product && product.SuppressSelectionChanging;
        }

        /// <summary>Reverts a declined external-app selection change by clearing the selection.</summary>
        private void RevertSelection(object sender)
        {
            // The flag is set before any wrapper changes so re-entrant events skip the prompt. The
            // finally clears it even when a revert step throws. Exceptions are logged and
            // swallowed, so a failed revert can leave part of the selection in place.
            _revertingExternalAppSelection = true;
            try
            {
                if (sender is ProductWrapper product)
                {
                    product.Selected = false;
                }
                else if (sender is VendorWrapper vendor)
                {
                    vendor.SetIsSelectedBulk(false);
                    vendor.VerifyCheckState();
                }
                else if (sender is AllVendorsWrapper allVendors)
                {
                    // The sender already passed the owning-tree check, so only this tree's vendors
                    // are cleared.
                    foreach (VendorWrapper vendorWrapper in allVendors.Vendors)
                    {
                        vendorWrapper.SetIsSelectedBulk(false);
                    }

                    allVendors.VerifyCheckState();
                }
            }
            catch (Exception exception)
            {
                _uiLogger?.LogException("while reverting a declined external app selection", exception);
            }
            finally
            {
                _revertingExternalAppSelection = false;
            }
        }

        #region Active Filter Clearing

        /// <summary>
        /// <see cref="AdvancedFilterPaneViewModel.FilterChanged"/> subscriber. Base is a no-op.
        /// </summary>
        protected virtual void AdvancedFilter_FilterChanged(object sender, FilterChangedEventArgs e)
        {
        }

        #endregion

        /// <summary>
        /// Refreshes the tree's <see cref="ProductGridBindingViewModel"/>, using the
        /// FilterChanged payload to decide which grid refresh path to invoke.
        /// <para>
        /// With a selection-only payload, calls
        /// <see cref="ProductGridBindingViewModel.RefreshAfterSelectionOrFlagsChange"/> with the
        /// payload's scope flags. Otherwise runs a full
        /// <see cref="ProductGridBindingViewModel.RefreshFilter"/>.
        /// </para>
        /// </summary>
        /// <param name="tree">
        /// The tree whose BindingViewModel hosts the target Product grid. No-op when null
        /// or when the tree has no BindingViewModel.
        /// </param>
        /// <param name="e">
        /// Filter-change payload from the pane event. When null, falls back to a full RefreshFilter.
        /// </param>
        protected void RefreshTreeForFilterChange(ProductTreeViewModel tree, FilterChangedEventArgs e)
        {
            ProductGridBindingViewModel binding = tree?.BindingViewModel;
            if (binding == null)
            {
                return;
            }

            // A null payload takes the full RefreshFilter path.
            bool isSelectionTriggered = e != null && e.SelectionOnly;

            if (isSelectionTriggered)
            {
                binding.RefreshAfterSelectionOrFlagsChange(
                    e.CheckSelectionDependentFilters,
                    e.CheckFlagDependentFilters);
            }
            else
            {
                binding.RefreshFilter();
            }
        }

        #endregion
    }
}
