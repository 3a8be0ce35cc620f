using AlroRex.Events;
using static PelbeFen.Enums;
using TordeNia;
using CalteVan.ViewModel.ProductTree;
using CalteVan.Wrapper;
using velveren.Logger.Extensions;
using System;
using System.Collections.Generic;
using System.ComponentModel;
using System.Linq;
using System.Windows;
using System.Windows.Threading;
using Application = System.Windows.Application;

namespace CalteVan.ViewModel.Settings.Tabs;

public abstract partial class ProductTreeTabViewModelBase : ViewModelBase
{
    /// <summary>
    /// Applies a scan result to a single product when the scanned state differs from the initially selected state.
    /// </summary>
    private bool TryApplyScanResultToProduct(Product product, Vendor vendor, HashSet<string> selectedAppNames, IDictionary<string, ManagedApp> initiallySelectedApps, ProductTreeViewModel currentTree)
    {
        bool isSelectedByScan = selectedAppNames.Contains(product.Name);
        bool wasInitiallySelected = initiallySelectedApps.ContainsKey(product.Name);
        // Only a disagreement with the initial state counts as a change; this leaves untouched
        // products that the scan confirms, and any later edits the user made to them.
        if (isSelectedByScan == wasInitiallySelected)
        {
            return false;
        }

        return UpdateProductWrapperInTree(product, vendor, isSelectedByScan, currentTree);
    }

    /// <summary>
    /// Sets the selection of the matching product wrapper in the supplied tree. Returns false when the product is not found.
    /// </summary>
    private bool UpdateProductWrapperInTree(Product product, Vendor vendor, bool shouldBeSelected, ProductTreeViewModel currentTree)
    {
        if (currentTree?.BindingViewModel?.AllVendors?.Vendors is null)
        {
            return false;
        }

        // A product or vendor without an id cannot be matched in the tree and is reported as not
        // applied.
        if (vendor.VendorId is not Guid vendorId || product.ProductId is not Guid productId)
        {
            return false;
        }

        var productWrapper = FindProductWrapper(currentTree.BindingViewModel, vendorId, productId);
        if (productWrapper is null)
        {
            return false;
        }

        productWrapper.Selected = shouldBeSelected;
        _uiLogger?.LogDebug($"Scan result applied to {currentTree.Title}: {product.Name} -> Selected={shouldBeSelected}");
        return true;
    }

    private static ProductWrapper FindProductWrapper(ProductTreeBindingViewModelBase bindingViewModel, Guid vendorId, Guid productId)
    {
        // Matching is done by id, not by name, so renamed wrappers still resolve.
        var vendorWrapper = bindingViewModel.AllVendors.Vendors.FirstOrDefault(v => v.Model.VendorId == vendorId);
        if (vendorWrapper is null)
        {
            return null;
        }

        return vendorWrapper.Products.FirstOrDefault(p => p.Model.ProductId == productId);
    }

    /// <summary>
    /// Stamps the vendor's id onto the resolved options and stores them under the vendor's name.
    /// </summary>
    protected static void StampAndStoreVendorRco(Dictionary<string, RightClickOptions> dict, Vendor vendor, RightClickOptions resolvedRco)
    {
        resolvedRco.VendorId = vendor.VendorId;
        dict[vendor.Name] = resolvedRco;
    }

    /// <summary>
    /// Stamps the All Vendors id onto the resolved options and stores them under the "AllVendors" key.
    /// </summary>
    protected static void StampAndStoreAllVendorsRco(Dictionary<string, RightClickOptions> dict, RightClickOptions resolvedRco)
    {
        resolvedRco.VendorId = AllVendors.AllVendorsId;
        // The "AllVendors" key lives in the same dictionary as vendor names, so a vendor literally
        // named "AllVendors" would overwrite it.
        dict["AllVendors"] = resolvedRco;
    }

