using AlroRex.Factories;
using AlroRex.Services.Interfaces;
using static PelbeFen.Enums;
using TordeNia;
using CalteVan.Services;
using CalteVan.Wrapper;
using velveren.Logger.Extensions;
using System;
using System.Collections.Generic;
using System.Collections.ObjectModel;
using System.ComponentModel;
using System.Linq;
using System.Threading;
using System.Threading.Tasks;
using System.Windows;
using System.Windows.Data;
using System.Windows.Threading;

namespace CalteVan.ViewModel.Settings.Tabs
{
    public class ProductGridBindingViewModel : ProductTreeBindingViewModelBase
    {
        private readonly IIconCacheService _iconCacheService;

        /// <summary>
        /// Global icon load semaphore shared by all ProductGridBindingViewModel instances.
        /// Limits concurrent icon downloads across all page transitions to avoid
        /// saturating the thread pool when the user switches pages rapidly.
        /// </summary>
        private static readonly SemaphoreSlim _iconLoadSemaphore = new SemaphoreSlim(8, 8);

        private readonly IViewPreferenceService _viewPreferenceService;
        private int _dispatchGeneration;

        private int _currentPage = 1;
        private int _itemsPerPage = 50;
        private readonly BulkObservableCollection<object> _pagedProducts = new BulkObservableCollection<object>();
        private bool _useGrouping;
        private double _calculatedItemWidth = 320;
        private double _calculatedItemHeight = 82;
        private CancellationTokenSource _iconLoadCts = new CancellationTokenSource();
        private List<ProductGroupViewModel> _cachedGroups = new List<ProductGroupViewModel>();
        private List<object> _cachedUngroupedItems = new List<object>();
        private bool _groupsDirty = true;
        private int _cachedTotalPages = 1;
        private List<object> _cachedGroupedItems = new List<object>();
        private GridSortMode _sortMode;
        private HashSet<char> _pageLetters = new HashSet<char>();
        private bool _isLayoutReady;
        private bool _filterPaneShouldBeOpen;

        // Idempotency guard for Dispose(disposing).
        private bool _leakTeardownComplete;

        // Tracks last measured dimensions to skip redundant layout recalculations.
        private double _lastAvailableWidth = -1;
        private double _lastAvailableHeight = -1;
        private double _maxContainerHeight = double.PositiveInfinity;

        public IReadOnlyList<GridSortMode> SortModeOptions { get; } =
            new[] { GridSortMode.NameAscending, GridSortMode.NameDescending, GridSortMode.VendorAscending, GridSortMode.VendorDescending };

        public ProductGridBindingViewModel(
            IList<Vendor> vendors,
            HashSet<Guid> selectedProductIds,
            CalteVan.ViewModel.ProductTree.AdvancedFilterPaneViewModel advancedFilterViewModel = null,
            IIconCacheService iconCacheService = null,
            IViewPreferenceService viewPreferenceService = null,
            ILoggerFactory loggerFactory = null,
            bool allowMultipleConfigurations = false)
            : base(vendors, selectedProductIds, advancedFilterViewModel,
                   true, loggerFactory, allowMultipleConfigurations)
        {
            _iconCacheService = iconCacheService;
            _viewPreferenceService = viewPreferenceService;
            // With no preference service, grouping defaults to on.
            _useGrouping = _viewPreferenceService?.UseGrouping ?? true;

            // Stats panel initialization
            InitializeStats(viewPreferenceService, advancedFilterViewModel?.ProductType ?? ProductType.Unknown);

            // Wire up advanced filter pane sort controls when a pane view model is present.
            if (advancedFilterViewModel != null)
            {
                advancedFilterViewModel.SupportsSorting = true;
                advancedFilterViewModel.SortModeChanged += OnAdvancedFilterSortModeChanged;
            }

            // This runs in the constructor so the view starts with a sort. If FlatProductsView is
            // still null, it returns without applying one.
            ApplySortDescriptions();
        }

        /// <summary>
        /// Starts icon loading for the current page only (lazy loading).
        /// </summary>
        public void StartLoadingIconsAsync()
        {
            if (_iconCacheService == null)
                return;

            // Skip once the view model has been torn down.
            if (_leakTeardownComplete)
                return;

            // Postpone icon loading until layout is measured to avoid unnecessary work during initial layout passes.
            if (!_isLayoutReady)
                return;

            // Load icons for the current page only.
            UpdatePagedProducts();
        }

