/*
 * Keeps the product trees that a settings tab shows and ties each one into the tab's shared state.
 * The constructor checks and stores the services, subscribes to aggregator events and builds the
 * commands. Derived tabs then call AddTree. Whenever a tree's BindingViewModel is set or replaced,
 * the tab drops subscriptions to binding view models no longer held by any tree, calls
 * SubscribeToProductChanges on the new one, and records which products and configurations start
 * out selected. Setting Vendors rebuilds a product-to-vendor lookup and feeds the public tree's
 * filter pane. View options are applied to every tree, and GetLiveSelectedCount adds up selections
 * across all trees.
 */
using AlroRex.Events;
using AlroRex.Factories;
using AlroRex.Factories.Interfaces;
using AlroRex.Repositories.Interfaces;
using AlroRex.Services.Interfaces;
using AlroRex.Services.ProductTree;
using AlroRex.Settings;
using AlroRex.UI.Services;
using static PelbeFen.Enums;
using TordeNia;
using TordeNia.Configuration;
using TordeNia.Intune;
using CalteVan.DI;
using CalteVan.Services;
using CalteVan.UIResources;
using CalteVan.ViewModel.ProductTree;
using CalteVan.ViewModel.Settings.Tabs.DataLoaders;
using CalteVan.Wrapper;
using velveren.Logger;
using velveren.Logger.Extensions;
using System;
using System.Collections.Generic;
using System.Collections.ObjectModel;
using System.ComponentModel;
using System.Linq;
using System.Threading;
using System.Threading.Tasks;
using System.Windows.Input;

namespace CalteVan.ViewModel.Settings.Tabs
{
    /// <summary>
    ///     Base ViewModel for tabs that contain one or more product trees
    ///     Contains the shared logic for tree management and filtering
    /// </summary>
    public abstract partial class ProductTreeTabViewModelBase : ViewModelBase
    {
        // Common dependencies for all product tree tabs
        protected readonly ICoreSettingsService _coreSettingsService;
        /// <summary>
        /// Together with _coreSettingsService, these required services are null-checked in the
        /// constructor; only _iconCacheService and _viewPreferenceService may stay null, so every
        /// use of those two must allow for null.
        /// </summary>
        protected readonly ISubFormFactory _subFormFactory;
        protected readonly IPackageRepository _packageRepository;
        protected readonly IProductTreeContextMenuFactory _contextMenuFactory;
        protected readonly IProductTreeContextMenuService _contextMenuService;
        protected readonly IFeatureManagerService _featureManagerService;
        protected readonly IValidationService _validationService;
        protected readonly IProductMatchingService _productMatchingService;
        protected readonly IProductCopyService _productCopyService;
        protected readonly VelverenLogger _logger;
        protected readonly ILoggerFactory _loggerFactory;
        protected readonly IFactory<AdvancedFilterPaneViewModel> _filterViewModelFactory;
        protected readonly IIconCacheService _iconCacheService;
        protected readonly IViewPreferenceService _viewPreferenceService;

        // Common state
        protected bool _allowMultipleConfigurations;
        /// <summary>
        /// Private and mutable, but exposed only as the read-only ProductTreeViewModels; trees
        /// enter and leave solely through AddTree and RemoveTree, which attach and detach the
        /// PropertyChanged handler.
        /// </summary>
        private readonly ObservableCollection<ProductTreeViewModel> _productTreeViewModels;

        // Right-click-options overlay used by the right-click options resolver.
        protected readonly PendingRightClickOptionsOverlay _rcoOverlay = new PendingRightClickOptionsOverlay();
        /// <summary>
        /// Declared with null! and always replaced in the constructor by a resolver built on the
        /// shared overlay above.
        /// </summary>
        protected IRightClickOptionsResolver _rcoResolver = null!;

        /// <summary>
        ///     Snapshot of which products and configurations were enabled (selected) per product tree
        ///     immediately after the last binding. Non-Intune product types share a null-tenant key.
        ///     Empty until the first bind completes.
        /// </summary>
        private readonly Dictionary<(ProductType productType, Guid? tenantId), HashSet<Guid>> _baselineEnabledProductIds = new();

