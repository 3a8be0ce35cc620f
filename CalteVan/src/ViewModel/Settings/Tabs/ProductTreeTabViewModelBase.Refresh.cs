/*
 * Handles refreshing and context-menu actions for a settings tab that hosts several product trees:
 * a primary tree, a custom-products tree and a WinGet tree. RefreshDataAsync walks every
 * registered tree and reloads its vendors. Each tree then either gets an empty state or is
 * re-initialized with its enabled products, and the tab-level Vendors and TotalCount are copied
 * from the primary tree. PerformFullRefreshAsync and PerformCustomProductsRefreshAsync are the
 * tab-level refresh paths; the custom path runs a configuration check first and branches on the
 * load outcome. A context-menu action is packed into a context and passed to the context menu
 * service, retried once after a save if the service asks for one, and its effects are then pushed
 * to every tree through flags, configuration wrappers, filter indices, metadata-only suffixes and
 * stats.
 */
using static PelbeFen.Enums;
using CalteVan.Services;
using CalteVan.UIResources;
using CalteVan.ViewModel.ProductTree;
using System;
using System.Collections.Generic;
using System.Linq;
using System.Threading.Tasks;
using AlroRex.Repositories.Interfaces;
using AlroRex.Services.Interfaces;
using AlroRex.Services.ProductTree;
using TordeNia.Configuration;
using CalteVan.Wrapper;
using velveren.Logger.Extensions;

namespace CalteVan.ViewModel.Settings.Tabs
{
    /// <summary>
    /// Base class for tabs that display products in ProductTreeTreeView.
    /// </summary>
    public abstract partial class ProductTreeTabViewModelBase : ViewModelBase
    {
        /// <summary>
        /// Refreshes the product catalog by re-querying the repository and re-initializing tree views
        /// while preserving enabled state via EnableProducts.
        /// </summary>
        public async Task RefreshDataAsync()
        {
            // The progress indicator is disposed only when this using block ends, after the
            // finally below has cleared IsLoading, so it stays up for the whole refresh, including
            // the error dialog.
            using (ProgressService.Show(new ProgressOptions()))
            {
            try
            {
                // IsLoading is raised before any awaited work and is always cleared in the
                // finally, whether the refresh succeeds or throws.
                IsLoading = true;
                _uiLogger?.LogInformation($"{TabTitle} tab refreshing data");

                // Vendors is cleared before reloading and is only set again when the primary-type
                // tree reloads with vendors. If that tree fails to load or is routed to an empty
                // state, Vendors stays null after the refresh.
                Vendors = null;

                // Waits on the tab's cancellation token; a cancellation or failure here throws
                // into the catch below, so no tree is reloaded and an error dialog is shown.
                await _packageRepository.WaitForSupportedProductsToBeReady(_cancellationToken);

                // Refresh every tree, not just PublicTree.
                foreach (var tree in _productTreeViewModels)
                {
                    // A tree whose LoadVendorsAsync returns false gets no further handling in this
                    // loop, and neither does a tree whose Vendors is null after loading.
                    if (await tree.LoadVendorsAsync())
                    {
                        if (tree.Vendors != null)
                        {
                            // Reaching this log means the tree loaded with a non-null vendor list,
                            // possibly empty.
                            _uiLogger?.LogInformation($"{TabTitle} tab: {tree.Title} reloaded {tree.Vendors.Count} vendors");

                            // WinGet tree  -  show empty state or populate with external apps
                            if (tree == WinGetTree && tree.Vendors.Count == 0)
                            {
                                // Only the WinGet and custom trees get an empty state for zero
                                // vendors. Any other tree with zero vendors, including the primary
                                // one, still goes through InitializeTreeAsync below.
                                ConfigureWinGetEmptyState(tree);
                                _uiLogger?.LogInformation($"{TabTitle} tab: no WinGet products returned from the cloud portal");
                            }
                            else if (tree == CustomTree && tree.Vendors.Count == 0)
                            {
                                ConfigureCustomProductsEmptyState(tree);
                                _uiLogger?.LogInformation($"{TabTitle} tab: no custom products returned from the cloud portal");
                            }
                            else
                            {
                                // The enabled IDs are computed before InitializeTreeAsync rebuilds
                                // the tree, so the selection passed in reflects the state before
                                // the rebuild.
                                var enabledProductIds = GetEnabledProductIdsForTree(tree);
                                await InitializeTreeAsync(tree, tree.Vendors, enabledProductIds);

                                _uiLogger?.LogInformation($"{TabTitle} tab: Re-initialized tree '{tree.ProductType}' with {enabledProductIds.Count} enabled products");

                                // Update Vendors/TotalCount/Stats from the primary tree
                                if (tree.ProductType == PrimaryProductType)
                                {
                                    Vendors = tree.Vendors;
                                    // TotalCount counts every product under every vendor, enabled
                                    // or not; for example, vendors holding 3 and 5 products give a
                                    // total of 8.
                                    TotalCount = tree.Vendors.Sum(v => v.Products.Count);
                                    // Runs after Vendors and TotalCount are assigned, so the
                                    // selected count is taken against the freshly loaded catalog.
                                    UpdateSelectedCount();
                                }

                                _uiLogger?.LogInformation($"{TabTitle} tab: {tree.Title} refresh complete");
                            }
                        }
                    }
                }
            }
            catch (Exception ex)
                {
                    // An exception from any tree ends the loop, so trees later in the list are not
                    // refreshed. The failure is logged and shown to the user with the exception
                    // message.
                    _uiLogger?.LogException($"refreshing {TabTitle} catalog", ex);
                    MessageDialogService.ShowError(
                        "Failed to refresh product catalog: " + ex.Message,
                        "Refresh Error");
                }
                finally
                {
                    IsLoading = false;
                }
            }
        }

