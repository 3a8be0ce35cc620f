using System;
using System.Collections.Generic;
using System.Linq;
using System.Threading.Tasks;
using System.Windows;
using System.Windows.Input;
using System.Windows.Threading;
using Microsoft.Extensions.DependencyInjection;
using AlroRex.Events;
using AlroRex.Helpers;
using AlroRex.Services.Interfaces;
using AlroRex.Settings;
using PelbeFen;
using static PelbeFen.Enums;
using TordeNia;
using TordeNia.Configuration;
using TordeNia.Intune;
using CalteVan.Services;
using CalteVan.ViewModel;
using CalteVan.ViewModel.ProductTree;
using CalteVan.ViewModel.Settings.Tabs;
using CalteVan.Wrapper;
using velveren.Logger;
using velveren.Logger.Extensions;

namespace CalteVan.ViewModel.Settings.Tabs
{
    // Specifically made to handle the Custom Packages and Winget product trees
    public abstract partial class ProductTreeTabViewModelBase : ViewModelBase
    {
        #region Product Lookup

        /// <summary>
        /// Finds the catalog product with the given id, first in the tab's own vendors
        /// (for the primary product type), then in the custom products tree.
        /// </summary>
        private Product? FindProductForConfigurationFlush(ProductType productType, Guid productId)
        {
            // The tab's own vendors are searched only for the primary type. If nothing is found
            // there, the custom tree is still searched when its type matches.
            if (productType == PrimaryProductType && Vendors != null)
            {
                foreach (var vendor in Vendors)
                {
                    var product = vendor.Products.FirstOrDefault(p => p.ProductId == productId);
                    if (product is not null)
                        return product;
                }
            }

            var customTree = CustomTree;
            if (customTree != null && productType == customTree.ProductType)
            {
                var vendorWrappers = customTree.BindingViewModel?.AllVendors?.Vendors;
                if (vendorWrappers != null)
                {
                    foreach (var vw in vendorWrappers)
                    {
                        var product = vw.Products
                            .Select(pw => pw.Model)
                            .FirstOrDefault(p => p.ProductId == productId);
                        if (product is not null)
                            return product;
                    }
                }
            }

            return null;
        }

        /// <summary>
        /// A null product counts as not ARM-only.
        /// </summary>
        internal static bool IsArmOnlyCatalogProduct(Product? product)
            => product?.IsArmOnlyCatalogProduct ?? false;

        #endregion

        #region Child Tree Classes

        /// <summary>
        /// True when the tree's existing bindings can be updated in place instead of being
        /// rebuilt: the tree is not the custom or WinGet tree, it was built with the current
        /// multiple-configurations setting, and the incoming vendors hold exactly the same
        /// products as the bound ones.
        /// </summary>
        private bool CanRebindTree(ProductTreeViewModel? tree, List<Vendor>? vendors)
        {
            // Custom and WinGet trees are always rebuilt, never rebound.
            if (tree is null || tree == CustomTree || tree == WinGetTree || vendors is null)
                return false;

            var binding = tree.BindingViewModel;
            if (binding?.AllVendors?.Vendors == null)
                return false;

            // The flag is passed to InitializeBindingViewModelAsync when bindings are built, so a
            // tree built under the other value must be rebuilt.
            if (tree.BuiltWithMultipleConfigurations != _allowMultipleConfigurations)
                return false;

            var boundProductIds = new HashSet<Guid>();
            var boundProductCount = 0;
            foreach (var vw in binding.AllVendors.Vendors)
            {
                foreach (var pw in vw.Products)
                {
                    boundProductCount++;
                    // A product wrapper with no model or id still counts toward the total but adds
                    // nothing to the id set.
                    if (pw.Model?.ProductId is { } pid)
                        boundProductIds.Add(pid);
                }
            }

            var incomingProductCount = 0;
            var incomingProductsWithId = 0;
            foreach (var vendor in vendors)
            {
                foreach (var product in vendor.Products)
                {
                    incomingProductCount++;
                    if (product.ProductId is { } pid)
                    {
                        if (!boundProductIds.Contains(pid))
                            return false;
                        incomingProductsWithId++;
                    }
                }
            }

            // Together with the per-id check in the loop above, this rejects an incoming set that
            // is smaller, larger or holds an unseen id. For example, bound {A, B, C} and incoming
            // {A, B} give counts 2 and 3, so the tree is rebuilt. Products without an id add to
            // the totals only.
            return incomingProductCount == boundProductCount && incomingProductsWithId == boundProductIds.Count;
        }