    /// <summary>
    /// Resolves the All Vendors and per-vendor RightClickOptions and stores them in the supplied dictionary, keyed by vendor name.
    /// Clears and repopulates the passed dict rather than reassigning, so callers keep observing the tab's live state.
    /// </summary>
    protected void RebuildRcoDict(Dictionary<string, RightClickOptions> dict, ProductType productType, Guid? tenantId, IEnumerable<Vendor> vendors)
    {
        RightClickOptions allVendorsOptions;
        try
        {
            allVendorsOptions = _rcoResolver.ResolveForAllVendors(productType, tenantId);
        }
        catch (Exception ex)
        {
            _uiLogger?.LogException($"while resolving AllVendors RCO for {productType}", ex, "");
            allVendorsOptions = new RightClickOptions();
        }

        var perVendorResolved = new Dictionary<string, RightClickOptions>();
        foreach (var vendor in vendors)
        {
            try
            {
                perVendorResolved[vendor.Name] = _rcoResolver.ResolveForVendor(productType, tenantId, vendor.Name, vendor.VendorId);
            }
            catch (Exception ex)
            {
                _uiLogger?.LogException($"while resolving vendor RCO for '{vendor.Name}' ({productType})", ex, "");
                perVendorResolved[vendor.Name] = new RightClickOptions();
            }
        }

        // Both the global and per-vendor resolutions run into locals before the dict is cleared,
        // so observers never see it half-built, and a resolver failure yields default options
        // rather than a missing key.
        dict.Clear();
        StampAndStoreAllVendorsRco(dict, allVendorsOptions);

        foreach (var vendor in vendors)
        {
            // Vendors that share a name collapse to one entry; the last one resolved wins and is
            // stamped with that vendor's id.
            if (perVendorResolved.TryGetValue(vendor.Name, out var vendorOptions))
            {
                StampAndStoreVendorRco(dict, vendor, vendorOptions);
            }
        }
    }

    /// <summary>
    /// Resolves the vendor display name for a given ProductId, or null if the product is not present in this tab.
    /// </summary>
    private string FindVendorNameForProduct(Guid productId)
    {
        return _productIdToVendorInfo != null && _productIdToVendorInfo.TryGetValue(productId, out var info)
            ? info.VendorDisplayName
            : null;
    }

    /// <summary>
    /// Resolves the enrolled parent VendorId for a given ProductId, or null when the product is unknown to this tab or has no enrolled parent.
    /// </summary>
    private Guid? FindVendorIdForProduct(Guid productId)
    {
        return _productIdToVendorInfo != null && _productIdToVendorInfo.TryGetValue(productId, out var info)
            ? info.VendorId
            : null;
    }

    /// <summary>
    /// Resolves whether a given ProductId should be pre-selected when first surfaced. Returns false for products
    /// unknown to this tab and false for !DefaultEnabled products.
    /// </summary>
    private bool FindMcpDefaultEnabled(Guid productId)
    {
        return _productIdToVendorInfo != null
            && _productIdToVendorInfo.TryGetValue(productId, out var info)
            && info.DefaultEnabled;
    }

    /// <summary>
    /// Subscribes to per-product selection events on the supplied catalog tree's AllVendors so the tab can refresh its filter view and selected-count badge as the
    /// user toggles rows.
    /// </summary>
    protected virtual void SubscribeToProductChanges(ProductTreeBindingViewModelBase viewModel)
    {
        if (viewModel?.AllVendors?.Vendors is null)
        {
            return;
        }

        // The set makes subscribing idempotent per binding view model; a second call would
        // otherwise attach every handler twice and double each notification.
        if (!_subscribedBindingViewModels.Add(viewModel))
        {
            return;
        }

        foreach (var vendor in viewModel.AllVendors.Vendors)
        {
            vendor.PropertyChanged += ProductWrapper_PropertyChanged;

            foreach (var product in vendor.Products)
            {
                product.PropertyChanged += ProductWrapper_PropertyChanged;
            }
        }
        // The AllVendors wrapper is subscribed as well, so the global select-all toggle also
        // reaches ProductWrapper_PropertyChanged.
        viewModel.AllVendors.PropertyChanged += ProductWrapper_PropertyChanged;
    }