        /// <summary>
        /// Delegates to <see cref="RefreshDataAsync"/>.
        /// </summary>
        public override async Task RefreshAsync()
        {
            // Overrides the base refresh so that a generic refresh request goes through the same
            // multi-tree reload as RefreshDataAsync.
            await RefreshDataAsync();
        }

        /// <summary>
        /// Resets change tracking baselines after a successful save or revert.
        /// </summary>
        public override void ResetChangeTracking()
        {
            // The base reset runs first. Each tree then records its current selection as the new
            // baseline, so later change detection compares against the saved or reverted state.
            base.ResetChangeTracking();

            foreach (var tree in _productTreeViewModels)
            {
                CaptureSelectionBaseline(tree);
            }

            // Re-set vendors directly on filter VM to rebuild product name index after revert.
            if (PublicTree?.FilterViewModel != null && Vendors != null)
            {
                // Live filter providers are reattached before SetVendors rebuilds the product name
                // index for the public tree.
                ConfigureLiveFilterProviders(PublicTree.FilterViewModel, PublicTree);
                // The public tree is fed the tab-level Vendors models directly, and resetState:
                // true clears its current filter state.
                PublicTree.FilterViewModel.SetVendors(Vendors, resetState: true);
            }

            // Also update filter VMs for Custom and WinGet tabs
            if (CustomTree?.FilterViewModel != null)
            {
                // The custom and WinGet trees read their vendor list from the binding view model,
                // because the tab-level Vendors only mirrors the primary tree.
                var vendors = CustomTree.BindingViewModel?.AllVendors?.Vendors;
                if (vendors != null)
                {
                    // The binding view model holds wrapper objects, so they are projected to their
                    // Model instances before being passed to SetVendors.
                    var vendorModels = vendors.Select(w => w.Model).ToList();
                    ConfigureLiveFilterProviders(CustomTree.FilterViewModel, CustomTree);
                    CustomTree.FilterViewModel.SetVendors(vendorModels, resetState: true);
                }
            }
            if (WinGetTree?.FilterViewModel != null)
            {
                var vendors = WinGetTree.BindingViewModel?.AllVendors?.Vendors;
                if (vendors != null)
                {
                    var vendorModels = vendors.Select(w => w.Model).ToList();
                    ConfigureLiveFilterProviders(WinGetTree.FilterViewModel, WinGetTree);
                    // The WinGet tree passes resetState: false, while the public and custom trees
                    // pass true.
                    WinGetTree.FilterViewModel.SetVendors(vendorModels, resetState: false);
                }
            }
        }