        /// <summary>
        /// Uses the same (product type, tenant) key shape as _baselineEnabledProductIds.
        /// </summary>
        private readonly Dictionary<(ProductType productType, Guid? tenantId), HashSet<Guid>> _pendingAutoEnrollmentIds = new();
        private readonly object _pendingAutoEnrollmentLock = new();
        /// <summary>
        /// Together with the flags below, this is per-instance state that starts at false, zero or
        /// null until the tab is configured or bound.
        /// </summary>
        protected bool _isConfigured;

        // Track which binding view models we've subscribed to (for proper cleanup)
        private readonly HashSet<ProductTreeBindingViewModelBase> _subscribedBindingViewModels = new(ReferenceComparer<ProductTreeBindingViewModelBase>.Instance);

        /// <summary>
        /// Set only through SetVendorsInternal, which keeps _productIdToVendorInfo in step with
        /// this list.
        /// </summary>
        private List<Vendor>? _vendors;

        // Lookup dictionary: ProductId -> vendor info
        private Dictionary<Guid, (string VendorName, Guid? VendorId, bool HasMcpDefault)>? _productIdToVendorInfo;

        private bool _isInitialized;
        private bool _isProductTreeVisible;
        private bool _isHideUnselectedEnabled;
        private bool _isExpandAllEnabled;
        private bool _useGridView;
        private int _selectedCount;
        private int _totalCount;
        private ProductFilterIndex? _filterIndex;

        // Last configuration result for this tab
        private ConfigurationResult? _lastConfigurationResult;
        protected ConfigurationResult? _lastCustomProductsConfigurationResult;
        protected ConfigurationResult? _lastWinGetProductsConfigurationResult;

        private bool _suppressTreeProductSelectionEvent;
        private bool _externalAppRiskAcknowledged;
        private bool _revertingExternalAppSelection;
        /// <summary>
        /// Generation counters start at zero for each tab instance.
        /// </summary>
        private int _bulkRebuildGeneration;
        private int _selectionRefreshGeneration;
        /// <summary>
        /// Static, so one value is shared by every tab instance: setting it in one tab affects how
        /// all tabs treat CoreSettingsSavedEvent.
        /// </summary>
        private static bool _suppressCoreSettingsSavedHandler;
        private CancellationTokenSource? _tenantChangeCts;
        /// <summary>
        /// Starts as an already completed task, so it can be awaited before any tenant change has
        /// run.
        /// </summary>
        private Task _tenantChangeTask = Task.CompletedTask;
        protected Tenant? _selectedTenant;
        protected ObservableCollection<Tenant>? _availableTenants;
        private TenantDisplayWrapper? _selectedTenantDisplayItem;
        private bool _isSyncingTenantDisplaySelection;
        private Guid? _lastKnownActiveTenantId;
        private bool _isWinGetTabVisible;
        private int _selectedTreeTabIndex;
        private bool _tenantManagerFecEnabled;

        private const int MaxListedNotCopiedProducts = 10;
        private const string ExternalAppsSupportStatementUrl = "https://docs.example/external-apps-public-support-statement";