        public void ApplyGroupingChangedExternally(bool useGrouping)
        {
            if (_useGrouping == useGrouping)
                return;

            _useGrouping = useGrouping;
            RaisePropertyChanged(nameof(UseGrouping));
            _groupsDirty = true;
            CurrentPage = 1;
            UpdatePagedProducts();
        }

        /// <summary>
        /// Pushes an <c>ExcludedFromAutoEnroll</c> change to every cached
        /// <see cref="ProductGroupViewModel"/> so its aggregate re-evaluates.
        /// </summary>
        public void NotifyGroupViewModelsExcludedFromAutoEnrollChanged()
        {
            foreach (var group in _cachedGroups)
                group.NotifyExcludedFromAutoEnrollChanged();
        }

        /// <summary>
        /// Pushes an <c>IsExpired</c> change to every cached
        /// <see cref="ProductGroupViewModel"/> so the group-aggregate <c>IsExpired</c> re-evaluates.
        /// </summary>
        public void NotifyGroupViewModelsIsExpiredChanged()
        {
            foreach (var group in _cachedGroups)
                group.NotifyIsExpiredChanged();
        }

        /// <summary>
        /// Pushes an <c>InPublicCatalog</c> change to every cached
        /// <see cref="ProductGroupViewModel"/> so the group-aggregate <c>InPublicCatalog</c> re-evaluates.
        /// </summary>
        public void NotifyGroupViewModelsInPublicCatalogChanged()
        {
            foreach (var group in _cachedGroups)
                group.NotifyInPublicCatalogChanged();
        }

        /// <summary>
        /// Pushes a <c>HasMissingCloudContent</c> change to every cached
        /// <see cref="ProductGroupViewModel"/> so the grid's group-aggregate badge re-evaluates.
        /// </summary>
        public void NotifyGroupViewModelsHasMissingCloudContentChanged()
        {
            foreach (var group in _cachedGroups)
                group.NotifyHasMissingCloudContentChanged();
        }

        /// <summary>
        /// Invalidates the cached badge results on every cached
        /// <see cref="ProductGroupViewModel"/> so the grid tile's badge set re-evaluates.
        /// </summary>
        public void NotifyGroupViewModelsBadgesChanged()
        {
            foreach (var group in _cachedGroups)
                group.InvalidateBadges();
        }

        /// <summary>
        /// Pushes a <c>Configurations</c> change to every cached
        /// <see cref="ProductGroupViewModel"/> so configuration-dependent bindings re-evaluate.
        /// </summary>
        public void NotifyGroupViewModelsConfigurationsChanged()
        {
            foreach (var group in _cachedGroups)
                group.NotifyConfigurationsChanged();
        }


        public ObservableCollection<object> PagedProducts => _pagedProducts;

        public int CurrentPage
        {
            get => _currentPage;
            set
            {
                if (SetProperty(ref _currentPage, value))
                {
                    UpdatePagedProducts();
                    RaisePropertyChanged(nameof(CanGoToPreviousPage));
                    RaisePropertyChanged(nameof(CanGoToNextPage));
                    RaisePropertyChanged(nameof(PageInfo));
                }
            }
        }

        public int ItemsPerPage
        {
            get => _itemsPerPage;
            set
            {
                if (SetProperty(ref _itemsPerPage, value))
                {
                    // TotalPages is the cached count from the last page build, so it still
                    // reflects the previous page size. UpdatePagedProducts recomputes it and
                    // resets to page 1 if the page is still out of range.
                    int oldTotalPages = TotalPages;
                    if (_currentPage > oldTotalPages)
                    {
                        // Going through CurrentPage triggers its own rebuild, so the else branch
                        // is needed only when the page stays the same.
                        CurrentPage = Math.Max(1, oldTotalPages);
                    }
                    else
                    {
                        UpdatePagedProducts();
                    }
                }
            }
        }

        public double CalculatedItemWidth
        {
            get => _calculatedItemWidth;
            set => SetProperty(ref _calculatedItemWidth, value);
        }

        public double CalculatedItemHeight
        {
            get => _calculatedItemHeight;
            set => SetProperty(ref _calculatedItemHeight, value);
        }

        /// <summary>
        /// Maximum pixel height for the grid container: the number of rows per page times
        /// the row height, plus the vertical container padding.
        /// </summary>
        public double MaxContainerHeight
        {
            get => _maxContainerHeight;
            set => SetProperty(ref _maxContainerHeight, value);
        }

        /// <summary>
        /// True once the view has completed its first layout measurement.
        /// UI gates icon loading (and any heavy post-layout work) on this to avoid
        /// firing during initial layout passes.
        /// </summary>
        public bool IsLayoutReady
        {
            get => _isLayoutReady;
            private set => SetProperty(ref _isLayoutReady, value);
        }