        /// <summary>
        /// Common full refresh logic for a ProductTreeTreeView tab.
        /// Loads the tab data, checks if products exist, and initializes
        /// the appropriate tree ViewModel. The caller provides a callback for
        /// tab-specific tree initialization.
        /// </summary>
        protected async Task PerformFullRefreshAsync(
            IProductMatchingService productMatchingService,
            List<TordeNia.SearchPattern> searchPatterns,
            Func<Task> initializeTreeViewModelAsync,
            string logContext,
            ProductType? targetProductType = null)
        {
            try
            {
                // The tree is hidden while LoadDataAsync runs. It is shown again only if vendors
                // are found or an exception occurs.
                IsProductTreeVisible = false;

                await LoadDataAsync();

                // Starts from the tab-level Vendors and switches to the target tree's vendors only
                // when a target type is given and that tree exists with a non-null list. Otherwise
                // it falls back to Vendors.
                var checkVendors = Vendors;
                if (targetProductType.HasValue)
                {
                    var targetTree = GetTree(targetProductType.Value);
                    if (targetTree?.Vendors != null)
                    {
                        checkVendors = targetTree.Vendors;
                    }
                }

                // With a null or empty vendor list, the callback is skipped, nothing is logged and
                // IsProductTreeVisible stays false.
                if (checkVendors != null && checkVendors.Any())
                {
                    // The callback is optional; when it is null, the tree is simply made visible.
                    if (initializeTreeViewModelAsync != null)
                    {
                        await initializeTreeViewModelAsync();
                    }

                    IsProductTreeVisible = true;

                    _uiLogger?.LogInformation($"{logContext} fully refreshed");
                }
            }
            catch (Exception ex)
            {
                _uiLogger?.LogException($"refreshing {logContext}", ex);
                MessageDialogService.ShowError(
                    $"Failed to refresh {logContext}: {ex.Message}",
                    "Refresh Error");
                // On failure the tree is made visible again so the tab is not left hidden after
                // the error dialog.
                IsProductTreeVisible = true;
            }
        }