    /// <summary>
    /// Unsubscribes from per-product selection events on the supplied catalog tree's AllVendors. Symmetric with SubscribeToProductChanges.
    /// </summary>
    protected virtual void UnsubscribeFromProductChanges(ProductTreeBindingViewModelBase viewModel)
    {
        if (viewModel?.AllVendors?.Vendors is null)
        {
            return;
        }

        // Removal is skipped for a view model that was never registered, keeping the set and the
        // event handlers in step.
        if (!_subscribedBindingViewModels.Remove(viewModel))
        {
            return;
        }

        foreach (var vendor in viewModel.AllVendors.Vendors)
        {
            vendor.PropertyChanged -= ProductWrapper_PropertyChanged;

            foreach (var product in vendor.Products)
            {
                product.PropertyChanged -= ProductWrapper_PropertyChanged;
            }
        }
        viewModel.AllVendors.PropertyChanged -= ProductWrapper_PropertyChanged;
    }

    /// <summary>
    /// Updates change state, counts and filters whenever the user toggles Selected or Configurations on any product or vendor.
    /// </summary>
    protected virtual void ProductWrapper_PropertyChanged(object sender, PropertyChangedEventArgs e)
    {
        if (e.PropertyName == nameof(ProductWrapper.Selected) || e.PropertyName == nameof(ProductWrapper.Configurations))
        {
            // Veto an external app selection with the support-statement warning before the dirty flag, recount and filter refresh run.
            if (!ConfirmExternalAppRisk(sender))
            {
                return;
            }

            var dirty = HasProductSelectionChanges();
            // Assigning an unchanged HasChanges would raise nothing, so the else branch publishes
            // explicitly and every toggle still reaches settings listeners.
            if (dirty != HasChanges)
            {
                HasChanges = dirty;
            }
            else
            {
                // Same-value republish: HasChanges did not change, so publish the settings change explicitly.
                PublishSettingsChanged(dirty);
            }

            UpdateSelectedCount();
            // A vendor or global toggle fires once per affected row; routing these to a
            // generation-counted deferred pass turns N notifications into a single recount and
            // rebuild.
            var sourceIsBulkScope = sender is AllVendorsWrapper || sender is VendorWrapper;
            if (sourceIsBulkScope)
            {
                // A vendor-wide or global select/deselect changes selection across many apps at once. Schedule a single deferred rebuild
                // on the tree that owns the sender rather than rebuilding per row.
                ScheduleDeferredBulkRebuild(ResolveOwningTree(sender));
            }
            else
            {
                var owningTree = ResolveOwningTree(sender);
                // An unknown owner or missing filter pane counts as having selection-dependent
                // filters, which takes the deferred path that rebuilds every tree.
                var checkSelectionFilters = owningTree?.FilterViewModel?.HasSelectionDependentFilters ?? true;
                if (checkSelectionFilters)
                {
                    // Coalesce per-item selection toggles after the debounce.
                    ScheduleDeferredSelectionRefresh();
                }
                else
                {
                    // No selection-dependent filters: rebuild the owning tree's filter index (or all of them when the owner is unknown) and refresh right away.
                    if (owningTree is not null)
                    {
                        owningTree.FilterViewModel?.RebuildFilterIndexFromLiveState();
                    }
                    else
                    {
                        RebuildAllFilterIndices();
                    }
                    RefreshAllFilterViewsAfterSelectionChange();
                    UpdateAllStats();
                }
            }

            // Only product rows publish, never vendor or global rows, and a null Selected is sent
            // as false.
            if (!_suppressTreeProductSelectionEvent && ScanTabTarget is { } scanTabTarget && sender is ProductWrapper productSource && productSource.Model?.ProductId is Guid productId)
            {
                // Publish the new selection state so other views can mirror it.
                EventAggregator?.Publish(new TreeProductSelectionChangedEvent(scanTabTarget, productId, productSource.Selected ?? false));
            }
        }
        else if (e.PropertyName == nameof(ProductWrapper.IsExcludedFromAutoEnroll))
        {
            if (sender is ProductWrapper toggledProduct)
            {
                // Persist the toggle onto the pending right-click options of the product's own tree.
                SyncPendingAutoEnrollExclusion(toggledProduct);
            }
            // Group view models of all three trees are notified, since the toggled product's owner
            // is not resolved here.
            PublicTree?.BindingViewModel?.NotifyGroupViewModelsExcludedFromAutoEnrollChanged();
            CustomTree?.BindingViewModel?.NotifyGroupViewModelsExcludedFromAutoEnrollChanged();
            WinGetTree?.BindingViewModel?.NotifyGroupViewModelsExcludedFromAutoEnrollChanged();

            // Re-verify the toggled product's vendor row. Vendor may be null.
            if (sender is ProductWrapper toggled)
            {
                toggled.Vendor?.NotifyExcludedFromAutoEnrollChanged();
            }
        }
    }