        /// <summary>
        /// Initializes the product tree for a specific ProductTreeViewModel
        /// Applies feature-flag filtering to the vendors, rebinds or rebuilds the tree's bindings
        /// and restores the enabled product selection
        /// </summary>
        protected virtual async Task InitializeTreeAsync(ProductTreeViewModel? tree, List<Vendor> vendors, HashSet<Guid> enabledProductIds)
        {
            if (tree is null)
            {
                _uiLogger?.LogWarning("Cannot initialize tree - tree is null");
                return;
            }

            if (vendors is null)
            {
                _uiLogger?.LogWarning($"Cannot initialize tree '{tree.ProductType}' - vendors is null");
                return;
            }

            var hideArmInX86 = await _featureManagerService.GetFeatureEnablement(FeatureFlags.HideArmInX86);
            if (hideArmInX86)
            {
                foreach (var vendor in vendors)
                {
                    vendor.Products.RemoveAll(p => (p.IsArmOnly));
                }
                vendors.RemoveAll(v => v.Products.Count == 0);
            }

            var allowMultipleConfigurations = await _featureManagerService.GetFeatureEnablement(FeatureFlags.AllowMultipleConfigurationsPerApp);
            // Stored before CanRebindTree, which compares each tree's build setting against this
            // field.
            _allowMultipleConfigurations = allowMultipleConfigurations;
            var canRebind = CanRebindTree(tree, vendors);

            // Tear down live wiring before mutating Vendors.
            UnsubscribeFromAdvancedFilterChanges(tree.FilterViewModel);

            tree.FilterViewModel.ProductType = tree.ProductType;
            tree.FilterViewModel.AllowMultipleConfigurations = allowMultipleConfigurations;
            // Null when no tenant is active.
            tree.FilterViewModel.EnvironmentId = GetTenantId()?.ToString();
            // Filter settings are applied before the vendors are handed over, on both the rebind
            // and rebuild paths.
            tree.FilterViewModel.SetVendors(vendors, emitRefresh: true);

            if (canRebind)
            {
                // Rebind path: keep the existing wrappers and update the selection in place.
                tree.BindingViewModel!.ResetFilterForTenantSwitch();
                // The filter is reset before the selection is reapplied to the kept wrappers.
                tree.BindingViewModel.UpdateSelectionByIds(enabledProductIds);

                // Update the tree's Vendors from the rebound collection so callers
                // that snapshot tree.Vendors see the rebound models.
                var reboundVendors = tree.BindingViewModel.AllVendors.Vendors.Select(vw => vw.Model).ToList();
                tree.Vendors = reboundVendors;
                if (tree.ProductType == PrimaryProductType)
                {
                    // Keeps the tab's own vendor list pointing at the same models as the primary
                    // tree.
                    SetVendorsInternal(reboundVendors, isMspTenantDataLoaded: true);
                }

                // Single refresh pass over the rebound wrappers.
                tree.BindingViewModel.RefreshAfterRebind();
            }
            else
            {
                // Rebind not possible → tear down the old wiring, throw away the
                // binding, and build fresh.
                if (tree.BindingViewModel is not null)
                    UnsubscribeFromProductChanges(tree.BindingViewModel);

                // The tenant-change token is passed into the rebuild.
                await tree.InitializeBindingViewModelAsync(vendors, enabledProductIds, allowMultipleConfigurations, CurrentTenantChangeToken);
            }

            // Propagate the dialog service to the binding before subscribing to its
            // changes. Applies to both fresh-build and rebind paths.
            if (tree.BindingViewModel is not null)
                tree.BindingViewModel.MessageDialogService = MessageDialogService;

            // Subscribed after the dialog service is set, so handlers already see it.
            SubscribeToProductChanges(tree.BindingViewModel);
            SubscribeToAdvancedFilterChanges(tree.FilterViewModel);

            // Install the live filter providers for this tree's bindings.
            ConfigureLiveFilterProviders(tree.FilterViewModel, tree);

            // The index is rebuilt only after the live filter providers are installed above.
            tree.FilterViewModel.RebuildFilterIndexFromLiveState();

            tree.BindingViewModel?.UpdateStats();

            // Refresh metadata-derived state decorations against the freshly bound tree.
            RefreshMetadataStateDecorations();

            // Mark the refreshed tree's selection as the tab's saved state
            CaptureSelectionBaseline(tree);

            // Replay pending auto-enrollments aimed at products this tree just (re)built.
            // Only Intune product types are tenant-scoped.
            ProductTreeViewModel? treeRef = tree;
            // Non-Intune product types are replayed without a tenant.
            ReplayPendingAutoEnrollments(treeRef, IsIntuneProductType(tree.ProductType) ? GetTenantId() : null);

            // Only clear the dirty state when no Right Click Options edits are pending.
            if (!_rcoOverlay.HasPendingEdits)
            {
                // Pending Right Click Options edits keep the tab dirty after a reload.
                HasChanges = false;
                PublishSettingsChanged(false);
            }

            _uiLogger?.LogInformation($"Initialized tree '{tree.ProductType}' with {enabledProductIds.Count} selected products, {tree.BindingViewModel!.AllVendors.Vendors.Count} vendors for {tree.ProductType}");
        }

