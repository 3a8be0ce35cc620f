using velveren.Logger.Extensions;
using System;
using System.Collections.Generic;
using System.Linq;
using System.Runtime.CompilerServices;
using System.Threading.Tasks;
using System.Windows;
using System.Windows.Threading;
using AlroRex.Events;
using AlroRex.Helpers;
using AlroRex.Services;
using AlroRex.Services.Interfaces;
using AlroRex.Services.ProductTree;
using AlroRex.Settings;
using PelbeFen;
using static PelbeFen.Enums;
using velveren.Logger;
using TordeNia;
using TordeNia.Configuration;
using TordeNia.Intune;
using CalteVan.Services;
using CalteVan.ViewModel.ProductTree;
using CalteVan.Wrapper;

namespace CalteVan.ViewModel.Settings.Tabs
{
    public abstract partial class ProductTreeTabViewModelBase : ViewModelBase
    {
        #region initial and refresh

        /// <summary>
        /// Initialize a specific tree instance with vendors and selection state
        /// </summary>
        protected virtual async Task InitializeTreeAsync(ProductTreeViewModel tree, List<Vendor>? vendors, HashSet<Guid> enabledProductIds)
        {
            if (tree == null)
            {
                _uiLogger?.LogWarning("Cannot initialize tree - tree is null");
                return;
            }

            if (vendors == null)
            {
                _uiLogger?.LogWarning($"Cannot initialize tree '{tree.ProductType}' - vendors is null");
                return;
            }

            // Products flagged IsArmOnly are stripped before any binding, and vendors left with no
            // products are then dropped too. The vendors list is mutated in place, so the caller's
            // list loses those entries as well.
            var isArmEnabled = await _featureManagerService.GetFeatureEnablement(FeatureFlags.AllowArmSupport);
            if (!isArmEnabled)
            {
                foreach (var vendor in vendors)
                {
                    vendor.Products.RemoveAll(p => p.IsArmOnly);
                }
                vendors.RemoveAll(v => v.Products.Count == 0);
            }

            //keep in sync with checkbox was checked or not
            //this only changeable for tenant manager (MSP tenant only)
            var enableMultiple = await _featureManagerService.GetFeatureEnablement(FeatureFlags.AllowMultipleConfigurations);
            // Cached so BuildContextMenu later offers the same multi-configuration mode that this
            // tree was bound with.
            _allowMultipleConfigurations = enableMultiple;

            // Decided before the filter context is touched. A rebind reuses the existing binding
            // view model and only reapplies the selection, instead of building the tree from
            // scratch.
            var tenantRebind = CanRebindTree(tree, vendors);

            // Remove listener before updating context values to prevent echo-back from
            // PropertyChanged -> UpdateFilterFromUI -> UpdateFilter -> property setters
            UnsubscribeFromAdvancedFilterChanges(tree.FilterViewModel);

            // These values must be set while the advanced-filter listener is detached, otherwise
            // each setter would echo back into the main search box.
            tree.FilterViewModel.ProductType = tree.ProductType;
            tree.FilterViewModel.AllowMultipleConfigurations = enableMultiple;
            tree.FilterViewModel.EnvironmentId = GetTenantId()?.ToString();
            tree.FilterViewModel.SetVendors(vendors);

            if (tenantRebind)
            {
                // The filter is reset before the selection is reapplied, so a filter left over
                // from the previous tenant cannot hide products that the new tenant's saved ids
                // select.
                tree.BindingViewModel.ResetFilterForTenantSwitch();
                tree.BindingViewModel.UpdateSelectionByIds(enabledProductIds);

                // The vendor models are read back out of the rebound view model so that
                // tree.Vendors carries the selection values that were just applied.
                var vendorsWithValues = tree.BindingViewModel.AllVendors.Vendors.Select(vw => vw.Model).ToList();
                tree.Vendors = vendorsWithValues;

                // Only the primary tree feeds the tab-level Vendors list. Secondary trees such as
                // WinGet or custom keep their catalog on the tree alone.
                if (tree.ProductType == PrimaryProductType)
                {
                    SetVendorsInternal(vendorsWithValues, skipFilterRebuild: true);
                }

                tree.BindingViewModel.RefreshAfterRebind();
            }
            else
            {
                // Remove listener before InitializeAsync to prevent PopulateVendors from triggering
                // the _coreSettingsService.GetCoreSettings() call which leads to a deadlock
                if (tree.BindingViewModel != null)
                {
                    UnsubscribeFromProductChanges(tree.BindingViewModel);
                }

                // The tenant change token is passed so that a binding started for a tenant the
                // user has since switched away from can be abandoned.
                await tree.InitializeBindingViewModelAsync(vendors, enabledProductIds, enableMultiple, CurrentTenantChangeToken);
            }

            if (tree.BindingViewModel != null)
            {
                // This is assigned after both branches because the fresh-init branch may replace
                // BindingViewModel, which would leave the dialog service on a discarded instance.
                tree.BindingViewModel.MessageDialogService = MessageDialogService;
            }

            // Re-subscribed on both paths. On the rebind path nothing was unsubscribed from the
            // binding view model, so SubscribeToProductChanges is relied on to avoid stacking a
            // second handler.
            SubscribeToProductChanges(tree.BindingViewModel);

            // Subscribe to AdvancedFilterSearchPaneViewModel changes to sync with main search box
            SubscribeToAdvancedFilterChanges(tree.FilterViewModel);
            ConfigureLiveFilterProviders(tree.FilterViewModel, tree);
            // The index is rebuilt only after the live filter providers point at this tree, so
            // counts reflect the selection that was just applied.
            tree.FilterViewModel.RebuildFilterIndexFromLiveState();

            (tree.BindingViewModel)?.UpdateStats();

            RefreshMetadataStateDecorations();

            // The baseline must be captured after the selection is applied and before any replay
            // or user edit. HasProductSelectionChanges and the shrink guard compare against it.
            CaptureSelectionBaseline(tree);

            // Auto-enrollments are replayed only with a tenant for Intune product types. Other
            // types receive null and are not tied to a tenant.
            ReplayPendingAutoEnrollments(tree, IsIntuneProductType(tree.ProductType) ? GetTenantId() : null);

            // When right-click edits are still pending the dirty flag is left alone, so a reload
            // cannot hide unsaved overlay changes.
            if (!_rcoOverlay.HasPendingEdits)
            {
                // Loading saved state, not a user edit - don't prompt to save on leaving the tab.
                HasChanges = false;
                PublishSettingsChanged(false);
            }

            // This dereferences BindingViewModel without a null check, so it assumes either branch
            // above produced one.
            _uiLogger?.LogInformation($"Initialized tree '{tree.ProductType}' with {enabledProductIds.Count} selected products, {tree.BindingViewModel.AllVendors.Vendors.Count} vendors for {tree.ProductType}");
        }