        /// <summary>
        /// iconCacheService and viewPreferenceService are optional. loggerFactory also defaults to
        /// null, but a null value throws ArgumentNullException, so every caller must supply it.
        /// </summary>
        protected ProductTreeTabViewModelBase(
            ICoreSettingsService coreSettingsService,
            ISubFormFactory subFormFactory,
            IPackageRepository packageRepository,
            IProductTreeContextMenuFactory contextMenuFactory,
            IProductTreeContextMenuService contextMenuService,
            IFeatureManagerService featureManagerService,
            IEventAggregator eventAggregator,
            IValidationService validationService,
            IProductMatchingService productMatchingService,
            IProductCopyService productCopyService,
            IMessageDialogService messageDialogService,
            IFactory<AdvancedFilterPaneViewModel> filterViewModelFactory,
            IIconCacheService? iconCacheService = null,
            IViewPreferenceService? viewPreferenceService = null,
            ILoggerFactory? loggerFactory = null)
            : base(loggerFactory)
        {
            _coreSettingsService = coreSettingsService ?? throw new ArgumentNullException(nameof(coreSettingsService));
            _subFormFactory = subFormFactory ?? throw new ArgumentNullException(nameof(subFormFactory));
            _packageRepository = packageRepository ?? throw new ArgumentNullException(nameof(packageRepository));
            _contextMenuFactory = contextMenuFactory ?? throw new ArgumentNullException(nameof(contextMenuFactory));
            _contextMenuService = contextMenuService ?? throw new ArgumentNullException(nameof(contextMenuService));
            _featureManagerService = featureManagerService ?? throw new ArgumentNullException(nameof(featureManagerService));
            EventAggregator = eventAggregator ?? throw new ArgumentNullException(nameof(eventAggregator));
            _validationService = validationService ?? throw new ArgumentNullException(nameof(validationService));
            _productMatchingService = productMatchingService ?? throw new ArgumentNullException(nameof(productMatchingService));
            _productCopyService = productCopyService ?? throw new ArgumentNullException(nameof(productCopyService));
            MessageDialogService = messageDialogService ?? throw new ArgumentNullException(nameof(messageDialogService));
            // The logger is named after the runtime type, so each derived tab logs under its own
            // class name rather than this base class.
            _logger = (loggerFactory ?? throw new ArgumentNullException(nameof(loggerFactory))).CreateInstance(GetType().Name);
            _loggerFactory = loggerFactory;
            _filterViewModelFactory = filterViewModelFactory ?? throw new ArgumentNullException(nameof(filterViewModelFactory));
            _iconCacheService = iconCacheService;
            _viewPreferenceService = viewPreferenceService;
            // Must come after _loggerFactory is assigned on the line above, or the resolver would
            // receive null; it shares _rcoOverlay with this view model.
            _rcoResolver = new RightClickOptionsResolver(_coreSettingsService, _rcoOverlay, _loggerFactory);
            // The initial grid/tree choice comes from the stored preference and falls back to tree
            // view when no preference service is given.
            _useGridView = _viewPreferenceService?.UseGridView ?? false;

            EventAggregator.Subscribe<UseGridViewChangedEvent>(OnUseGridViewChangedExternally);
            EventAggregator.Subscribe<UseGroupingChangedEvent>(OnUseGroupingChangedExternally);
            EventAggregator.Subscribe<StatsPanelOpenChangedEvent>(OnStatsPanelOpenChangedExternally);

            _productTreeViewModels = new ObservableCollection<ProductTreeViewModel>();
            // Actions picked from the product tree context menu come back to this view model
            // through this event.
            _contextMenuFactory.ActionRequested += OnContextMenuActionRequested;

            EventAggregator.Subscribe<FilterIndexUpdatedEvent>(OnFilterIndexUpdated);
            EventAggregator.Subscribe<CoreSettingsSavedEvent>(OnCoreSettingsSaved);
            EventAggregator.Subscribe<CoreSettingsImportedEvent>(OnCoreSettingsImported);
            EventAggregator.Subscribe<TenantListChangedEvent>(OnTenantListChanged);
            EventAggregator.Subscribe<FeaturesRefreshedEvent>(OnFeaturesRefreshed);
            RefreshTenantManagerEnabledAsync();
            EventAggregator.Subscribe<CloudConfigUpdatedEvent>(OnCloudConfigUpdated);
            EventAggregator.Subscribe<CopyProductsEvent>(OnReceiveCopyProductsEvent);
            // Only stores the id of the active tenant; nothing else reacts to the event here.
            EventAggregator.Subscribe<ActiveTenantChangedEvent>(e => _lastKnownActiveTenantId = e.TenantId);
            EventAggregator.Subscribe<ExpiredProductsMarkedEvent>(OnExpiredProductsMarked);
            EventAggregator.Subscribe<CustomAppContentMissingEvent>(OnCustomAppContentMissing);
            EventAggregator.Subscribe<ProductsAutoEnrolledEvent>(OnProductsAutoEnrolled);

            // Copying is disabled while IsLoading is true; the command's CanExecute is read from
            // this lambda.
            CopyProductsCommand = new DelegateCommand(OnCopyProducts, () => !IsLoading);
            ConfigureConnectionCommand = new DelegateCommand(OnConfigureConnectionCommand);
            AddTenantCommand = new DelegateCommand(OnAddTenant);
            ImportTenantCommand = new DelegateCommand(OnImportTenant);
            // Removal needs a selected tenant and at least two tenants, so the last remaining
            // tenant can never be removed through this command.
            RemoveTenantCommand = new DelegateCommand(OnRemoveTenant, () => SelectedTenant is not null && AvailableTenants != null && AvailableTenants.Count > 1);
            EditTenantCommand = new DelegateCommand(OnEditTenant, () => SelectedTenant is not null);
            NavigateToOptionsCommand = new DelegateCommand(OnNavigateToOptions);
        }