        /// <summary>
        /// True when the available width is wide enough to open the filter pane.
        /// Computed inside <see cref="UpdateItemsPerPageBasedOnSize"/> from the same
        /// <c>availableWidth</c> argument so no extra layout pass is required.
        /// </summary>
        public bool FilterPaneShouldBeOpen
        {
            get => _filterPaneShouldBeOpen;
            private set => SetProperty(ref _filterPaneShouldBeOpen, value);
        }

        public bool UseGrouping
        {
            get => _useGrouping;
            set
            {
                if (SetProperty(ref _useGrouping, value))
                {
                    if (_viewPreferenceService != null)
                        _viewPreferenceService.UseGrouping = value;

                    _groupsDirty = true;
                    CurrentPage = 1;
                    UpdatePagedProducts();
                }
            }
        }

        public int TotalPages => _cachedTotalPages;

        public bool CanGoToPreviousPage => CurrentPage > 1;

        public bool CanGoToNextPage => CurrentPage < TotalPages;

        public string PageInfo => $"Page {CurrentPage} of {TotalPages}";

        /// <summary>
        /// Gets or sets the current sort mode for the product grid.
        /// Changing the mode rebuilds sort descriptions on the CollectionView and resets to page 1.
        /// </summary>
        public GridSortMode CurrentSortMode
        {
            get => _sortMode;
            set
            {
                if (SetProperty(ref _sortMode, value))
                {
                    ApplySortDescriptions();
                    InvalidateFilteredProductsCache();
                    CurrentPage = 1;
                    UpdatePagedProducts();
                    RaisePropertyChanged(nameof(IsSortNameAscending));
                    RaisePropertyChanged(nameof(IsSortNameDescending));
                    RaisePropertyChanged(nameof(IsSortVendorAscending));
                    RaisePropertyChanged(nameof(IsSortVendorDescending));
                }
            }
        }

        /// <summary>True when the grid is sorted by name in ascending order.</summary>
        public bool IsSortNameAscending
        {
            get => _sortMode == GridSortMode.NameAscending;
            // Only true is acted on, so a radio button that clears to false does not change the
            // mode.
            set { if (value) CurrentSortMode = GridSortMode.NameAscending; }
        }

        /// <summary>True when the grid is sorted by name in descending order.</summary>
        public bool IsSortNameDescending
        {
            get => _sortMode == GridSortMode.NameDescending;
            set { if (value) CurrentSortMode = GridSortMode.NameDescending; }
        }

        /// <summary>True when the grid is sorted by vendor in ascending order.</summary>
        public bool IsSortVendorAscending
        {
            get => _sortMode == GridSortMode.VendorAscending;
            set { if (value) CurrentSortMode = GridSortMode.VendorAscending; }
        }

        /// <summary>True when the grid is sorted by vendor in descending order.</summary>
        public bool IsSortVendorDescending
        {
            get => _sortMode == GridSortMode.VendorDescending;
            set { if (value) CurrentSortMode = GridSortMode.VendorDescending; }
        }

        /// <summary>
        /// Gets the set of first letters present in the current page's grouped items.
        /// Used by the view to apply disabled styling (strikethrough) to alpha-index buttons
        /// that have no corresponding items on the current page.
        /// </summary>
        public HashSet<char> PageLetters => _pageLetters;

        public void GoToNextPage()
        {
            if (CanGoToNextPage)
                CurrentPage++;
        }

        public void GoToPreviousPage()
        {
            if (CanGoToPreviousPage)
                CurrentPage--;
        }

        public void GoToFirstPage()
        {
            CurrentPage = 1;
        }

        public void GoToLastPage()
        {
            CurrentPage = TotalPages;
        }