        /// <summary>
        /// Initialize a tree by product type only (no metadata used)
        /// </summary>
        public virtual async Task InitializeTreeByProductTypeAsync(ProductType productType, List<Vendor>? vendors = null)
        {
            var tree = GetTree(productType);
            if (tree == null)
            {
                _uiLogger?.LogWarning($"Cannot initialize tree for {productType} - tree not found. Did you forget to call AddTree()?");
                return;
            }

            // Precedence is explicit argument first, then the tree's own catalog, then the
            // tab-level Vendors.
            var vendorsToUse = vendors ?? tree.Vendors ?? Vendors;
            if (vendorsToUse == null)
            {
                _uiLogger?.LogWarning($"Cannot initialize tree for {productType} - no vendors available");
                return;
            }

            var enabledProductIds = GetEnabledProductIdsForTree(tree);

            await InitializeTreeAsync(tree, vendorsToUse, enabledProductIds);
        }

        /// <summary>
        /// Load enabled product IDs for a specific tree instance
        /// </summary>
        protected virtual HashSet<Guid> GetEnabledProductIdsForTree(ProductTreeViewModel? tree)
        {
            if (tree == null)
                return new HashSet<Guid>();

            var coreSettings = _coreSettingsService.GetCoreSettings();

            // Load enabled product IDs
            var searchPatterns = ProductSettingsHelper.GetSearchPatternsForProductType(coreSettings, tree.ProductType, GetTenantId());
            return ProductSettingsHelper.GetEnabledProductIds(searchPatterns);
        }