        /// <summary>
        /// The first element decides PrimaryProductType and therefore which tree PublicTree
        /// returns; an empty array would make PrimaryProductType throw IndexOutOfRangeException.
        /// </summary>
        protected abstract ProductType[] SupportedProductTypes { get; }

        protected abstract SupportedProductTarget SupportedProductTarget { get; }

        protected abstract bool UseProgramDataForLogging { get; }

        public abstract string TabTitle { get; }

        public abstract string TabDescription { get; }

        public abstract bool IsPublishingEnabled { get; set; }

        public abstract string FeatureName { get; }

        /// <summary>
        /// Called by GetLiveSelectedCount after every tree has recounted, so implementations can
        /// read fresh per-tree counts.
        /// </summary>
        protected abstract void UpdateSelectedCount();

        protected abstract List<SearchPattern> GetSearchPatterns();

        public abstract override void SetSettings(CoreSettings settings);

        /// <summary>
        /// Falls back to CancellationToken.None when no tenant change has created a token source
        /// yet, so callers never get a null token.
        /// </summary>
        protected CancellationToken CurrentTenantChangeToken => _tenantChangeCts?.Token ?? CancellationToken.None;

        public ObservableCollection<TenantDisplayWrapper> AvailableTenantDisplayItems { get; } = new ObservableCollection<TenantDisplayWrapper>();

        public ICommand CopyProductsCommand { get; protected set; }

        public ICommand ConfigureConnectionCommand { get; protected set; }

        public ICommand AddTenantCommand { get; protected set; }

        public ICommand ImportTenantCommand { get; protected set; }

        public ICommand RemoveTenantCommand { get; protected set; }

        public ICommand EditTenantCommand { get; protected set; }

        public ICommand NavigateToOptionsCommand { get; protected set; }

        protected ProductType PrimaryProductType => SupportedProductTypes[0];

        /// <summary>
        /// Base defaults describe a tab without tenants: no current tenant and multitenancy off;
        /// tenant-aware tabs override both.
        /// </summary>
        protected virtual Tenant? GetCurrentTenant() => null;

        protected virtual bool IsMultitenantEnabled() => false;

        protected virtual ScanTabTarget? ScanTabTarget => null;

        protected virtual bool ShowMetadataStateInTree => false;

        public IReadOnlyList<ProductTreeViewModel> ProductTreeViewModels => _productTreeViewModels;

        /// <summary>
        /// Returns null when no tree of the primary type has been added yet, even though the type
        /// is not marked nullable; callers such as SetVendorsInternal check for that.
        /// </summary>
        public virtual ProductTreeViewModel PublicTree => GetTree(PrimaryProductType);

        public virtual ProductTreeViewModel? CustomTree => null;

        public virtual ProductTreeViewModel? WinGetTree => null;

        public bool IsWinGetTabVisible
        {
            get => _isWinGetTabVisible;
            // The setter is private, so only this class can change WinGet tab visibility and raise
            // the change notification.
            private set => SetProperty(ref _isWinGetTabVisible, value);
        }

        public ProductTreeViewModel GetTree(ProductType productType)
        {
            // A linear search by product type; AddTree keeps at most one tree per type, so the
            // first match is the only match, and null comes back when none exists.
            return _productTreeViewModels.FirstOrDefault(t => t.ProductType == productType);
        }