        /// <summary>
        /// Jumps to the page containing the first item starting with the specified letter
        /// </summary>
        /// <param name="letter">The letter to jump to (A-Z or # for non-alphabetical)</param>
        public void JumpToLetter(char letter)
        {
            var groupedItems = GetGroupedItems();
            if (groupedItems.Count == 0)
                return;

            // Vendor sort modes match against the vendor name, so the letter jump follows the same
            // key the list is sorted by.
            bool sortByVendor = _sortMode == GridSortMode.VendorAscending || _sortMode == GridSortMode.VendorDescending;

            // Find the first item that matches the letter criteria
            int targetIndex = -1;

            for (int i = 0; i < groupedItems.Count; i++)
            {
                string itemName = null;

                if (groupedItems[i] is ProductGroupViewModel group)
                {
                    itemName = sortByVendor ? group.Vendor?.Name : group.Name;
                    if (!string.IsNullOrEmpty(itemName))
                    {
                        char firstChar = char.ToUpperInvariant(itemName[0]);
                        // A letter argument matches names starting with that letter, ignoring
                        // case. Any other argument, such as '#', matches the first name that does
                        // not start with a letter.
                        bool matches = char.IsLetter(letter)
                            ? firstChar == char.ToUpperInvariant(letter)
                            : !char.IsLetter(firstChar);

                        if (matches)
                        {
                            targetIndex = i;
                            break;
                        }
                    }
                }
            }

            if (targetIndex < 0)
                return;

            // Calculate the page number (convert from 0-based index to 1-based page)
            int targetPage = (targetIndex / ItemsPerPage) + 1;

            // Jump directly to the target page
            if (targetPage != CurrentPage)
            {
                CurrentPage = targetPage;
            }
        }

        /// <summary>
        /// Updates ItemsPerPage based on available width and height with responsive constraints.
        /// Ensures at least 1 column always and maintains minimum item width for readability.
        /// </summary>
        public void UpdateItemsPerPageBasedOnSize(double availableWidth, double availableHeight,
            double itemHeight = 88, double itemMargin = 6, double containerPadding = 4,
            double preferredItemWidth = 320, double minItemWidth = 260)
        {
            // No-op guard: skip recalculation when dimensions haven't changed.
            if (Math.Abs(availableWidth - _lastAvailableWidth) < 1 &&
                Math.Abs(availableHeight - _lastAvailableHeight) < 1)
                return;

            _lastAvailableWidth = availableWidth;
            _lastAvailableHeight = availableHeight;

            // Maximum row count before item height is expanded to fill the available height.
            const int maxRows = 8;

            // Subtract container padding from dimensions
            double horizontalPadding = containerPadding * 2;
            double verticalPadding = containerPadding * 2;
            double adjustedWidth = Math.Max(0, availableWidth - horizontalPadding);
            double adjustedHeight = Math.Max(0, availableHeight - verticalPadding);

            // First determine the maximum number of columns we can fit (minimum constraint)
            double preferredItemContainerWidth = preferredItemWidth + itemMargin;
            double minItemContainerWidth = minItemWidth + itemMargin;

            // Start with a conservative estimate based on preferred width
            int maxColumnsByWidth = Math.Max(1, (int)(adjustedWidth / preferredItemContainerWidth));

            // But ensure we can still fit at least this many columns with minimum width
            // i.e., increase columns until we can't fit (maxCols + 1) anymore
            while ((maxColumnsByWidth + 1) * minItemContainerWidth <= adjustedWidth)
            {
                maxColumnsByWidth++;
            }

            // Absolute limit of 10 columns
            if (maxColumnsByWidth > 10)
                maxColumnsByWidth = 10;

            // Now calculate actual item width: fill the available space
            double calculatedItemWidth = adjustedWidth / maxColumnsByWidth;
            double itemContainerWidth = calculatedItemWidth - itemMargin;

            // Apply floor so container width always matches actual item sum exactly,
            // preventing fractional drift between container and rounded item widths.
            itemContainerWidth = Math.Floor(itemContainerWidth);

            // Calculate max rows that actually fit using the standard item height
            int maxRowsThatFit = Math.Max(1, (int)Math.Floor((adjustedHeight + 4) / itemHeight));

            // When more rows than maxRows would fit, expand the item height instead.
            bool limitedRowCount = maxRowsThatFit > maxRows;

            double calculatedItemHeight;
            int maxRowsToUse;

            if (limitedRowCount)
            {
                // Expand height so that about maxRows rows fill the available height
                double exactHeightFor8Rows = adjustedHeight / maxRows;
                // The height only grows, never below the given itemHeight. Recounting with the
                // larger height brings the row count back to about maxRows.
                itemHeight = Math.Max(itemHeight, Math.Ceiling(exactHeightFor8Rows));
                // Recalculate max rows with the adjusted item height
                maxRowsToUse = Math.Max(1, (int)Math.Floor((adjustedHeight + 4) / itemHeight));
            }
            else
            {
                // Keep natural height - all rows fit naturally
                maxRowsToUse = maxRowsThatFit;
            }

            // Item height is slightly shorter to account for margins and padding
            calculatedItemHeight = itemHeight - itemMargin;

            double totalHeightNeeded = maxRowsToUse * itemHeight;

            // Calculate how many items fit per page
            int maxItemsPerPage = maxColumnsByWidth * maxRowsToUse;

            CalculatedItemWidth = itemContainerWidth;
            CalculatedItemHeight = calculatedItemHeight;

            // Cap the container height to the full page of rows plus vertical padding.
            MaxContainerHeight = totalHeightNeeded + verticalPadding;

            // This runs after the size properties, so the page rebuild it triggers already uses
            // the new tile size.
            ItemsPerPage = maxItemsPerPage;

            // Compute the filter pane state from the same available width so no extra
            // layout pass is required.
            FilterPaneShouldBeOpen = availableWidth >= 1600;

            // First valid layout measurement - unlock downstream work (icons, etc).
            if (!_isLayoutReady)
            {
                IsLayoutReady = true;
                UpdateStats();
            }
        }