        #endregion

        #region context menu

        /// <summary>
        /// Overridable context menu builder. Derived classes may override for custom behavior,
        /// but default implementation simply rebuilds for all trees of this tab.
        /// </summary>
        public virtual void BuildContextMenu(object? selectedItem, bool isNodeChecked, PackageSource packageSource)
        {
            // A source whose tree is absent falls back to the primary product type rather than
            // failing.
            var productType = packageSource == PackageSource.WinGet && WinGetTree != null ? WinGetTree.ProductType :
                packageSource == PackageSource.Customer && CustomTree != null ? CustomTree.ProductType : PrimaryProductType;

            try
            {
                _contextMenuFactory.BuildContextMenu(selectedItem, isNodeChecked, SupportedProductTarget, productType, packageSource, GetCurrentTenant(), _rcoResolver, _rcoOverlay, _allowMultipleConfigurations);
            }
            catch (Exception ex)
            {
                _uiLogger?.LogException($"while building the {packageSource} context menu for {productType} on the {TabTitle} tab", ex);
            }
        }

        /// <summary>
        /// Check whether any tree has unsaved attribute selection changes compared to its
        /// last-saved baseline (see <see cref="CaptureSelectionBaseline"/>). Edits the user
        /// re-toggles back to the saved value do not count as changes.
        /// </summary>
        protected bool HasProductSelectionChanges()
        {
            // Every pending RCO edit mirrors a visible checkbox flip, so a non-empty overlay is itself
            // proof of a change - no need to walk every vendor/product/configuration just to find it.
            // The attribute scan below remains the source of truth for the no-RCO-edit case (it also
            // catches edits that have not been mirrored into the overlay yet, since HasChanges is
            // normally set from this method right after PopulateIniEditRightClickOptions rebuilds it).
            if (_rcoOverlay.HasPendingEdits)
                return true;

            foreach (var tree in _productTreeViewModels)
            {
                // A tree that has not bound yet cannot be compared, so it is skipped rather than
                // treated as changed.
                if (tree.BindingViewModel?.AllVendors?.Vendors is not { } vendorCollection)
                    continue;

                // A missing baseline is reported as a change. This prompts the user to save rather
                // than risk leaving an unsaved selection behind silently.
                if (!_baselineEnabledProductIds.TryGetValue(GetSelectionBaselineKey(tree.ProductType), out var baseline))
                {
                    _uiLogger?.LogDebug($"No saved-selection baseline for '{tree.ProductType}' (tenant {GetTenantId()?.ToString() ?? "none"}); " +
                                        $"treating the product selection change as unsaved.");
                    return true;
                }

                // Product ids and configuration ids share one set. A baseline therefore has to be
                // captured in the same mixed form for SetEquals to hold.
                var current = new HashSet<Guid>();
                foreach (var vendorVm in vendorCollection)
                {
                    foreach (var productVm in vendorVm.Products)
                    {
                        if (productVm.Selected == true && productVm.Model?.ProductId != null)
                        {
                            current.Add(productVm.Model.ProductId.Value);
                        }

                        // Include configurations
                        if (productVm.Configurations == null)
                            continue;

                        foreach (var configVm in productVm.Configurations)
                        {
                            // Configurations whose id is Guid.Empty are excluded, because they
                            // cannot be matched against a saved id.
                            if (configVm.Selected == true && configVm.ConfigId != Guid.Empty)
                            {
                                current.Add(configVm.ConfigId);
                            }
                        }
                    }
                }

                // The comparison is set equality, not count equality. For example, swapping
                // product A for product B leaves two selected items but still counts as a change.
                if (!current.SetEquals(baseline))
                    return true;
            }

            return false;
        }