        protected ProductTreeViewModel AddTree(ProductType productType, string title, string description, IProductTreeDataLoader? dataLoader = null)
        {
            // Product type acts as the tree's unique key: a second AddTree for the same type logs
            // a warning and returns the existing tree, ignoring the new title, description and
            // loader.
            var existingTree = GetTree(productType);
            if (existingTree != null)
            {
                _uiLogger?.LogWarning($"Tree with ProductType '{productType}' already exists. Returning existing tree.");
                return existingTree;
            }

            var filterViewModel = _filterViewModelFactory.CreateInstance();
            var tree = new ProductTreeViewModel(productType, title, description, filterViewModel, dataLoader, _iconCacheService, _viewPreferenceService, _loggerFactory);
            // Hooking PropertyChanged here is what later triggers subscription pruning and
            // baseline capture when the tree's BindingViewModel is assigned.
            tree.PropertyChanged += Tree_PropertyChanged;
            _productTreeViewModels.Add(tree);
            _uiLogger?.LogInformation($"Added tree with ProductType {productType} ({title}) to tab");
            return tree;
        }

        protected bool RemoveTree(ProductType productType)
        {
            var tree = GetTree(productType);
            if (tree == null)
            {
                return false;
            }

            // The handler is detached and the binding view model unsubscribed before Dispose, so
            // property changes raised while the tree is disposed are no longer handled by this
            // tab.
            tree.PropertyChanged -= Tree_PropertyChanged;
            UnsubscribeFromProductChanges(tree.BindingViewModel);
            tree.Dispose();
            _productTreeViewModels.Remove(tree);
            _uiLogger?.LogInformation($"Removed tree '{productType}' from {TabTitle} tab");
            return true;
        }

        private void Tree_PropertyChanged(object? sender, PropertyChangedEventArgs e)
        {
            // Only a change of BindingViewModel matters; every other tree property change returns
            // at once.
            if (e.PropertyName != nameof(ProductTreeViewModel.BindingViewModel))
            {
                return;
            }

            if (sender is not ProductTreeViewModel tree)
            {
                return;
            }

            // Pruning runs before the null check, so a binding view model that was just replaced
            // by null is still unsubscribed.
            PruneStaleProductSubscriptions();

            if (tree.BindingViewModel == null)
            {
                return;
            }

            SubscribeToProductChanges(tree.BindingViewModel);
            // The baseline is taken right after subscribing, so it reflects the selection the new
            // binding view model starts with.
            CaptureSelectionBaseline(tree);
        }

        private void PruneStaleProductSubscriptions()
        {
            if (_subscribedBindingViewModels.Count == 0)
            {
                return;
            }

            // Reference equality is used, so two binding view models that compare equal by value
            // are still tracked as separate objects.
            var live = new HashSet<ProductTreeBindingViewModelBase>(ReferenceComparer<ProductTreeBindingViewModelBase>.Instance);
            foreach (var tree in _productTreeViewModels)
            {
                if (tree?.BindingViewModel != null)
                {
                    // The cast throws InvalidCastException if a tree ever holds a binding view
                    // model that is not a ProductTreeBindingViewModelBase.
                    live.Add((ProductTreeBindingViewModelBase)tree.BindingViewModel);
                }
            }

            // ToList takes a copy of the stale entries first, so changes that
            // UnsubscribeFromProductChanges makes to the tracked set cannot disturb this loop.
            foreach (var stale in _subscribedBindingViewModels.Where(vm => !live.Contains(vm)).ToList())
            {
                UnsubscribeFromProductChanges(stale);
            }
        }

        /// <summary>
        /// Product and configuration ids go into one set. Example: product P selected, with
        /// configurations C1 selected and C2 not, gives {P, C1}. Selected must be exactly true, so
        /// null counts as unselected, and configurations with an empty id are skipped.
        /// </summary>
        private void CaptureSelectionBaseline(ProductTreeViewModel tree)
        {
            if (tree?.BindingViewModel?.AllVendors?.Vendors == null)
            {
                return;
            }

            var enabledIds = new HashSet<Guid>();
            foreach (var vendor in tree.BindingViewModel.AllVendors.Vendors)
            {
                foreach (var product in vendor.Products)
                {
                    if (product.Selected == true && product.Model?.ProductId is Guid productId)
                    {
                        enabledIds.Add(productId);
                    }

                    if (product.Configurations == null)
                    {
                        continue;
                    }

                    foreach (var configuration in product.Configurations)
                    {
                        if (configuration.Selected == true && configuration.ConfigId != Guid.Empty)
                        {
                            enabledIds.Add(configuration.ConfigId);
                        }
                    }
                }
            }

            // Overwrites any earlier baseline for the same key, so only the most recent bind for
            // that tree and tenant is kept.
            _baselineEnabledProductIds[GetSelectionBaselineKey(tree.ProductType)] = enabledIds;
            _uiLogger?.LogDebug($"Captured selection baseline for '{tree.ProductType}' (tenant {GetTenantId()?.ToString() ?? "none"}) with {enabledIds.Count} enabled product(s).");
        }