        /// <summary>
        /// Initializes a tree for a specific product type
        /// Trees must already be added via AddTree() before calling this method
        /// </summary>
        /// <param name="productType">The ProductType to initialize</param>
        /// <param name="vendors">Optional vendors to use. If not provided, will use tree's existing vendors or reference to main tab all vendors.</param>
        public virtual async Task InitializeTreeByProductTypeAsync(ProductType productType, List<Vendor>? vendors = null)
        {
            var tree = GetTree(productType);

            if (tree is null)
            {
                _uiLogger?.LogWarning($"Cannot initialize tree for {productType} - tree not found. Did you forget to call AddTree()?");
                return;
            }

            // Explicit vendors win, then the tree's own, then the tab's vendors.
            var vendorsAvailable = vendors ?? tree.Vendors ?? Vendors;
            if (vendorsAvailable is null)
            {
                _uiLogger?.LogWarning($"Cannot initialize tree for {productType} - no vendors available");
                return;
            }

            var enabledProductIds = GetEnabledProductIdsForTree(tree);

            await InitializeTreeAsync(tree, vendorsAvailable, enabledProductIds);
        }

        /// <summary>
        /// Gets enabled product ids from selected configs for a tree
        /// </summary>
        protected virtual HashSet<Guid> GetEnabledProductIdsForTree(ProductTreeViewModel tree)
        {
            if (tree is null)
                return new HashSet<Guid>();

            var config = _coreSettingsService.GetCoreSettings();
            // Search patterns depend on the current tenant, so the same tree can yield different
            // ids after a tenant switch.
            var searchPatterns = ProductSettingsHelper.GetSearchPatternsForProductType(config, tree.ProductType, GetTenantId());
            return ProductSettingsHelper.GetEnabledProductIds(searchPatterns);
        }

        #endregion

        #region Context Menu

        /// <summary>
        /// Builds the context menu for a given tree node selection.
        /// Delegates to <see cref="IProductTreeContextMenuFactory"/> for all menu logic.
        /// Can be overridden by derived tabs.
        /// </summary>
        /// <param name="selectedItem">The currently selected tree node (Product or ProductConfigurationWrapper)</param>
        /// <param name="isNodeChecked">The checked state of the node</param>
        /// <param name="packageSource">The package source (CustomPackages or WinGet) - determines which tree to use</param>
        public virtual void BuildContextMenu(object selectedItem, bool isNodeChecked, PackageSource packageSource)
        {
            // Falls back to the primary type when the tree for the requested source is missing.
            var productType = packageSource == PackageSource.WinGet && WinGetTree != null
                ? WinGetTree.ProductType
                : packageSource == PackageSource.CustomPackages && CustomTree != null
                    ? CustomTree.ProductType
                    : PrimaryProductType;

            // A failure is logged, not rethrown.
            try
            {
                _contextMenuFactory.BuildContextMenu(
                    selectedItem,
                    isNodeChecked,
                    SupportedProductTarget,
                    productType,
                    packageSource,
                    GetCurrentTenant(),
                    _rcoResolver,
                    _rcoOverlay,
                    _allowMultipleConfigurations);
            }
            catch (Exception ex)
            {
                _uiLogger?.LogException($"while building the {packageSource} context menu for {productType} on the {TabTitle} tab", ex);
            }
        }