        /// <summary>
        /// Returns true when the product selection for <paramref name="productType"/> differs from its
        /// last-saved baseline and the user has actively edited the selection this session. Compared to
        /// a raw count delta so it stays correct when one product is swapped for a different one (which
        /// leaves the persisted count unchanged) without false-positives on a periodic tree reload.
        /// </summary>
        protected bool HasUserToggledSelection(ProductType productType)
        {
            var tree = GetTree(productType);
            // An unbound tree reports no toggle. Contrast this with the missing-baseline case
            // below, which reports one.
            if (tree?.BindingViewModel?.AllVendors?.Vendors == null)
                return false;

            // No baseline yet for this tree (tenant). Return true to surface a dialog.
            if (!_baselineEnabledProductIds.TryGetValue(GetSelectionBaselineKey(productType), out var baseline))
            {
                return true;
            }

            var current = new HashSet<Guid>();
            foreach (var vendorVm in tree.BindingViewModel.AllVendors.Vendors)
            {
                foreach (var productVm in vendorVm.Products)
                {
                    if (productVm.Selected == true && productVm.Model?.ProductId != null)
                    {
                        current.Add(productVm.Model.ProductId.Value);
                    }

                    if (productVm.Configurations == null)
                        continue;

                    foreach (var configVm in productVm.Configurations)
                    {
                        if (configVm.Selected == true && configVm.ConfigId != Guid.Empty)
                        {
                            current.Add(configVm.ConfigId);
                        }
                    }
                }
            }

            // This is the same mixed product-and-configuration comparison that
            // HasProductSelectionChanges uses per tree.
            return !current.SetEquals(baseline);
        }

        /// <summary>
        /// Tree-health guard. A tree reload (the periodic product-tree reconciliation
        /// in <see cref="BaseTabsViewModel"/>, or a re-InitializeTree) must never turn a persisted
        /// catalog ON into OFF, because it replays persisted selection unconditionally. When a
        /// reload produces a selection that is missing persisted items (for example after an RDP
        /// reconnect that recreated the host process mid-load and returned a degraded tree), those
        /// items are silently auto-toggled OFF, marking the tab dirty, and - without this guard -
        /// the next save persists the loss.
        /// 
        /// Returns true when ALL of the following hold (the caller must then preserve the persisted
        /// selection instead of accepting the rebuilt one):
        /// <list type="bullet">
        /// <item><description>there is a persisted selection (non-empty),</description></item>
        /// <item><description>one or more persisted items were dropped by the reload,</description></item>
        /// <item><description>at least one dropped item is still a real member of the current tree
        /// catalog (a product genuinely removed by a licensing change must be allowed to drop),</description></item>
        /// <item><description>the user has not edited the selection this session
        /// (see <see cref="HasUserEditedSelectionThisSession"/>).</description></item>
        /// </list>
        /// </summary>
        /// <param name="productType">The tree's product type.</param>
        /// <param name="persistedProductIds">Product ids currently persisted for the tree.</param>
        /// <param name="rebuiltProductIds">Product ids present in the rebuilt tree catalog.</param>
        /// <param name="context">Short label used in the warning log (e.g. "EA-Agent", "Library-V3").</param>
        protected bool ShouldPreserveAgainstSilentShrink(
            ProductType productType,
            IEnumerable<Guid?> persistedProductIds,
            IEnumerable<Guid?> rebuiltProductIds,
            string context)
        {
            // Nulls and Guid.Empty are removed up front, so a persisted list holding only empty
            // ids counts as no persisted selection.
            var persisted = ToProductIdSet(persistedProductIds);
            if (persisted.Count == 0)
                return false;

            // These are the persisted ids that the rebuild no longer holds. For example, persisted
            // {A,B,C} against rebuilt {A} leaves {B,C}.
            var residentLost = new HashSet<Guid>(persisted);
            residentLost.ExceptWith(ToProductIdSet(rebuiltProductIds));
            if (residentLost.Count == 0)
                return false;

            // Only guard against shrinkage of products that are still part of the tree catalog.
            // A genuinely withdrawn/removed product (tracked elsewhere through changelog-based
            // reconciliation) is in neither set and is therefore allowed to drop.
            residentLost.IntersectWith(GetTreeProductIds(productType));
            if (residentLost.Count == 0)
                return false;

            // The user-edit check runs last because it scans the whole tree. The cheaper set tests
            // above settle most reloads first.
            if (HasUserEditedSelectionThisSession(productType))
                return false;

            _uiLogger?.LogWarning($"AB#53102: refusing to drop {residentLost.Count} persisted {context} item(s) still present in " +
                                  "the catalog that the product tree returned as disabled, with no in-session user edit - preserving the persisted selection. " +
                                  "This usually means the tree returned a degraded subset after a remote-UI reconnect or reload.");

            return true;
        }