        /// <summary>
        /// Custom-products refresh. Runs the configuration check and then reloads
        /// the tree. Unlike <see cref="PerformFullRefreshAsync"/> this does not
        /// short-circuit when the tree is already populated.
        /// </summary>
        protected async Task PerformCustomProductsRefreshAsync(ProductType productType, string logContext)
        {
            // The lookup happens before the try. A missing tree only logs a warning and returns
            // without touching IsProductTreeVisible.
            var tree = GetTree(productType);
            if (tree == null)
            {
                _uiLogger?.LogWarning($"Cannot refresh custom products for {logContext} - no {productType} tree was registered");
                return;
            }

            try
            {
                IsProductTreeVisible = false;
                // This flag decides three things: which configuration check runs, which cached
                // result field receives it, and which empty state is used when the tree is empty
                // or fails to load.
                var isWinGetTree = IsWinGetProductType(productType);

                var configResult = isWinGetTree
                    ? await CheckWinGetProductsConfigurationAsync()
                    : await CheckCustomProductsConfigurationAsync();
                // The check result is stored both on the tree and in the per-kind field, whether
                // or not the check passed.
                tree.IsConfigured = configResult.IsConfigured;
                if (isWinGetTree) _lastWinGetProductsConfigurationResult = configResult;
                else _lastCustomProductsConfigurationResult = configResult;

                // An unconfigured source clears the tree and shows the check's reason. The early
                // return still passes through the finally, so the empty state becomes visible.
                if (!configResult.IsConfigured)
                {
                    // Use the reason returned by the check and reflect it in the empty-state UI.
                    tree.Clear();
                    tree.EmptyState.ApplyConfiguration(configResult, ConfigureConnectionCommand);
                    _uiLogger?.LogInformation($"{logContext}: custom products are unavailable - {configResult.Message}");
                    return;
                }

                // The reload outcome, not the vendor count, decides which branch below runs; the
                // count is only logged.
                var outcome = await tree.ReloadVendorsAsync();
                _uiLogger?.LogDebug($"{logContext}: custom products reload returned {outcome} with {tree.Vendors?.Count ?? 0} vendor(s)");

                switch (outcome)
                {
                    case TreeLoadOutcome.Loaded:
                        // Only a Loaded outcome initializes the tree; the other outcomes replace
                        // its contents with an empty state.
                        await InitializeTreeByProductTypeAsync(productType);
                        _uiLogger?.LogInformation($"{logContext} refreshed with {tree.Vendors?.Count ?? 0} vendor(s)");
                        break;
                    case TreeLoadOutcome.Empty:
                        if (isWinGetTree)
                        {
                            ConfigureWinGetEmptyState(tree);
                            _uiLogger?.LogInformation($"{logContext}: no WinGet products returned from the cloud portal");
                        }
                        else
                        {
                            ConfigureCustomProductsEmptyState(tree);
                            _uiLogger?.LogInformation($"{logContext}: no custom products returned from the cloud portal");
                        }
                        break;
                    // Any outcome other than Loaded or Empty falls here and is treated as a load
                    // failure.
                    default: // LoadFailed
                        ConfigureCloudProductsLoadFailedEmptyState(tree, isWinGetTree);
                        _uiLogger?.LogWarning($"{logContext}: failed to load products from the cloud portal");
                        break;
                }
            }
            catch (Exception ex)
            {
                _uiLogger?.LogException($"refreshing {logContext}", ex);
                MessageDialogService.ShowError(
                    $"Failed to refresh {logContext}: {ex.Message}",
                    "Refresh Error");
            }
            finally
            {
                // Runs on every path after the tree lookup succeeds, including the unconfigured
                // early return and exceptions, so the tree or its empty state is always shown.
                IsProductTreeVisible = true;
            }
        }

        /// <summary>
        /// Marks the WinGet tree as configured but empty. The primary action opens the external
        /// apps page in the portal, and the secondary action re-runs the tab refresh through
        /// RefreshCommand.
        /// </summary>
        private void ConfigureWinGetEmptyState(ProductTreeViewModel tree)
        {
            tree.IsConfigured = true;
            tree.Clear();
            tree.EmptyState.Title = "No External Apps Added";
            tree.EmptyState.Message = "No external apps have been added in the RallaTix Cloud portal. Add apps under App Catalog > External in the Cloud portal to see them here.";
            tree.EmptyState.ActionLabel = "Open External Apps";
            tree.EmptyState.ConfigurationTarget = TordeNia.Configuration.ConfigurationTarget.Cloud;
            tree.EmptyState.Command = new DelegateCommand(() => NavigateToUrl("https://portal.rallatix.example/app-catalog/external"));
            tree.EmptyState.SecondaryActionLabel = "Refresh";
            tree.EmptyState.SecondaryCommand = RefreshCommand;
        }

        /// <summary>
        /// Same layout as the WinGet empty state, except that IsConfigured is set to false and the
        /// primary action opens the custom apps page.
        /// </summary>
        private void ConfigureCustomProductsEmptyState(ProductTreeViewModel tree)
        {
            tree.IsConfigured = false;
            tree.Clear();
            tree.EmptyState.Title = "No Custom Products Added";
            tree.EmptyState.Message = "No custom products have been added in the RallaTix Cloud portal. Add custom products in the Cloud portal to see them here.";
            tree.EmptyState.ActionLabel = "Open Custom Apps";
            tree.EmptyState.ConfigurationTarget = TordeNia.Configuration.ConfigurationTarget.Cloud;
            tree.EmptyState.Command = new DelegateCommand(() => NavigateToUrl("https://portal.rallatix.example/app-catalog/custom"));
            tree.EmptyState.SecondaryActionLabel = "Refresh";
            tree.EmptyState.SecondaryCommand = RefreshCommand;
        }