        protected override bool GetSortByVendor()
        {
            return _sortMode == GridSortMode.VendorAscending || _sortMode == GridSortMode.VendorDescending;
        }

        protected override void OnInvalidateCache()
        {
            _groupsDirty = true;
        }

        public override void RefreshAfterRebind()
        {
            base.RefreshAfterRebind();

            // After teardown the base refresh still runs, but the paging rebuild is skipped.
            if (_leakTeardownComplete)
                return;

            _groupsDirty = true;
            CurrentPage = 1;
            UpdatePagedProducts();
        }

        protected override void OnFilteredProductsCacheRebuilt()
        {
            _groupsDirty = true;
        }

        protected override void OnFilterTextChanged()
        {
            CurrentPage = 1;
            UpdatePagedProducts();
        }

        protected override void OnRefreshFilter(bool filterChanged = true)
        {
            if (!filterChanged)
                return;

            // TotalPages is the cached value from before this refresh. UpdatePagedProducts applies
            // the final clamp against the new count.
            int totalPages = TotalPages;
            if (totalPages > 0 && CurrentPage > totalPages)
                CurrentPage = totalPages;
            else if (totalPages == 0)
                CurrentPage = 1;

            UpdatePagedProducts();
        }

        /// <summary>
        /// Handles a sort mode change pushed from the advanced filter pane.
        /// Routes through <see cref="CurrentSortMode"/> so existing side-effects
        /// (sort descriptions, cache invalidation, page reset, RaisePropertyChanged)
        /// stay in one place.
        /// </summary>
        private void OnAdvancedFilterSortModeChanged(object sender, GridSortMode newMode)
        {
            CurrentSortMode = newMode;
        }

        protected override void OnStatsPanelOpenChanged(bool isOpen)
        {
            if (_viewPreferenceService != null)
                _viewPreferenceService.IsStatsPanelOpen = isOpen;
        }

        /// <summary>
        /// Rebuilds the visible page from the grouped item list, then applies it on the dispatcher
        /// at Background priority. Every caller funnels through here, so it must stay cheap when
        /// nothing changed. The cached groups are reused until something sets _groupsDirty.
        /// </summary>
        private void UpdatePagedProducts()
        {
            if (_leakTeardownComplete)
                return;

            var allItems = GetGroupedItems();

            // Update total pages cache
            _cachedTotalPages = allItems.Count == 0 ? 1 : (int)Math.Ceiling((double)allItems.Count / ItemsPerPage);

            // Reset to page 1 if current page is out of bounds
            if (_currentPage > _cachedTotalPages)
            {
                _currentPage = 1;
                RaisePropertyChanged(nameof(CurrentPage));
            }

            // Cancel any stale icon loads and create a fresh token for this page build.
            _iconLoadCts.Cancel();
            _iconLoadCts.Dispose();
            _iconLoadCts = new CancellationTokenSource();
            var iconToken = _iconLoadCts.Token;

            // Monotonic generation id; the dispatch lambda bails if a newer update superseded it.
            var myGeneration = ++_dispatchGeneration;

            // skip is a 0-based start index and end is exclusive, clamped to the list length. Page
            // 3 at 50 per page with 120 items gives [100, 120).
            int skip = (CurrentPage - 1) * ItemsPerPage;
            int end = Math.Min(skip + ItemsPerPage, allItems.Count);

            bool sortByVendor = _sortMode == GridSortMode.VendorAscending || _sortMode == GridSortMode.VendorDescending;

            var pageLetters = new HashSet<char>();
            for (int i = skip; i < end; i++)
            {
                string itemName = null;

                if (allItems[i] is ProductGroupViewModel group)
                {
                    itemName = sortByVendor ? group.Vendor?.Name : group.Name;
                }

                if (!string.IsNullOrEmpty(itemName))
                {
                    char firstChar = char.ToUpperInvariant(itemName[0]);
                    // Names whose first character is not a letter are collected under '#'. This
                    // matches JumpToLetter, where a non-letter argument targets such names.
                    pageLetters.Add(char.IsLetter(firstChar) ? firstChar : '#');
                }
            }

            Application.Current?.Dispatcher?.InvokeAsync(() =>
            {
                if (myGeneration != _dispatchGeneration)
                    return;

                // allItems is the list reference captured when the update was built. If a later
                // rebuild replaces the cache, the generation check above has already discarded
                // this dispatch.
                _pagedProducts.Reset(allItems, skip, end);

                // This starts only after Reset, because the loader reads _pagedProducts to find
                // the page's items. It is not awaited, and cancellation comes through iconToken.
                _ = LoadCurrentPageIconsAsync(iconToken);
                _pageLetters = pageLetters;
                RaisePropertyChanged(nameof(PageLetters));
                RaisePropertyChanged(nameof(TotalPages));
                RaisePropertyChanged(nameof(CanGoToPreviousPage));
                RaisePropertyChanged(nameof(CanGoToNextPage));
                RaisePropertyChanged(nameof(PageInfo));
            }, DispatcherPriority.Background);
        }