    /// <summary>
    /// Persists an auto-enroll exclusion toggle into the pending right-click options of the product's owning tree.
    /// </summary>
    private void SyncPendingAutoEnrollExclusion(ProductWrapper productWrapper)
    {
        var product = productWrapper?.Model;
        if (product?.ProductId is not Guid productId)
        {
            return;
        }

        // A product whose tree cannot be found falls back to the tab's primary product type when
        // looking up pending options.
        ProductType owningType = ResolveOwningTree(productWrapper)?.ProductType ?? PrimaryProductType;
        // The "D" format (hyphenated, no braces) must match the key format used when the overlay
        // entries were stored.
        string productIdKey = productId.ToString("D");
        // Only products that already have pending options are synced; none is created here.
        if (!_rcoOverlay.TryGet(owningType, GetTenantId(), productIdKey, out var pending) || pending is null)
        {
            return;
        }

        // Mirror the live model's auto-enroll state onto the pending options.
        bool excludedFromAutoEnroll = product.RightClickOptions?.ExcludedFromAutoEnroll ?? false;
        // Returns early when nothing changed, so no redundant debug line is logged.
        if (pending.ExcludedFromAutoEnroll == excludedFromAutoEnroll)
        {
            return;
        }

        pending.ExcludedFromAutoEnroll = excludedFromAutoEnroll;
        _uiLogger?.LogDebug($"AB#50015 {TabTitle}: pending auto-enroll exclusion for product {productIdKey} synced to {excludedFromAutoEnroll} from the live model.");
    }

    /// <summary>
    /// Subscribes the tab to filter-change events from a single AdvancedFilterPaneViewModel.
    /// </summary>
    protected virtual void SubscribeToAdvancedFilterChanges(AdvancedFilterPaneViewModel filterViewModel)
    {
        if (filterViewModel is not null)
        {
            filterViewModel.FilterChanged += AdvancedFilter_FilterChanged;
        }
    }

    /// <summary>
    /// Unsubscribes the tab from filter-change events from a single AdvancedFilterPaneViewModel. Symmetric with the Subscribe method.
    /// </summary>
    protected virtual void UnsubscribeFromAdvancedFilterChanges(AdvancedFilterPaneViewModel filterViewModel)
    {
        if (filterViewModel is not null)
        {
            filterViewModel.FilterChanged -= AdvancedFilter_FilterChanged;
        }
    }

    private void RebuildAllFilterIndices()
    {
        foreach (var tree in _productTreeViewModels)
        {
            tree.FilterViewModel?.RebuildFilterIndexFromLiveState();
        }
    }

    private void RefreshAllFilterViews()
    {
        foreach (var tree in _productTreeViewModels)
        {
            tree.BindingViewModel?.RefreshFilter();
        }
    }

    private void RefreshAllFilterViewsAfterSelectionChange()
    {
        foreach (var tree in _productTreeViewModels)
        {
            tree.BindingViewModel?.RefreshAfterSelectionChange();
        }
    }