        private (ProductType productType, Guid? tenantId) GetSelectionBaselineKey(ProductType productType)
        {
            // Only product types for which IsIntuneProductType is true carry the tenant id.
            // Switching from tenant A to tenant B therefore keeps separate baselines (type, A) and
            // (type, B), while other types always use (type, null) and share one entry.
            return (productType, IsIntuneProductType(productType) ? GetTenantId() : null);
        }

        public IProductTreeContextMenuFactory ContextMenuService => _contextMenuFactory;

        public IReadOnlyList<ProductTreeContextMenuItemViewModel>? ContextMenuItems => _contextMenuFactory?.MenuItems;

        /// <summary>
        /// Hands the view the BuildContextMenu method as a delegate, so it can ask for a menu
        /// without referencing this view model's methods directly.
        /// </summary>
        public Action<object, bool, PackageSource> BuildContextMenuCallback => BuildContextMenu;

        public bool IsProductTreeVisible
        {
            get => _isProductTreeVisible;
            set
            {
                // IsProductTreeEnabled depends on this value, so its change notice is raised only
                // when the visibility actually changes.
                if (SetProperty(ref _isProductTreeVisible, value))
                {
                    RaisePropertyChanged(nameof(IsProductTreeEnabled));
                }
            }
        }

        public bool IsProductTreeEnabled => IsProductTreeVisible && IsPublishingEnabled;

        public bool UseGridView
        {
            get => _useGridView;
            set
            {
                // The preference is saved only when the value changed and a preference service
                // exists; without the service the choice lasts only for this view model.
                if (SetProperty(ref _useGridView, value) && _viewPreferenceService != null)
                {
                    _viewPreferenceService.UseGridView = value;
                }
            }
        }

        private void OnUseGridViewChangedExternally(UseGridViewChangedEvent e)
        {
            if (_useGridView == e.UseGridView)
            {
                return;
            }

            // The field is written directly instead of through the UseGridView setter, so a change
            // that came from elsewhere is not written back to the preference service.
            _useGridView = e.UseGridView;
            RaisePropertyChanged(nameof(UseGridView));
        }

        private void OnUseGroupingChangedExternally(UseGroupingChangedEvent e)
        {
            foreach (var tree in _productTreeViewModels)
            {
                // Trees whose binding view model is not yet created simply miss this change.
                tree.BindingViewModel?.ApplyGroupingChangedExternally(e.UseGrouping);
            }
        }

        private void OnStatsPanelOpenChangedExternally(StatsPanelOpenChangedEvent e)
        {
            foreach (var tree in _productTreeViewModels)
            {
                // Same pattern as grouping: each bound tree gets the new stats panel state, and
                // unbound trees are skipped.
                tree.BindingViewModel?.ApplyStatsPanelOpenChangedExternally(e.IsOpen);
            }
        }

        public List<Vendor>? Vendors
        {
            get => _vendors;
            // Assigning through the property always rebuilds the public tree's filter;
            // SetVendorsInternal with skipFilterRebuild true is the way to update vendors without
            // that.
            set => SetVendorsInternal(value, false);
        }