        /// <summary>
        /// Used for both tree kinds, choosing texts by isWinGet. The secondary action is set to
        /// null so a Refresh button left over from an earlier empty state does not remain.
        /// </summary>
        private void ConfigureCloudProductsLoadFailedEmptyState(ProductTreeViewModel tree, bool isWinGet)
        {
            tree.IsConfigured = false;
            tree.Clear();
            tree.EmptyState.Title = isWinGet
                ? "External Apps Not Available"
                : "Custom Products Not Available";
            tree.EmptyState.Message = isWinGet
                ? "Unable to load external apps from cloud portal. Please check your cloud connection in the Cloud tab."
                : "Unable to load custom products from cloud portal. Please check your cloud connection in the Cloud tab.";
            tree.EmptyState.ActionLabel = "Configure Connection";
            tree.EmptyState.ConfigurationTarget = TordeNia.Configuration.ConfigurationTarget.Cloud;
            tree.EmptyState.Command = ConfigureConnectionCommand;
            tree.EmptyState.SecondaryCommand = null;
            tree.EmptyState.SecondaryActionLabel = null;
        }

        /// <summary>
        /// Gets the product name for a given search pattern by looking up its product ID
        /// in the given vendors. Works even for disabled products since we search the full catalog.
        /// </summary>
        protected string GetProductNameFromSearchPattern(List<TordeNia.Vendor> vendors, TordeNia.SearchPattern searchPattern)
        {
            // A null vendor list or pattern yields an empty string, the same value returned when
            // no product matches.
            if (vendors == null || searchPattern == null)
            {
                return string.Empty;
            }

            // Vendors are scanned in list order and the first product with a matching ProductId
            // wins. For example, if two vendors both list ID 7, the earlier vendor's name is
            // returned.
            foreach (var vendor in vendors)
            {
                var product = vendor.Products.FirstOrDefault(p =>
                    p.ProductId == searchPattern.ProductId);

                if (product != null)
                {
                    return product.Name;
                }
            }

            return string.Empty; // Not found in this tab's vendors
        }