        /// <summary>
        /// Returns the cached list of ProductGroupViewModel items in display order. That order
        /// follows GetFilteredProducts, which already carries the sort. The list is rebuilt only
        /// when _groupsDirty is set.
        /// </summary>
        private List<object> GetGroupedItems()
        {
            var filtered = GetFilteredProducts();

            if (!_useGrouping)
            {
                // Cache ungrouped ProductGroupViewModel wraps to avoid reallocating on every
                // pagination, sort, and grouping toggle. List<object> so the paging
                // arithmetic can use .Count and index access without re-evaluating the Select iterator.
                if (_groupsDirty)
                {
                    // In ungrouped mode every product becomes a one-variant group, so paging and
                    // letter logic handle a single item type. These groups are kept in
                    // _cachedGroups, so the Notify* methods and variant cascades reach them too.
                    UnsubscribeGroupHandlers();
                    _cachedGroups = filtered.Select(p =>
                        new ProductGroupViewModel(p.Name, new List<ProductWrapper> { p })).ToList();
                    foreach (var group in _cachedGroups)
                        foreach (var variant in group.Variants)
                            variant.PropertyChanged += group.OnVariantPropertyChanged;
                    _cachedUngroupedItems = _cachedGroups.Cast<object>().ToList();
                    // Both fields alias the same list, and callers must not mutate it.
                    _cachedGroupedItems = _cachedUngroupedItems;
                    _groupsDirty = false;
                }
                return _cachedGroupedItems;
            }

            // Recompute the full set of group objects and cache for reuse.
            // Buckets are keyed by vendor + base product name so each bucket corresponds 1:1 with a
            // distinct ProductGroupViewModel. Same-name products of distinct vendors produce
            // distinct groups.
            if (_groupsDirty)
            {
                // Detach handlers from the old groups before replacing them. Otherwise the
                // wrappers keep calling into discarded groups, and those groups stay alive.
                UnsubscribeGroupHandlers();
                var groups = new Dictionary<string, List<ProductWrapper>>(StringComparer.Ordinal);
                var bucketOrder = new List<string>();
                var bucketBaseNames = new Dictionary<string, string>(StringComparer.Ordinal);
                foreach (var p in filtered)
                {
                    // The vendor id is preferred, then the vendor name, then empty. Products with
                    // no vendor information therefore share one vendor bucket per base name.
                    string vendorKey = p.Vendor?.Model?.VendorId?.ToString()
                                       ?? p.Vendor?.Name
                                       ?? string.Empty;
                    string baseName = ProductGroupViewModel.GetBaseProductName(p.Name);
                    // The NUL separator stops keys from colliding. Without it, vendor "ab" with
                    // base "c" and vendor "a" with base "bc" would both form "abc".
                    string bucketKey = vendorKey + "\0" + baseName;
                    if (!groups.TryGetValue(bucketKey, out var bucket))
                    {
                        bucket = new List<ProductWrapper>();
                        groups[bucketKey] = bucket;
                        // bucketOrder keeps first-seen order, so groups appear in the sorted order
                        // of their first variant. A Dictionary does not guarantee enumeration
                        // order.
                        bucketOrder.Add(bucketKey);
                        bucketBaseNames[bucketKey] = baseName;
                    }
                    bucket.Add(p);
                }

                _cachedGroups = new List<ProductGroupViewModel>(bucketOrder.Count);
                _cachedGroupedItems = new List<object>(bucketOrder.Count);
                foreach (var key in bucketOrder)
                {
                    var group = new ProductGroupViewModel(bucketBaseNames[key], groups[key]);
                    // Hook cascade updates from any variant into the aggregated group row,
                    // so toggling a child Checked flips the parent tri-state (and vice versa).
                    foreach (var variant in group.Variants)
                        variant.PropertyChanged += group.OnVariantPropertyChanged;
                    _cachedGroups.Add(group);
                    _cachedGroupedItems.Add(group);
                }
                _groupsDirty = false;
            }

            return _cachedGroupedItems;
        }