        #endregion

        #region Helpers


        /// <summary>
        /// Compares the product tree's current selections against the per-type
        /// baseline captured at the end of each <see cref="InitializeTreeAsync"/>.
        /// Includes in-flight edits across all trees, not just the primary.
        /// </summary>
        protected bool HasProductSelectionChanges()
        {
            // Pending Right Click Options edits count as unsaved whatever the trees show.
            if (_rcoOverlay.HasPendingEdits)
                return true;

            foreach (var tree in _productTreeViewModels)
            {
                var currentVendors = tree.BindingViewModel?.AllVendors?.Vendors;
                if (currentVendors == null)
                    continue;

                // A missing baseline for any tree ends the check as dirty, even if the later trees
                // match.
                if (!_baselineEnabledProductIds.TryGetValue(GetSelectionBaselineKey(tree.ProductType), out var baseline))
                {
                    // No baseline for this product type means the tree was never
                    // initialized for the active tenant/product type - treat as dirty
                    // so the dialog surfaces the change rather than silently eating it.
                    _uiLogger?.LogDebug(
                        $"No saved-selection baseline for '{tree.ProductType}' (tenant {GetTenantId()?.ToString() ?? "none"}); " +
                        "treating the product selection change as unsaved.");
                    return true;
                }

                // Product ids and configuration ids go into one set, so the baseline is compared
                // against both kinds at once.
                var currentSelected = new HashSet<Guid>();
                foreach (var vw in currentVendors)
                {
                    foreach (var pw in vw.Products)
                    {
                        if (pw.Selected == true && pw.Model?.ProductId is { } pid)
                            currentSelected.Add(pid);

                        // Configurations embedded in tree-nodes count too
                        if (pw.Configurations is not null)
                        {
                            foreach (var cfg in pw.Configurations)
                            {
                                // Configurations with an empty id are never counted as selected.
                                if (cfg.Selected == true && cfg.ConfigId != Guid.Empty)
                                    currentSelected.Add(cfg.ConfigId);
                            }
                        }
                    }
                }

                // Set comparison, so order and duplicates don't matter. The first tree that
                // differs ends the check.
                if (!currentSelected.SetEquals(baseline))
                    return true;
            }

            return false;
        }

        /// <summary>
        /// True when the user has explicitly toggled the checkbox for at least one product
        /// in the given type during the current session, vs the tree being in its freshly-
        /// initialized state. Compares current selections against the captured baseline.
        /// </summary>
        protected bool HasUserToggledSelection(ProductType productType)
        {
            var tree = GetTree(productType);
            var currentVendors = tree?.BindingViewModel?.AllVendors?.Vendors;
            if (currentVendors == null)
                return false;

            // No tree or no bound vendors means no toggle. A bound tree without a baseline counts
            // as toggled.
            if (!_baselineEnabledProductIds.TryGetValue(GetSelectionBaselineKey(productType), out var baseline))
                return true;

            var currentSelected = new HashSet<Guid>();
            foreach (var vw in currentVendors)
            {
                foreach (var pw in vw.Products)
                {
                    if (pw.Selected == true && pw.Model?.ProductId is { } pid)
                        currentSelected.Add(pid);

                    // Include configurations that the user checked through the tree
                    if (pw.Configurations is not null)
                    {
                        foreach (var cfg in pw.Configurations)
                        {
                            if (cfg.Selected == true && cfg.ConfigId != Guid.Empty)
                                currentSelected.Add(cfg.ConfigId);
                        }
                    }
                }
            }
            return !currentSelected.SetEquals(baseline);
        }