        /// <summary>
        /// Handles context menu actions from the ProductTreeView.
        /// </summary>
        private async void OnContextMenuActionRequested(object sender, ContextMenuActionEventArgs e)
        {
            // The raw selected item is unwrapped for the context, while later sync steps receive
            // the original e.SelectedItem.
            var selectedItem = UnwrapSelectedItem(e.SelectedItem);

            // Derive product type from the PackageSource of the ActionId that triggered this event
            var effectiveProductType = e.PackageSource == PackageSource.WinGet && WinGetTree != null
                ? WinGetTree.ProductType
                : e.PackageSource == PackageSource.Customer && CustomTree != null
                    ? CustomTree.ProductType
                    : PrimaryProductType;

            // When the tree matching the PackageSource is not registered, the primary product type
            // is used instead.
            var context = new ContextMenuActionContext
            {
                SelectedItem = selectedItem,
                ProductType = effectiveProductType,
                PackageSource = e.PackageSource,
                CurrentTenant = GetCurrentTenant(),
                TenantId = GetTenantId(),
                UseProgramDataForLogging = UseProgramDataForLogging,
                IsMultitenantEnabled = IsMultitenantEnabled(),
                HasChanges = HasChanges,
                Vendors = Vendors,
                IsProductEnabled = IsProductEnabled,
                GetRightClickOptions = GetRightClickOptions,
                SupportedProductTarget = SupportedProductTarget,
                Resolver = _rcoResolver,
                Overlay = _rcoOverlay,
                CancellationToken = _cancellationToken,
                RequestSettingsSaveAsync = RequestSettingsSaveAsync
            };

            // The service signals that settings must be saved first by returning the error message
            // SAVE_REQUIRED rather than a dedicated flag.
            var result = await _contextMenuService.HandleActionAsync(e.Action, context);

            // The action needs saved settings first. On success we retry the action with
            // the fresh post-save tenant; on cancel, we just return silently -  the change
            // stays in the UI for a later Save click.
            if (result.ErrorMessage == "SAVE_REQUIRED")
            {
                // ConfigureAwait(true) keeps the continuation on the captured context, because the
                // code after it reads view-model state and updates trees.
                var saved = await RequestSettingsSaveAsync().ConfigureAwait(true);
                if (!saved)
                {
                    return; // User cancelled the dialog  -  keep edited state, no error shown
                }

                // The context is rebuilt so that the tenant, tenant ID, HasChanges and Vendors are
                // read again after the save. The action is retried only once.
                context = new ContextMenuActionContext
                {
                    SelectedItem = selectedItem,
                    ProductType = effectiveProductType,
                    PackageSource = e.PackageSource,
                    CurrentTenant = GetCurrentTenant(),
                    TenantId = GetTenantId(),
                    UseProgramDataForLogging = UseProgramDataForLogging,
                    IsMultitenantEnabled = IsMultitenantEnabled(),
                    HasChanges = HasChanges,
                    Vendors = Vendors,
                    IsProductEnabled = IsProductEnabled,
                    GetRightClickOptions = GetRightClickOptions,
                    SupportedProductTarget = SupportedProductTarget,
                    Resolver = _rcoResolver,
                    Overlay = _rcoOverlay,
                    CancellationToken = _cancellationToken,
                    RequestSettingsSaveAsync = RequestSettingsSaveAsync
                };
                result = await _contextMenuService.HandleActionAsync(e.Action, context);
            }

            // A failure without a message counts as an unhandled action and skips all propagation
            // below. A failure that carries a message still continues to the HasChanges and flag
            // checks.
            if (!result.Success && string.IsNullOrEmpty(result.ErrorMessage))
            {
                _uiLogger?.LogWarning($"Unhandled context menu action: {e.Action}");
                return;
            }

            if (result.HasChanges)
            {
                // Settings-changed is published before the trees are updated.
                PublishSettingsChanged(true);

                // ExcludeFromAutoEnroll is per product, so cascade to all trees.
                if (e.Action == ProductTreeContextMenuAction.ExcludeFromAutoEnroll)
                {
                    SyncExcludeFromAutoEnrollState(e.SelectedItem);
                    PublicTree?.BindingViewModel?.NotifyGroupViewModelsExcludedFromAutoEnrollChanged();
                    CustomTree?.BindingViewModel?.NotifyGroupViewModelsExcludedFromAutoEnrollChanged();
                    WinGetTree?.BindingViewModel?.NotifyGroupViewModelsExcludedFromAutoEnrollChanged();
                }

                // Push refreshed configuration state to every wrapper bound to this Product.
                if (_allowMultipleConfigurations && SyncConfigurationWrapperState(e.SelectedItem))
                {
                    PublicTree?.BindingViewModel?.NotifyGroupViewModelsConfigurationsChanged();
                    CustomTree?.BindingViewModel?.NotifyGroupViewModelsConfigurationsChanged();
                }

                // Filter indices are rebuilt before the metadata suffix refresh below, which reads
                // each tree's FilterIndex.
                RebuildAllFilterIndices();

                // A publishing-mode change can switch products between full content and
                // metadata only; refresh the "(metadata only)" row suffix.
                if (e.Action == ProductTreeContextMenuAction.SwitchToFullContent ||
                    e.Action == ProductTreeContextMenuAction.SwitchToMetadataOnly)
                {
                    RefreshMetadataStateDecorations();
                }

                // Stats are updated last, after all tree state has been synced.
                UpdateAllStats();
            }

            // The menu rebuild depends only on the action type, so it runs even when the result
            // reported no changes.
            if (IsFlagBasedAction(e.Action))
            {
                RefreshContextMenuForFlagUpdate(e.SelectedItem, e.PackageSource);
            }
        }