    private void UpdateAllStats()
    {
        foreach (var tree in _productTreeViewModels)
        {
            tree.BindingViewModel?.UpdateStats();
        }
    }

    /// <summary>
    /// Schedules a single recount and filter rebuild after a bulk selection change. Only the latest scheduled pass runs.
    /// </summary>
    private void ScheduleDeferredBulkRebuild(ProductTreeViewModel changedTree = null)
    {
        // Each call bumps the generation; a queued pass whose captured value is no longer current
        // returns at once, so only the last of a burst does the work.
        int generation = ++_bulkRebuildGeneration;
        // With no Application or dispatcher nothing is queued and the bulk rebuild never runs.
        Application.Current?.Dispatcher?.InvokeAsync(() =>
        {
            if (_bulkRebuildGeneration != generation)
            {
                return;
            }

            foreach (var tree in _productTreeViewModels)
            {
                tree.BindingViewModel?.RecountSelectedAfterBulkChange();
            }

            UpdateSelectedCount();
            if (changedTree?.FilterViewModel is not null)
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
    /// Schedules a filter refresh after a per-item selection toggle. Runs immediately when not on the UI dispatcher.
    /// </summary>
    private void ScheduleDeferredSelectionRefresh()
    {
        // The generation is bumped even on the synchronous path, which invalidates any pass
        // already queued on the UI dispatcher.
        int generation = ++_selectionRefreshGeneration;
        var dispatcher = Application.Current?.Dispatcher;
        // When the current application dispatcher is not the one captured in _uiDispatcher, for
        // example when both are null, the refresh runs synchronously instead of being queued.
        if (!ReferenceEquals(dispatcher, _uiDispatcher))
        {
            ExecuteDeferredSelectionRefresh(generation);
            return;
        }

        dispatcher.InvokeAsync(() => ExecuteDeferredSelectionRefresh(generation), DispatcherPriority.Background);
    }

    private void ExecuteDeferredSelectionRefresh(int generation)
    {
        // Stale passes are dropped, so five quick toggles end in one rebuild, not five.
        if (_selectionRefreshGeneration != generation)
        {
            return;
        }

        RebuildAllFilterIndices();
        RefreshAllFilterViewsAfterSelectionChange();
        UpdateAllStats();
    }

    /// <summary>
    /// Finds the tree whose AllVendors holds the sender, or null when it cannot be determined.
    /// </summary>
    private ProductTreeViewModel ResolveOwningTree(object sender)
    {
        AllVendorsWrapper allVendors;
        if (sender is ProductWrapper product)
        {
            allVendors = product.Vendor?.AllVendors;
        }
        else if (sender is VendorWrapper vendor)
        {
            allVendors = vendor.AllVendors;
        }
        else if (sender is AllVendorsWrapper allVendorsWrapper)
        {
            allVendors = allVendorsWrapper;
        }
        else
        {
            return null;
        }

        if (allVendors is null)
        {
            return null;
        }

        // Ownership is decided by reference identity of the AllVendors wrapper; a detached row
        // with no vendor resolves to null.
        return _productTreeViewModels.FirstOrDefault(t => ReferenceEquals(t.BindingViewModel?.AllVendors, allVendors));
    }

    /// <summary>
    /// Shows the external app risk warning when the user selects an app in the WinGet tree. Returns false and reverts the selection when declined.
    /// </summary>
    private bool ConfirmExternalAppRisk(object sender)
    {
        // Returns true (let the change proceed) without a prompt once the risk was acknowledged in
        // this tab, while a revert is running, during suppressed tree events, for programmatic
        // selections, for deselections, and for any tree other than WinGet. Only a user turning a
        // WinGet row on reaches the dialog.
        if (_externalAppRiskAcknowledged
            || _revertingExternalAppSelection
            || _suppressTreeProductSelectionEvent
            || WinGetTree is null
            || IsProgrammaticSelection(sender)
            || !IsBecomingSelected(sender)
            || !ReferenceEquals(ResolveOwningTree(sender), WinGetTree))
        {
            return true;
        }

        var result = MessageDialogService.ShowWarning(
            "This app is sourced from an external catalog and does not go through the same validation, security checks, or quality controls as apps in the RallaTix catalog. As a result, its security, behavior, and reliability cannot be guaranteed.\n\nTechnical support for external apps is limited. [See what's covered](https://support.example/external-apps-public-support-statement)\n\nDo you want to continue?",
            "Risk of External App",
            MessageDialogButton.YesNo,
            ExternalAppsSupportStatementUrl,
            true);

        if (result == MessageDialogResult.Yes)
        {
            _externalAppRiskAcknowledged = true;
            _uiLogger?.LogInformation(TabTitle + " tab: the external app risk was acknowledged.");
            return true;
        }

        _uiLogger?.LogInformation(TabTitle + " tab: the external app risk was declined, so the selection is reverted.");
        RevertSelection(sender);
        return false;
    }

    private static bool IsBecomingSelected(object sender)
    {
        if (sender is ProductWrapper product)
        {
            // A null (indeterminate) Selected counts as not becoming selected, so it is never
            // prompted.
            return product.Selected.GetValueOrDefault();
        }

        if (sender is VendorWrapper vendor)
        {
            return vendor.Selected.GetValueOrDefault();
        }

        if (sender is AllVendorsWrapper allVendors)
        {
            return allVendors.Selected.GetValueOrDefault();
        }

        return false;
    }

    private static bool IsProgrammaticSelection(object sender)
    {
        // Rows whose SuppressSelectionChanging is set count as code-driven selections and bypass
        // the risk prompt.
        return sender is ProductWrapper product && product.SuppressSelectionChanging;
    }

    /// <summary>
    /// Deselects the sender after a declined external app warning; the resulting notification is ignored.
    /// </summary>
    private void RevertSelection(object sender)
    {
        // The revert sets Selected again, which raises PropertyChanged and re-enters this handler;
        // the flag makes ConfirmExternalAppRisk pass that echo through instead of prompting a
        // second time.
        _revertingExternalAppSelection = true;
        try
        {
            if (sender is ProductWrapper product)
            {
                product.Selected = false;
            }
            else if (sender is VendorWrapper vendor)
            {
                // Vendor and global rows are cleared through their bulk setter and then
                // re-verified, so the tri-state check box reflects the children rather than the
                // value the user clicked.
                vendor.SetIsSelectedBulk(false, null);
                vendor.VerifyCheckState();
            }
            else if (sender is AllVendorsWrapper allVendors)
            {
                foreach (var vendorWrapper in allVendors.Vendors)
                {
                    vendorWrapper.SetIsSelectedBulk(false, null);
                }
                allVendors.VerifyCheckState();
            }
        }
        catch (Exception ex)
        {
            _uiLogger?.LogException("while reverting a declined external app selection", ex, "");
        }
        finally
        {
            // Reset in finally so a failed revert cannot leave every later external selection
            // unprompted.
            _revertingExternalAppSelection = false;
        }
    }

    protected virtual void AdvancedFilter_FilterChanged(object sender, FilterChangedEventArgs e)
    {
    }

    /// <summary>
    /// Refreshes the tree's grid after a filter change, using the lighter selection/flags refresh when only selection changed.
    /// </summary>
    protected void RefreshTreeForFilterChange(ProductTreeViewModel tree, FilterChangedEventArgs e)
    {
        var bindingViewModel = tree?.BindingViewModel;
        if (bindingViewModel is null)
        {
            return;
        }

        // Only a SelectionOnly change takes the lighter refresh; a null event argument falls
        // through to a full RefreshFilter.
        if (e is { SelectionOnly: true })
        {
            bindingViewModel.RefreshAfterSelectionOrFlagsChange(e.CheckSelectionDependentFilters, e.CheckFlagDependentFilters);
            return;
        }

        bindingViewModel.RefreshFilter();
    }
}