        /// <summary>
        /// True when the selection for <paramref name="productType"/> has been edited this session
        /// - either through a checkbox toggle (<see cref="HasUserToggledSelection"/>) or through a
        /// pending right-click action (silent install / metadata install).
        /// </summary>
        protected bool HasUserEditedSelectionThisSession(ProductType productType)
            => HasUserToggledSelection(productType) || HasPendingRightClickEditsForType(productType);

        /// <summary>
        /// True when the pending right-click overlay holds an entry for
        /// <paramref name="productType"/> on the current tenant scope. Used by the shrink guard to
        /// recognize that a drop between the persisted selection and the rebuilt tree was caused by
        /// a user right-click action (RCO toggle) rather than a tree-load degradation.
        /// </summary>
        private bool HasPendingRightClickEditsForType(ProductType productType)
        {
            if (!_rcoOverlay.HasPendingEdits)
                return false;

            var currentTenant = GetTenantId();
            foreach (var kvp in _rcoOverlay.PendingEntries)
            {
                if (kvp.Key.ProductType != productType)
                    continue;

                var tenantId = kvp.Key.TenantId;
                // A null tenant matches only a null current tenant. This keeps entries without a
                // tenant separate from per-tenant ones.
                var tenantMatches = (!tenantId.HasValue && !currentTenant.HasValue)
                                    || (tenantId.HasValue && currentTenant.HasValue && tenantId.Value == currentTenant.Value);
                if (tenantMatches)
                    return true;
            }

            return false;
        }

        /// <summary>
        /// Resolve the set of non-empty ProductIds present in the loaded tree catalog for
        /// <paramref name="productType"/>. Used by the shrink guard to distinguish
        /// "in catalog but disabled in tree" (preserve) from "no longer in catalog" (allow drop).
        /// Empty when the tree or catalog is not materialized yet.
        /// </summary>
        private HashSet<Guid> GetTreeProductIds(ProductType productType)
        {
            var result = new HashSet<Guid>();

            // The result is empty while the tree is unbound. In that case the shrink guard's
            // intersection empties and it never preserves.
            var vendors = GetTree(productType)?.BindingViewModel?.AllVendors?.Vendors;
            if (vendors == null)
                return result;

            foreach (var vendorVm in vendors)
            {
                foreach (var productVm in vendorVm.Products)
                {
                    // Only product ids are collected here, not configuration ids. Dropped
                    // configurations therefore never trigger preservation.
                    if (productVm.Model?.ProductId != null)
                        result.Add(productVm.Model.ProductId.Value);
                }
            }

            return result;
        }

        private static HashSet<Guid> ToProductIdSet(IEnumerable<Guid?> ids)
        {
            var set = new HashSet<Guid>();
            if (ids == null)
                return set;

            foreach (var id in ids)
            {
                if (id.HasValue && id.Value != Guid.Empty)
                    set.Add(id.Value);
            }
            return set;
        }

        #endregion

        #region ui refresh