        /// <summary>
        /// AB#53102: true when a tree-rebuild result would silently shrink the persisted product
        /// selection for <paramref name="productType"/> - i.e. some of the product ids that are
        /// currently persisted (<paramref name="persistedProductIds"/>) are missing from
        /// <paramref name="rebuiltProductIds"/> while still present in the product tree, AND the
        /// user has not made a product selection edit this session.
        /// Ids that are null or empty are ignored.
        /// </summary>
        protected bool ShouldPreserveAgainstSilentShrink(
            ProductType productType,
            IEnumerable<Guid?> persistedProductIds,
            IEnumerable<Guid?> rebuiltProductIds,
            string context)
        {
            // Nothing persisted means nothing can shrink.
            var persisted = ToProductIdSet(persistedProductIds);
            if (persisted.Count == 0)
                return false;

            // Persisted ids the rebuild no longer returns. For example, persisted {A, B, C},
            // rebuilt {A} and a tree holding {A, B} give {B, C} here and {B} after the intersect
            // below, so B is preserved unless the user edited this session.
            var dropping = new HashSet<Guid>(persisted);
            dropping.ExceptWith(ToProductIdSet(rebuiltProductIds));
            if (dropping.Count == 0)
                return false;

            // Only ids that are STILL IN THE CATALOG count as a silent shrink - a product
            // removed from the catalog should not be preserved. GetTreeProductIds covers
            // the tree for this product type; if the id isn't in it, the catalog removed it.
            dropping.IntersectWith(GetTreeProductIds(productType));
            if (dropping.Count == 0)
                return false;

            // A deliberate edit this session lets the smaller selection through.
            if (HasUserEditedSelectionThisSession(productType))
                return false;

            _uiLogger?.LogWarning(
                $"AB#53102: refusing to drop {dropping.Count} persisted {context} item(s) still present in " +
                $"the catalog that the product tree returned as disabled, with no in-session user edit - " +
                $"preserving the persisted selection. This usually means the tree returned a degraded subset " +
                $"after a remote-UI reconnect or reload.");
            return true;
        }

        /// <summary>
        /// True when the user has added or removed at least one product during the current session -
        /// a checkbox toggle OR a Right Click Options pending edit. Used to distinguish a
        /// deliberate empty selection from a degraded reload that dropped all checkboxes.
        /// </summary>
        protected bool HasUserEditedSelectionThisSession(ProductType productType)
            => HasUserToggledSelection(productType) || HasPendingRightClickEditsForType(productType);

        /// <summary>
        /// True when at least one pending Right-Click-Options overlay entry in the current
        /// session targets a product of the given <paramref name="productType"/> for the
        /// currently-active tenant.
        /// </summary>
        private bool HasPendingRightClickEditsForType(ProductType productType)
        {
            if (!_rcoOverlay.HasPendingEdits)
                return false;

            var normalizedTenant = GetTenantId();
            foreach (var kvp in _rcoOverlay.PendingEntries)
            {
                if (kvp.Key.ProductType != productType)
                    continue;
                // The entry's tenant must equal the current tenant exactly, so a null tenant only
                // matches a null key.
                if (kvp.Key.TenantId == normalizedTenant)
                    return true;
            }

            return false;
        }

        /// <summary>
        /// Collects every <c>ProductId</c> in the product tree for
        /// <paramref name="productType"/>, walking vendors -> products.
        /// </summary>
        private HashSet<Guid> GetTreeProductIds(ProductType productType)
        {
            var ids = new HashSet<Guid>();
            var vendorWrappers = GetTree(productType)?.BindingViewModel?.AllVendors?.Vendors;
            if (vendorWrappers == null)
                return ids;

            foreach (var vw in vendorWrappers)
                foreach (var pw in vw.Products)
                    if (pw.Model?.ProductId is { } pid)
                        ids.Add(pid);

            return ids;
        }

        private static HashSet<Guid> ToProductIdSet(IEnumerable<Guid?> ids)
        {
            var set = new HashSet<Guid>();
            if (ids == null)
                return set;
            foreach (var id in ids)
            {
                // Null and empty ids are dropped, so they never count as persisted or rebuilt.
                if (id.HasValue && id.Value != Guid.Empty)
                    set.Add(id.Value);
            }
            return set;
        }

        /// <summary>
        /// Called when the app update service finishes refreshing the FilterIndex in the background
        /// (e.g. after a live winget detection)
        ///
        /// Only refreshes the filter counts - does not touch the product tree itself,
        /// so scroll position and selections are untouched
        /// </summary>
        private void OnFilterIndexUpdated(FilterIndexUpdatedEvent e)
        {
            if (!SupportedProductTypes.Contains(e.ProductType))
                return;

            // Ignore events raised for another tenant
            var currentTenantId = GetTenantId()?.ToString();
            // With no current tenant, only events without an environment id match. Otherwise ids
            // are compared ignoring case.
            var matchesTenant = string.IsNullOrEmpty(currentTenantId)
                ? string.IsNullOrEmpty(e.EnvironmentId)
                : string.Equals(currentTenantId, e.EnvironmentId, StringComparison.OrdinalIgnoreCase);
            if (!matchesTenant)
                return;

            foreach (var tree in _productTreeViewModels)
                tree.BindingViewModel?.UpdateStats();
        }