        /// <summary>
        /// Detaches the per-variant PropertyChanged cascade handlers registered when the
        /// group cache was rebuilt. Called before _cachedGroups is discarded so stale handlers
        /// don't survive on ProductWrapper instances outliving the group objects.
        /// </summary>
        private void UnsubscribeGroupHandlers()
        {
            if (_cachedGroups == null) return;
            foreach (var group in _cachedGroups)
                foreach (var variant in group.Variants)
                    variant.PropertyChanged -= group.OnVariantPropertyChanged;
        }


        /// <summary>
        /// Applies the current CurrentSortMode as WPF SortDescription entries on the FlatProductsView.
        /// Clears existing descriptions to prevent accumulation when mode changes.
        /// </summary>
        private void ApplySortDescriptions()
        {
            if (FlatProductsView == null)
                return;

            // DeferRefresh batches Clear and Add into a single view refresh.
            using (FlatProductsView.DeferRefresh())
            {
                FlatProductsView.SortDescriptions.Clear();

                switch (_sortMode)
                {
                    case GridSortMode.NameAscending:
                        FlatProductsView.SortDescriptions.Add(
                            new SortDescription("Name", ListSortDirection.Ascending));
                        break;

                    case GridSortMode.NameDescending:
                        FlatProductsView.SortDescriptions.Add(
                            new SortDescription("Name", ListSortDirection.Descending));
                        break;

                    case GridSortMode.VendorAscending:
                        FlatProductsView.SortDescriptions.Add(
                            new SortDescription("Vendor.Name", ListSortDirection.Ascending));
                        FlatProductsView.SortDescriptions.Add(
                            new SortDescription("Name", ListSortDirection.Ascending));
                        break;

                    case GridSortMode.VendorDescending:
                        // The vendor modes always break ties by ascending name, even when the
                        // vendor order is descending.
                        FlatProductsView.SortDescriptions.Add(
                            new SortDescription("Vendor.Name", ListSortDirection.Descending));
                        FlatProductsView.SortDescriptions.Add(
                            new SortDescription("Name", ListSortDirection.Ascending));
                        break;
                }
            }
        }