        private void OnFilterIndexUpdated(FilterIndexUpdatedEvent e)
        {
            if (!SupportedProductTypes.Contains(e.ProductType))
                return;

            var currentTenant = GetTenantId()?.ToString();
            // A null tenant and an empty environment id are treated as the same scope. The string
            // comparison ignores case because the tenant Guid is formatted as text.
            var sameTenant = (string.IsNullOrEmpty(currentTenant) && string.IsNullOrEmpty(e.EnvironmentId)) ||
                             string.Equals(currentTenant, e.EnvironmentId, StringComparison.OrdinalIgnoreCase);
            if (!sameTenant)
                return;

            foreach (var tree in _productTreeViewModels)
            {
                tree.BindingViewModel?.UpdateStats();
            }
        }

        private async void OnCoreSettingsSaved(CoreSettingsSavedEvent e)
        {
            // This lets the tab ignore save events it raises itself while saving.
            if (_suppressCoreSettingsSavedHandler)
                return;

            if (_pendingTenantIds.Count > 0)
            {
                var savedSettings = _coreSettingsService.GetCoreSettings();
                if (savedSettings?.IntuneTenants != null)
                {
                    // A pending tenant is cleared only once the saved settings show its
                    // authentication as properly configured. Half-configured tenants stay pending.
                    _pendingTenantIds.RemoveWhere(id =>
                        savedSettings.IntuneTenants.Any(t => t.Id == id && (t.AuthenticationSettings?.IsProperlyConfigured() ?? false)));
                }
            }

            var dispatcher = _uiDispatcher ?? Application.Current?.Dispatcher;
            if (dispatcher != null)
            {
                // The refresh is queued at Background priority so it runs after the save's own UI
                // work. It is not awaited, so this handler returns immediately.
                _ = dispatcher.InvokeAsync(async () => { await RefreshPostSaveUiStateAsync(); }, DispatcherPriority.Background);
            }
            else
            {
                await RefreshPostSaveUiStateAsync();
            }
        }

        private async Task RefreshPostSaveUiStateAsync()
        {
            RefreshAvailableTenantsDisplay();

            foreach (var tree in _productTreeViewModels)
            {
                tree.BindingViewModel?.UpdateStats();
            }

            await RefreshConfigurationStateAsync();
        }

        private async void OnCoreSettingsImported(CoreSettingsImportedEvent e)
        {
            _uiLogger?.LogInformation($"{TabTitle}: Settings imported — reloading product tree");
            // The flag is cleared first so LoadDataAsync performs a full reload instead of
            // treating the tab as already loaded.
            IsInitialized = false;
            await LoadDataAsync();
        }

        private async void OnTenantListChanged(TenantListChangedEvent e)
        {
            // Before first initialization there is nothing to refresh, because the initial load
            // will read the current tenant list.
            if (AvailableTenants == null || !IsInitialized)
                return;

            if (HasTenantListChanged())
                await LoadDataAsync();
        }

        private async void OnFeaturesRefreshed(FeaturesRefreshedEvent e)
        {
            if (_uiDispatcher is not null && !_uiDispatcher.CheckAccess())
            {
                // The handler re-enters itself on the UI thread. The returned operation is not
                // awaited.
                _uiDispatcher.InvokeAsync(() => OnFeaturesRefreshed(e));
                return;
            }

            _uiLogger?.LogDebug($"{TabTitle} received FeaturesRefreshedEvent (LicenseRefreshed={e.LicenseRefreshed}) - refreshing configuration state");

            // Captured before the refresh, so a tab that only now becomes initialized does not
            // also reload.
            var wasAlreadyInitialized = IsInitialized;
            await RefreshConfigurationStateAsync();

            RaisePropertyChanged(nameof(IsMSP));

            await RefreshTenantManagerEnabledAsync();

            RaisePropertyChanged(nameof(TenantManagerEnabled));
            RaisePropertyChanged(nameof(ShowLegacyTenantSelector));

            // Reloading is limited to licence refreshes on a configured, already-initialized tab.
            // Other feature refreshes only update bindings.
            if (e.LicenseRefreshed && IsConfigured && wasAlreadyInitialized)
            {
                _uiLogger?.LogInformation($"{TabTitle} license refreshed — reloading product tree with updated catalog");
                IsInitialized = false;
                await LoadDataAsync();
            }
        }