        private void SetVendorsInternal(List<Vendor>? value, bool skipFilterRebuild)
        {
            // An unchanged list returns at once, leaving both the lookup and the filter untouched.
            if (!SetProperty(ref _vendors, value, nameof(Vendors)))
            {
                return;
            }

            if (value != null)
            {
                var vendorInfo = new Dictionary<Guid, (string VendorName, Guid? VendorId, bool HasMcpDefault)>();
                foreach (var vendor in value)
                {
                    foreach (var product in vendor.Products)
                    {
                        // Products without a ProductId are left out. If the same id appears under
                        // two vendors, the later vendor overwrites the earlier: id X under vendors
                        // V1 then V2 maps X to V2.
                        if (product.ProductId.HasValue)
                        {
                            vendorInfo[product.ProductId.Value] = (vendor.Name, vendor.VendorId, product.McpDefaultEnabled);
                        }
                    }
                }
                _productIdToVendorInfo = vendorInfo;
            }
            else
            {
                // Clearing Vendors clears the lookup but, because of the early return below,
                // leaves the filter pane with its previous vendors.
                _productIdToVendorInfo = null;
            }

            var tree = PublicTree;
            if (skipFilterRebuild || tree?.FilterViewModel == null || value == null)
            {
                return;
            }

            // Type, configuration mode and tenant are assigned before the live providers and
            // SetVendors, so the vendors are applied under the current settings. EnvironmentId is
            // null when there is no tenant.
            tree.FilterViewModel.ProductType = tree.ProductType;
            tree.FilterViewModel.AllowMultipleConfigurations = _allowMultipleConfigurations;
            tree.FilterViewModel.EnvironmentId = GetTenantId()?.ToString();
            ConfigureLiveFilterProviders(tree.FilterViewModel, tree);
            tree.FilterViewModel.SetVendors(value, false);
        }

        public bool IsHideUnselectedEnabled
        {
            get => _isHideUnselectedEnabled;
            set => SetProperty(ref _isHideUnselectedEnabled, value);
        }

        public bool IsExpandAllEnabled
        {
            get => _isExpandAllEnabled;
            set
            {
                // An unchanged value does nothing; a changed value is still stored in grid view
                // even though the trees are not touched.
                if (!SetProperty(ref _isExpandAllEnabled, value))
                {
                    return;
                }

                if (UseGridView)
                {
                    _uiLogger?.LogDebug("Skipping expand/collapse - currently in Grid view mode");
                    return;
                }

                foreach (var tree in _productTreeViewModels)
                {
                    // Hidden trees and trees with no loaded vendors keep their current expansion.
                    if (!tree.IsVisible || tree.BindingViewModel?.AllVendors == null)
                    {
                        _uiLogger?.LogDebug($"Skipping tree {tree.ProductType} - IsVisible={tree.IsVisible}, HasData={tree.BindingViewModel?.AllVendors != null}");
                        continue;
                    }

                    _uiLogger?.LogDebug($"Setting expand state to {value} for tree {tree.ProductType}");
                    tree.BindingViewModel.SetExpandedState(value);

                    if (tree.BindingViewModel.AllVendors.Vendors != null)
                    {
                        foreach (var vendor in tree.BindingViewModel.AllVendors.Vendors)
                        {
                            vendor.Expanded = value;
                        }
                        _uiLogger?.LogDebug($"Set Expanded={value} on {tree.BindingViewModel.AllVendors.Vendors.Count} vendors");
                    }

                    // The root node always stays expanded, even when collapsing: collapse-all
                    // folds the vendors, not the root. Example: with value false each vendor gets
                    // Expanded false while AllVendors.Expanded stays true.
                    tree.BindingViewModel.AllVendors.Expanded = true;
                }
            }
        }

        public int SelectedCount
        {
            get => _selectedCount;
            set => SetProperty(ref _selectedCount, value);
        }

        public int GetLiveSelectedCount()
        {
            try
            {
                foreach (var tree in _productTreeViewModels)
                {
                    // Each bound tree recounts first, so UpdateSelectedCount and the sum below
                    // read fresh numbers rather than cached ones.
                    tree.BindingViewModel?.RecountSelected();
                }

                UpdateSelectedCount();

                var publicTree = PublicTree;
                // The total starts from SelectedCount as left by UpdateSelectedCount and treats it
                // as the public tree's share. The public tree is skipped by reference so it is not
                // added twice. Example: 5 there plus 2 and 1 in two other trees gives 8.
                var total = SelectedCount;
                foreach (var tree in _productTreeViewModels)
                {
                    if (!ReferenceEquals(tree, publicTree))
                    {
                        total += tree.BindingViewModel?.SelectedCount ?? 0;
                    }
                }
                return total;
            }
            catch (Exception ex)
            {
                _uiLogger?.LogException("recomputing the live selected product count", ex);
            }

            // After an exception is logged, the last stored SelectedCount is returned; it may be
            // stale or cover only part of the trees.
            return SelectedCount;
        }
    }
}