        /// <summary>
        /// Called when CoreSettingsService finishes a save operation
        ///
        /// Refreshes the tenant display, filter counts and configuration state - does not
        /// rebuild the product tree itself, so scroll position and selections are untouched
        /// </summary>
        private async void OnCoreSettingsSaved(CoreSettingsSavedEvent e)
        {
            // Bulk operations (Clear All Settings) suppress this handler while they run
            // and publish one final CoreSettingsSavedEvent at the end.
            if (_suppressCoreSettingsSavedHandler)
                return;

            // Drop pending tenants whose authentication settings are now properly configured.
            if (_pendingTenantIds.Count > 0)
            {
                // Tenants stay pending until their saved authentication settings are properly
                // configured. If settings or their tenant list are null, none are dropped.
                var savedSettings = _coreSettingsService.GetCoreSettings();
                if (savedSettings?.IntuneTenants != null)
                {
                    _pendingTenantIds.RemoveWhere(id =>
                        savedSettings.IntuneTenants.Any(t =>
                            t.Id == id && (t.AuthenticationSettings?.IsProperlyConfigured() ?? false)));
                }
            }

            // Defer the UI refresh to background priority on the UI dispatcher
            var dispatcher = _uiDispatcher ?? System.Windows.Application.Current?.Dispatcher;
            if (dispatcher is not null)
            {
                // Not awaited, so the handler returns before the refresh runs.
                dispatcher.InvokeAsync(async () =>
                {
                    await RefreshPostSaveUiStateAsync();
                }, DispatcherPriority.Background);
            }
            else
            {
                // No dispatcher available, so the refresh runs inline on the calling thread.
                await RefreshPostSaveUiStateAsync();
            }
        }

        private async Task RefreshPostSaveUiStateAsync()
        {
            // Re-runs every UI-side refresh against the settings as they are after the save

            RefreshAvailableTenantsDisplay();
            foreach (var tree in _productTreeViewModels)
                tree.BindingViewModel?.UpdateStats();

            await RefreshConfigurationStateAsync();
        }

        /// <summary>
        /// Called when CoreSettingsService imports core settings
        /// (clears and repopulates server-driven pattern collections - old instances
        /// become invalid, so do a full tree reload)
        /// </summary>
        private async void OnCoreSettingsImported(CoreSettingsImportedEvent e)
        {
            _uiLogger?.LogInformation($"{TabTitle}: Settings imported — reloading product tree");
            // Cleared before the reload, as in the license-refresh path below.
            IsInitialized = false;
            await LoadDataAsync();
        }

        /// <summary>
        /// Reloads the product tree when the set of tenants has changed.
        /// </summary>
        private async void OnTenantListChanged(TenantListChangedEvent e)
        {
            // Nothing to compare until the tab has tenants and has loaded.
            if (AvailableTenants == null || !IsInitialized)
                return;

            // Reloads only when the tenant list actually differs.
            if (HasTenantListChanged())
                await LoadDataAsync();
        }

        private async void OnFeaturesRefreshed(FeaturesRefreshedEvent e)
        {
            // Re-posts itself to the UI dispatcher and returns. The re-posted call is not awaited.
            if (_uiDispatcher is not null && !_uiDispatcher.CheckAccess())
            {
                _uiDispatcher.InvokeAsync(() => OnFeaturesRefreshed(e));
                return;
            }

            _uiLogger?.LogDebug($"{TabTitle} received FeaturesRefreshedEvent (LicenseRefreshed={e.LicenseRefreshed}) - refreshing configuration state");

            // If the tab was already initialized (defaults were loaded on first visit),
            // a post-load license refresh means the product list may have expanded or
            // shrunk. Reload the tree to reflect the new catalog.
            var wasAlreadyInitialized = IsInitialized;

            // Runs before the tenant properties are raised, so they see the refreshed
            // configuration state.
            await RefreshConfigurationStateAsync();

            // Re-evaluate tenant-related state after a feature refresh.
            RaisePropertyChanged(nameof(IsMSP));
            await RefreshTenantManagerEnabledAsync();
            RaisePropertyChanged(nameof(TenantManagerEnabled));
            RaisePropertyChanged(nameof(ShowLegacyTenantSelector));

            // LicenseRefreshed means the catalog availability may have changed - re-init
            // the tree from the current catalog.
            //
            // Only reload if the tab was already initialized - on first load IsConfigured
            // goes from false to true, but vendors haven't been populated yet, so we'd
            // just hit the "vendors is null" path and log a warning
            if (e.LicenseRefreshed && IsConfigured && wasAlreadyInitialized)
            {
                _uiLogger?.LogInformation($"{TabTitle} license refreshed — reloading product tree with updated catalog");
                // Cleared before the reload so the tab is treated as not yet loaded.
                IsInitialized = false;
                await LoadDataAsync();
            }
        }