        private async void OnCloudConfigUpdated(CloudConfigUpdatedEvent e)
        {
            // These endpoints refresh through their own Feeds CDN cadence. When a
            // CDN-backed product catalog becomes configured/available, reload through the same
            // cloud-backed path the tree uses on its first load.
            if (CustomTree == null && WinGetTree == null)
                return;

            if (_uiDispatcher is not null && !_uiDispatcher.CheckAccess())
            {
                _uiDispatcher.InvokeAsync(() => OnCloudConfigUpdated(e));
                return;
            }

            _uiLogger?.LogDebug($"{TabTitle} received cloud config updated event - refreshing cloud-backed product state");

            try
            {
                if (CustomTree != null)
                {
                    var customProductsResult = await CheckCustomProductsConfigurationAsync();
                    // The results are cached before the tree is touched, so other readers of the
                    // last configuration results see the new state even if the tree refresh
                    // throws.
                    _lastCustomProductsConfigurationResult = customProductsResult;
                    await RefreshCloudBackedTreeAfterConfigChangeAsync(CustomTree, customProductsResult, "custom products");
                }

                if (WinGetTree != null)
                {
                    var wingetResult = await CheckWinGetProductsConfigurationAsync();
                    _lastWinGetProductsConfigurationResult = wingetResult;
                    await RefreshCloudBackedTreeAfterConfigChangeAsync(WinGetTree, wingetResult, "external apps");
                }
            }
            catch (Exception ex)
            {
                _uiLogger?.LogException($"refreshing cloud-backed product state in {TabTitle} after cloud config change", ex);
            }
        }

        /// <summary>
        /// Applies a cloud-config result to a tree and, once the tree becomes available for the
        /// first time, loads its product data. Only the tab that first loaded the active tree
        /// ever loads one, so without this the second cloud-backed tree would stay empty until
        /// something else triggered a reload.
        /// </summary>
        private async Task RefreshCloudBackedTreeAfterConfigChangeAsync(ProductTreeViewModel tree, ConfigurationResult result, string feedName)
        {
            var wasConfigured = tree.IsConfigured;
            // The previous value is read first, because only the unconfigured-to-configured
            // transition triggers a load.
            tree.IsConfigured = result.IsConfigured;

            if (!result.IsConfigured)
            {
                // Without this the empty state keeps its startup text and config button forever.
                tree.IsVisible = false;
                tree.EmptyState.ApplyConfiguration(result, ConfigureConnectionCommand);
                return;
            }

            // Already showing, or this tab has not initialized at all yet: a reload from here
            // would be redundant - the first load will pick the catalog up.
            if (wasConfigured || !IsInitialized)
                return;

            _uiLogger?.LogInformation($"{TabTitle} {feedName} became available after cloud connect — loading");
            // A failed load, or a load that leaves Vendors null, leaves the tree untouched.
            if (await tree.LoadVendorsAsync() && tree.Vendors != null)
            {
                // WinGet surfaces its specific causes (no sources / every source blocked); leaving
                // only the startup text on that tree is the regression this avoids.
                if (tree == WinGetTree && tree.Vendors.Count == 0)
                {
                    ConfigureWinGetEmptyState(tree);
                    return;
                }

                if (tree == CustomTree && tree.Vendors.Count == 0)
                {
                    ConfigureCustomProductsEmptyState(tree);
                    return;
                }

                // The enabled ids are read for this tree's own product type, so the saved
                // selection is replayed into the newly available catalog.
                var enabledProductIds = GetEnabledProductIdsForTree(tree);
                await InitializeTreeAsync(tree, tree.Vendors, enabledProductIds);
            }
        }

        #endregion

    }
}