        /// <summary>
        /// Loads icons only for products on the current page with parallel loading and a cancellation token.
        /// Cancels cleanly when the page changes before icons finish loading.
        /// </summary>
        private async Task LoadCurrentPageIconsAsync(CancellationToken cancellationToken = default)
        {
            if (_iconCacheService == null)
                return;

            try
            {
                var productsOnPage = new List<ProductWrapper>();
                var productsWithEmptyIconUrl = new List<string>();

                // This reads _pagedProducts without a lock. It runs on the dispatcher thread right
                // after Reset, up to the first await.
                foreach (var item in _pagedProducts)
                {
                    if (item is ProductGroupViewModel group)
                    {
                        foreach (var variant in group.Variants)
                        {
                            // Items that already have a CachedIconPath are skipped, so revisiting
                            // a page does not reload its icons.
                            if (!string.IsNullOrWhiteSpace(variant.IconUrl) && string.IsNullOrEmpty(variant.CachedIconPath))
                                productsOnPage.Add(variant);
                            else if (string.IsNullOrWhiteSpace(variant.IconUrl))
                                productsWithEmptyIconUrl.Add(variant.Name);

                            // Also include dependency icons
                            foreach (var dep in variant.Dependencies)
                            {
                                if (!string.IsNullOrWhiteSpace(dep.IconUrl) && string.IsNullOrEmpty(dep.CachedIconPath))
                                    productsOnPage.Add(dep);
                            }
                        }
                    }
                    else if (item is ProductWrapper product)
                    {
                        if (!string.IsNullOrWhiteSpace(product.IconUrl) && string.IsNullOrEmpty(product.CachedIconPath))
                            productsOnPage.Add(product);
                        else if (string.IsNullOrWhiteSpace(product.IconUrl))
                            productsWithEmptyIconUrl.Add(product.Name);

                        foreach (var dep in product.Dependencies)
                        {
                            if (!string.IsNullOrWhiteSpace(dep.IconUrl) && string.IsNullOrEmpty(dep.CachedIconPath))
                                productsOnPage.Add(dep);
                        }
                    }
                }

                // Name the products on this page that have no IconUrl and are never attempted.
                if (productsWithEmptyIconUrl.Count > 0)
                {
                    _uiLogger?.LogDebug($"Icon load: {productsWithEmptyIconUrl.Count} product(s) on " +
                        $"this page have an EMPTY IconUrl (no CustomLocalizedIcon and no IconURL on " +
                        $"DisplayInfo[0]) and will show the placeholder: " +
                        string.Join(", ", productsWithEmptyIconUrl.Take(25)));

                    _iconCacheService.LogDiagnostic($"PAGE SUMMARY: {productsWithEmptyIconUrl.Count} " +
                        $"product(s) have EMPTY IconUrl (placeholder, loader skipped): " +
                        string.Join(", ", productsWithEmptyIconUrl.Take(25)));
                }

                _uiLogger?.LogDebug($"Icon load: {productsOnPage.Count} product(s) on this page have " +
                    $"a non-empty IconUrl and will be resolved via the icon cache.");
                _iconCacheService.LogDiagnostic($"PAGE SUMMARY: {productsOnPage.Count} product(s) have " +
                    $"a non-empty IconUrl to resolve; {productsWithEmptyIconUrl.Count} empty.");

                // Load icons in parallel, bounded by the global semaphore to avoid saturating
                // the thread pool on rapid page switches.
                var loadTasks = productsOnPage.Select(async p =>
                {
                    // If cancelled while waiting, WaitAsync throws before acquiring a slot. The
                    // finally below then never runs, so Release is not called without a matching
                    // acquire.
                    await _iconLoadSemaphore.WaitAsync(cancellationToken);
                    try
                    {
                        await LoadProductIconAsync(p);
                    }
                    finally
                    {
                        _iconLoadSemaphore.Release();
                    }
                }).ToList();
                // Any exception, including cancellation, ends up in the catches below and is not
                // rethrown. The caller discards this task.
                await Task.WhenAll(loadTasks);
            }
            catch (OperationCanceledException)
            {
                // Expected when page changes before loading completes
            }
            catch (Exception)
            {
                // Silently handle errors - icons will show as empty
            }
        }

        /// <summary>
        /// Loads icon for a single product.
        /// </summary>
        private async Task LoadProductIconAsync(ProductWrapper product)
        {
            if (_iconCacheService == null || string.IsNullOrWhiteSpace(product.IconUrl))
                return;

            try
            {
                // Get or cache the icon, passing product name for logging
                string cachedIconPath = await _iconCacheService.GetCachedIconPathAsync(product.IconUrl, product.Name);

                // Update the wrapper's CachedIconPath property
                // This will trigger INotifyPropertyChanged and update the UI automatically
                if (!string.IsNullOrEmpty(cachedIconPath))
                {
                    // Setting this raises the wrapper's change notification, which updates the
                    // tile's image binding.
                    product.CachedIconPath = cachedIconPath;
                }
                else
                {
                    _uiLogger?.LogDebug($"No cached icon resolved for product '{product.Name}' " +
                        $"from IconUrl '{product.IconUrl}'.");
                }
            }
            catch (Exception ex)
            {
                _uiLogger?.LogDebug($"Failed to load icon for product '{product.Name}' " +
                    $"from IconUrl '{product.IconUrl}': {ex.Message}");
            }
        }

        protected override void Dispose(bool disposing)
        {
            if (disposing && !_leakTeardownComplete)
            {
                // The flag is set first. UpdatePagedProducts, StartLoadingIconsAsync and
                // RefreshAfterRebind check it, so they never touch the disposed token source.
                _leakTeardownComplete = true;

                if (AdvancedFilterViewModel != null)
                    AdvancedFilterViewModel.SortModeChanged -= OnAdvancedFilterSortModeChanged;

                UnsubscribeGroupHandlers();
                // Cancelling stops in-flight icon loads. The semaphore is static and shared, so it
                // is left alive for other instances.
                _iconLoadCts.Cancel();
                _iconLoadCts.Dispose();
            }

            base.Dispose(disposing);
        }
    }
}