        private async void OnCloudConfigUpdated(CloudConfigUpdatedEvent e)
        {
            // Only tabs with a cloud-backed tree react to a cloud connect/disconnect.
            if (CustomTree == null && WinGetTree == null)
                return;

            // Re-posts itself to the UI dispatcher and returns. The re-posted call is not awaited.
            if (_uiDispatcher is not null && !_uiDispatcher.CheckAccess())
            {
                _uiDispatcher.InvokeAsync(() => OnCloudConfigUpdated(e));
                return;
            }

            _uiLogger?.LogDebug($"{TabTitle} received cloud config updated event - refreshing cloud-backed product state");

            // This handler is async void, so an exception not caught here would be raised on the
            // synchronization context instead of reaching a caller.
            try
            {
                if (CustomTree != null)
                {
                    var customProductsConfigurationResult = await CheckCustomProductsConfigurationAsync();
                    // The result is cached before the tree refresh, so it is kept even if the
                    // refresh throws.
                    _lastCustomProductsConfigurationResult = customProductsConfigurationResult;
                    await RefreshCloudBackedTreeAfterConfigChangeAsync(CustomTree, customProductsConfigurationResult, "custom products");
                }

                if (WinGetTree != null)
                {
                    var wingetProductsConfigurationResult = await CheckWinGetProductsConfigurationAsync();
                    // The result is cached before the tree refresh, so it is kept even if the
                    // refresh throws.
                    _lastWinGetProductsConfigurationResult = wingetProductsConfigurationResult;
                    await RefreshCloudBackedTreeAfterConfigChangeAsync(WinGetTree, wingetProductsConfigurationResult, "external apps");
                }
            }
            catch (Exception ex)
            {
                _uiLogger?.LogException($"refreshing cloud-backed product state in {TabTitle} after cloud config change", ex);
            }
        }

        /// <summary>
        /// Re-evaluates a cloud-backed tree's availability after a cloud connect/disconnect.
        /// A tree that is no longer configured is hidden and shows its empty state; a tree
        /// that just became configured on an already initialized tab loads its vendors and
        /// is initialized.
        /// </summary>
        private async Task RefreshCloudBackedTreeAfterConfigChangeAsync(ProductTreeViewModel tree, ConfigurationResult result, string feedName)
        {
            var wasConfigured = tree.IsConfigured;
            // The new state is stored first, so the check below compares against the previous
            // value.
            tree.IsConfigured = result.IsConfigured;

            if (!result.IsConfigured)
            {
                // An unconfigured tree is hidden and shows its empty state with the connect
                // command.
                tree.IsVisible = false;
                tree.EmptyState.ApplyConfiguration(result, ConfigureConnectionCommand);
                return;
            }

            // Tree was already fully loaded - nothing to bring in
            if (wasConfigured || !IsInitialized)
                return;

            _uiLogger?.LogInformation($"{TabTitle} {feedName} became available after cloud connect — loading");
            // Reached only when the tree went from unconfigured to configured on an already
            // initialized tab.
            var success = await tree.LoadVendorsAsync();
            // A failed load or null vendors leaves the tree marked configured but not initialized.
            if (success && tree.Vendors != null)
            {
                // An empty feed shows its empty state instead of initializing the tree.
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

                var enabledProductIds = GetEnabledProductIdsForTree(tree);
                await InitializeTreeAsync(tree, tree.Vendors, enabledProductIds);
            }
        }

        #endregion
    }
}