        /// <summary>
        /// Accepts either a product or a configuration selection and resolves both to the model
        /// product. Wrappers are matched by reference, not by ProductId, across the public and
        /// custom trees only.
        /// </summary>
        private bool SyncConfigurationWrapperState(object selectedItem)
        {
            TordeNia.Product modelProduct = null;
            if (selectedItem is TordeNia.Product product) modelProduct = product;
            else if (selectedItem is ProductConfigurationSelection selection) modelProduct = selection.Product;
            if (modelProduct == null) return false;

            var groupVms = new[] { PublicTree?.BindingViewModel, CustomTree?.BindingViewModel };
            var changed = false;
            foreach (var groupVm in groupVms)
            {
                if (groupVm?.AllVendors?.Vendors == null) continue;
                foreach (var vendor in groupVm.AllVendors.Vendors)
                {
                    foreach (var wrapper in vendor.Products)
                    {
                        if (ReferenceEquals(wrapper.Model, modelProduct))
                        {
                            // Every matching wrapper is refreshed with no early exit, and the |=
                            // makes the result true if any of them reports a change.
                            changed |= wrapper.RefreshConfigurations(_allowMultipleConfigurations);
                        }
                    }
                }
            }
            return changed;
        }

        private static bool IsFlagBasedAction(ProductTreeContextMenuAction action)
        {
            return action == ProductTreeContextMenuAction.ExcludeFromAutoEnroll;
        }

        private void RefreshContextMenuForFlagUpdate(object selectedItem, PackageSource packageSource)
        {
            try
            {
                // A product uses its own Enabled flag, and a vendor counts as enabled if any of
                // its products is enabled. Any other item is treated as disabled.
                var isEnabled = selectedItem is TordeNia.Product p
                    ? p.Enabled
                    : (selectedItem is TordeNia.Vendor v && v.Products.Any(pr => pr.Enabled));

                // Route the rebuild to the tree matching the row's PackageSource.
                var rebuildProductType = packageSource switch
                {
                    PackageSource.WinGet => WinGetTree?.ProductType ?? PrimaryProductType,
                    PackageSource.Customer => CustomTree?.ProductType ?? PrimaryProductType,
                    _ => PrimaryProductType
                };

                // The menu is rebuilt for the tree matching the PackageSource, falling back to the
                // primary type when that tree is absent.
                _contextMenuFactory.BuildContextMenu(
                    selectedItem,
                    isEnabled,
                    SupportedProductTarget,
                    rebuildProductType,
                    packageSource,
                    GetCurrentTenant(),
                    _rcoResolver,
                    _rcoOverlay,
                    _allowMultipleConfigurations);
            }
            catch (Exception ex)
            {
                // A rebuild failure is only logged. The action has already been applied, so no
                // dialog is shown.
                _uiLogger?.LogException("refreshing context menu after flag update", ex);
            }
        }

        /// <summary>
        /// Refreshes the "(metadata only)" row suffix on every product node, in every tree.
        /// Resolves the metadata-only flag per product from the tree's filter index, or via
        /// the right-click options resolver when there is no index.
        /// </summary>
        protected void RefreshMetadataStateDecorations()
        {
            // When the setting is off, the method returns at once and existing suffixes are left
            // as they are.
            if (!ShowMetadataStateInTree)
            {
                return;
            }

            try
            {
                // The tenant ID is read once and reused for every resolver call across all trees.
                var tenantId = GetTenantId();
                var decorated = 0;
                foreach (var tree in _productTreeViewModels)
                {
                    var bindingViewModel = tree?.BindingViewModel;
                    if (bindingViewModel?.AllVendors?.Vendors == null)
                    {
                        continue;
                    }

                    var productType = tree.ProductType;
                    var filterIndex = tree.FilterViewModel?.FilterIndex;
                    foreach (var vendor in bindingViewModel.AllVendors.Vendors)
                    {
                        foreach (var wrapper in vendor.Products)
                        {
                            var productId = wrapper.Model?.ProductId;
                            if (productId == null)
                            {
                                // A wrapper with no product ID has its suffix cleared by passing
                                // null, and it is not counted as decorated.
                                wrapper.SetMetadataOnlyState(null);
                                continue;
                            }

                            // Read the state from the filter index, falling back to the resolver
                            // when the tree has no index.
                            bool? metadataFlag;
                            // The filter index is preferred. The resolver is used only when a tree
                            // has no index. If neither exists, the node is left unchanged and not
                            // counted.
                            if (filterIndex != null)
                            {
                                metadataFlag = filterIndex.IsMetadataOnly(productId.Value);
                            }
                            else if (_rcoResolver != null)
                            {
                                var pseudoConfiguration = _rcoResolver.ResolveForProduct(
                                    productType,
                                    tenantId,
                                    productId.Value,
                                    FindVendorNameForProduct(productId.Value) ?? string.Empty,
                                    FindMcpDefaultEnabled(productId.Value),
                                    FindVendorIdForProduct(productId.Value));
                                // A null resolved configuration is treated as not metadata-only,
                                // so the resolver path always yields a non-null flag.
                                metadataFlag = pseudoConfiguration?.MetaData ?? false;
                            }
                            else
                            {
                                continue;
                            }

                            // Only nodes that receive a resolved flag are counted in the decorated
                            // total logged below.
                            wrapper.SetMetadataOnlyState(metadataFlag);
                            decorated++;
                        }
                    }
                }

                _uiLogger?.LogDebug($"AB#49444 {TabTitle} refreshed publishing-mode suffix on {decorated} product node(s).");
            }
            catch (Exception ex)
            {
                // Errors are logged without a dialog, and nodes already updated before the error
                // keep their new suffix.
                _uiLogger?.LogException("refreshing the product tree publishing-mode suffix", ex);
            }
        }

        /// <summary>
        /// Walks all three trees so that a flag change made in one tree is reflected in every tree
        /// showing the same vendor or product model.
        /// </summary>
        private void SyncExcludeFromAutoEnrollState(object selectedItem)
        {
            var trees = new[] { PublicTree?.BindingViewModel, CustomTree?.BindingViewModel, WinGetTree?.BindingViewModel };
            foreach (var groupVm in trees)
            {
                if (groupVm?.AllVendors?.Vendors == null) continue;

                foreach (var vendor in groupVm.AllVendors.Vendors)
                {
                    // For a vendor selection, each product is re-selected from its Enabled flag
                    // without updating the parent. VerifyCheckState then recomputes the vendor
                    // check state once, and the break stops scanning vendors in this tree.
                    if (selectedItem is TordeNia.Vendor selectedVendor && vendor.Model == selectedVendor)
                    {
                        foreach (var product in vendor.Products)
                        {
                            product.NotifyExcludedFromAutoEnrollChanged();
                            product.SetIsSelected(product.Model.Enabled, updateParent: false);
                        }
                        vendor.VerifyCheckState();
                        // Notify the vendor wrapper as well.
                        vendor.NotifyExcludedFromAutoEnrollChanged();
                        break;
                    }

                    // For a product selection, the inner break exits only the product loop, so the
                    // remaining vendors in the tree are still scanned. updateParent is true here
                    // because a single product's change must reach its vendor.
                    if (selectedItem is TordeNia.Product selectedProduct)
                    {
                        foreach (var product in vendor.Products)
                        {
                            if (product.Model == selectedProduct)
                            {
                                product.NotifyExcludedFromAutoEnrollChanged();
                                product.SetIsSelected(product.Model.Enabled, updateParent: true);
                                // Also bubble up to the parent vendor wrapper.
                                vendor.NotifyExcludedFromAutoEnrollChanged();
                                break;
                            }
                        }
                    }
                }
            }
        }
    }
}
