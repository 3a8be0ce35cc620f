using System;
using System.Collections.Generic;
using System.Collections.ObjectModel;
using System.ComponentModel;
using System.Linq;
using AlroRex.Factories;
using AlroRex.Services.ProductTree;
using CalteVan.Services;
using CalteVan.ViewModel.ProductTree;
using CalteVan.Wrapper;
using TordeNia;
using static PelbeFen.Enums;

namespace CalteVan.ViewModel.Settings.Tabs
{
    /// <summary>
    /// Binds one product tree (or grid) to its vendors: the "All vendors" root with a wrapper for
    /// every vendor and product, the text filter, the advanced filter pane's filters, the
    /// selection count and the statistics panel. Derived views (the paged grid) add their layout
    /// through the protected hooks.
    /// </summary>
    public abstract class ProductTreeBindingViewModelBase : ViewModelBase
    {
        private readonly ObservableCollection<ProductWrapper> _allProducts = new ObservableCollection<ProductWrapper>();
        private string _filterText = string.Empty;
        private int _selectedCount;
        private int _totalCount;
        private bool _isStatsPanelOpen;
        private HashSet<char> _activeLetters = new HashSet<char>();
        private List<ProductWrapper> _filteredProducts;

        /// <param name="vendors">The vendors and products of the tree.</param>
        /// <param name="selectedProductIds">The products that start checked.</param>
        /// <param name="advancedFilterViewModel">The advanced filter pane of the tree; null filters by text only.</param>
        /// <param name="createFlatView">Whether to build <see cref="FlatProductsView"/>, the sortable list of all products (the grid).</param>
        /// <param name="loggerFactory">Logger factory.</param>
        /// <param name="allowMultipleConfigurations">Whether products hold several configurations.</param>
        protected ProductTreeBindingViewModelBase(
            IList<Vendor> vendors,
            HashSet<Guid> selectedProductIds,
            AdvancedFilterPaneViewModel advancedFilterViewModel,
            bool createFlatView,
            ILoggerFactory loggerFactory,
            bool allowMultipleConfigurations)
            : base(loggerFactory)
        {
            AdvancedFilterViewModel = advancedFilterViewModel;
            AllowMultipleConfigurations = allowMultipleConfigurations;
            AllVendors = new AllVendorsWrapper(new AllVendors());

            var selected = selectedProductIds ?? new HashSet<Guid>();
            foreach (var vendor in vendors ?? new List<Vendor>())
            {
                if (vendor == null)
                {
                    continue;
                }

                AllVendors.Model.Vendors.Add(vendor);
                var vendorWrapper = new VendorWrapper(vendor)
                {
                    AllVendors = AllVendors,
                    AdvancedFilterViewModel = advancedFilterViewModel
                };

                foreach (var product in vendor.Products ?? new List<Product>())
                {
                    if (product == null)
                    {
                        continue;
                    }

                    bool isSelected = product.ProductId.HasValue && selected.Contains(product.ProductId.Value);
                    var productWrapper = new ProductWrapper(product, vendorWrapper, isSelected, allowMultipleConfigurations);
                    vendorWrapper.Products.Add(productWrapper);
                    _allProducts.Add(productWrapper);
                }

                vendorWrapper.VerifyCheckState();
                AllVendors.Vendors.Add(vendorWrapper);
            }

            AllVendors.NotifyHasVisibleProductsChanged();
            AllVendors.VerifyCheckState();

            if (createFlatView)
            {
                FlatProductsView = VendorWrapper.CreateUiThreadDefaultView(_allProducts, o => o is ProductWrapper p && MatchesFilter(p));
            }

            TotalCount = _allProducts.Count;
            RecountSelected();
        }

        /// <summary>Raised before the filters are applied again, so a view can remember its selected row.</summary>
        public event EventHandler ContainersRefreshing;

        /// <summary>Raised after the filters were applied again.</summary>
        public event EventHandler ContainersRefreshed;

        /// <summary>The root node: every vendor of the tree.</summary>
        public AllVendorsWrapper AllVendors { get; }

        /// <summary>The tree's advanced filter pane (null: text filter only).</summary>
        public AdvancedFilterPaneViewModel AdvancedFilterViewModel { get; }

        public bool AllowMultipleConfigurations { get; }

        /// <summary>All products, filtered and sorted like the grid; null unless built with a flat view.</summary>
        public ICollectionView FlatProductsView { get; }

        /// <summary>The statistics of the products the filters show.</summary>
        public ProductStatsViewModel Stats { get; } = new ProductStatsViewModel();

        /// <summary>
        /// Text filter: a product shows when its name or its vendor's name contains the text.
        /// </summary>
        public string FilterText
        {
            get => _filterText;
            set
            {
                if (!SetProperty(ref _filterText, value ?? string.Empty))
                {
                    return;
                }

                ContainersRefreshing?.Invoke(this, EventArgs.Empty);
                foreach (var vendor in AllVendors.Vendors)
                {
                    vendor.FilterText = _filterText;
                }

                FlatProductsView?.Refresh();
                InvalidateFilteredProductsCache();
                ContainersRefreshed?.Invoke(this, EventArgs.Empty);
                OnFilterTextChanged();
                UpdateStats();
            }
        }

        /// <summary>The number of checked products (a product with some configurations checked counts).</summary>
        public int SelectedCount
        {
            get => _selectedCount;
            private set => SetProperty(ref _selectedCount, value);
        }

        /// <summary>The number of products in the tree.</summary>
        public int TotalCount
        {
            get => _totalCount;
            private set => SetProperty(ref _totalCount, value);
        }

        /// <summary>The checked products.</summary>
        public IEnumerable<ProductWrapper> SelectedProducts => _allProducts.Where(p => p.Selected != false);

        /// <summary>
        /// The first letters of the products the filters show ('#' for a name that starts with
        /// anything but a letter); vendor names when sorted by vendor.
        /// </summary>
        public HashSet<char> ActiveLetters
        {
            get => _activeLetters;
            private set => SetProperty(ref _activeLetters, value);
        }

        /// <summary>Whether the statistics panel is open; the user's change is passed to <see cref="OnStatsPanelOpenChanged"/>.</summary>
        public bool IsStatsPanelOpen
        {
            get => _isStatsPanelOpen;
            set
            {
                if (SetProperty(ref _isStatsPanelOpen, value))
                {
                    OnStatsPanelOpenChanged(value);
                }
            }
        }

        /// <summary>Follows a change made in another tree, without passing it on.</summary>
        public void ApplyStatsPanelOpenChangedExternally(bool isOpen)
        {
            SetProperty(ref _isStatsPanelOpen, isOpen, nameof(IsStatsPanelOpen));
        }

        /// <summary>Expands or collapses the root and every vendor.</summary>
        public void SetExpandedState(bool expanded)
        {
            AllVendors.Expanded = expanded;
            foreach (var vendor in AllVendors.Vendors)
            {
                vendor.Expanded = expanded;
            }
        }

        /// <summary>Counts the checked products again.</summary>
        public void RecountSelected()
        {
            SelectedCount = _allProducts.Count(p => p.Selected != false);
        }

        /// <summary>After many products changed at once: the vendors' and root's check boxes and the count.</summary>
        public void RecountSelectedAfterBulkChange()
        {
            foreach (var vendor in AllVendors.Vendors)
            {
                vendor.VerifyCheckState();
            }

            AllVendors.VerifyCheckState();
            RecountSelected();
        }

        /// <summary>After the user checked or cleared products.</summary>
        public void RefreshAfterSelectionChange()
        {
            RefreshAfterSelectionOrFlagsChange(true, false);
        }

        /// <summary>
        /// After a selection or a product flag changed: counts again, and filters again only when an
        /// active filter depends on what changed.
        /// </summary>
        public void RefreshAfterSelectionOrFlagsChange(bool checkSelectionDependentFilters, bool checkFlagDependentFilters)
        {
            RecountSelected();
            bool refilter = (checkSelectionDependentFilters && AdvancedFilterViewModel?.HasSelectionDependentFilters == true)
                || (checkFlagDependentFilters && AdvancedFilterViewModel?.Criteria.HasFlagDependentActive == true);
            if (refilter)
            {
                RefreshFilter();
            }
            else
            {
                UpdateStats();
            }
        }

        /// <summary>Applies the text and advanced filters again to every vendor and the flat list.</summary>
        public void RefreshFilter()
        {
            ContainersRefreshing?.Invoke(this, EventArgs.Empty);
            foreach (var vendor in AllVendors.Vendors)
            {
                vendor.ProductsView.Refresh();
                vendor.UpdateHasVisibleProducts();
            }

            AllVendors.NotifyHasVisibleProductsChanged();
            AllVendors.VerifyCheckState();
            FlatProductsView?.Refresh();
            InvalidateFilteredProductsCache();
            ContainersRefreshed?.Invoke(this, EventArgs.Empty);
            OnRefreshFilter(true);
            UpdateStats();
        }

        /// <summary>After the tree was bound to its vendors again: filters and counts again.</summary>
        public virtual void RefreshAfterRebind()
        {
            RefreshFilter();
            RecountSelected();
        }

        /// <summary>
        /// Before the selection of another tenant is applied: clears the text filter, so that it
        /// cannot hide products the new tenant selects.
        /// </summary>
        public void ResetFilterForTenantSwitch()
        {
            FilterText = string.Empty;
        }

        /// <summary>Checks exactly the products whose ids are given.</summary>
        public void UpdateSelectionByIds(HashSet<Guid> selectedProductIds)
        {
            var ids = selectedProductIds ?? new HashSet<Guid>();
            foreach (var product in _allProducts)
            {
                bool value = product.ObjectId.HasValue && ids.Contains(product.ObjectId.Value);
                if (product.Selected != value)
                {
                    product.SetIsSelected(value, false);
                }
            }

            RecountSelectedAfterBulkChange();
        }

        /// <summary>
        /// The row the tree should select after a refresh: the selected row when it still shows,
        /// otherwise its product, its vendor or the root, whichever shows first; null when nothing does.
        /// </summary>
        public object FindSurvivingTreeAnchor(object selected)
        {
            switch (selected)
            {
                case ProductConfigurationWrapper configuration:
                    return configuration.ParentProduct != null && MatchesFilter(configuration.ParentProduct)
                        ? selected
                        : FindSurvivingTreeAnchor(configuration.ParentProduct?.Vendor);
                case ProductWrapper product:
                    return MatchesFilter(product) ? selected : FindSurvivingTreeAnchor(product.Vendor);
                case VendorWrapper vendor:
                    return vendor.HasVisibleProducts ? selected : FindSurvivingTreeAnchor(AllVendors);
                case AllVendorsWrapper root:
                    return root.HasVisibleProducts ? root : null;
                default:
                    return selected;
            }
        }

        /// <summary>
        /// The products the filters show, in the flat view's order when there is one (by vendor and
        /// name, or by name, otherwise). Cached until the filters or the sort change.
        /// </summary>
        protected List<ProductWrapper> GetFilteredProducts()
        {
            if (_filteredProducts != null)
            {
                return _filteredProducts;
            }

            if (FlatProductsView != null)
            {
                _filteredProducts = FlatProductsView.OfType<ProductWrapper>().ToList();
            }
            else
            {
                var visible = _allProducts.Where(MatchesFilter);
                _filteredProducts = (GetSortByVendor()
                    ? visible.OrderBy(p => p.Vendor?.Name, StringComparer.CurrentCultureIgnoreCase).ThenBy(p => p.Name, StringComparer.CurrentCultureIgnoreCase)
                    : visible.OrderBy(p => p.Name, StringComparer.CurrentCultureIgnoreCase)).ToList();
            }

            bool byVendor = GetSortByVendor();
            var letters = new HashSet<char>();
            foreach (var product in _filteredProducts)
            {
                string name = byVendor ? product.Vendor?.Name : product.Name;
                if (!string.IsNullOrEmpty(name))
                {
                    char first = char.ToUpperInvariant(name[0]);
                    letters.Add(char.IsLetter(first) ? first : '#');
                }
            }

            ActiveLetters = letters;
            OnFilteredProductsCacheRebuilt();
            return _filteredProducts;
        }

        /// <summary>Drops the cached filtered list; the next <see cref="GetFilteredProducts"/> builds it again.</summary>
        protected void InvalidateFilteredProductsCache()
        {
            _filteredProducts = null;
            OnInvalidateCache();
        }

        /// <summary>Sets the statistics' product type and the panel's saved open state.</summary>
        protected void InitializeStats(IViewPreferenceService viewPreferenceService, ProductType productType)
        {
            Stats.ProductType = productType;
            _isStatsPanelOpen = viewPreferenceService?.IsStatsPanelOpen ?? false;
            RaisePropertyChanged(nameof(IsStatsPanelOpen));
        }

        /// <summary>
        /// Counts the products the filters show for the statistics panel; the facts come from the
        /// advanced filter pane's index (without one, only the totals are counted).
        /// </summary>
        public void UpdateStats()
        {
            var products = GetFilteredProducts();
            int total = products.Count;
            int enabled = products.Count(p => p.Selected != false);
            ProductFilterIndex index = AdvancedFilterViewModel?.FilterIndex;
            if (index == null)
            {
                Stats.UpdateBasic(total, enabled, 0, 0, 0, 0, 0);
                return;
            }

            var ids = products.Where(p => p.ObjectId.HasValue).Select(p => p.ObjectId.Value).ToList();
            int Count(Func<Guid, bool> fact) => ids.Count(fact);
            Stats.Update(
                total,
                enabled,
                Count(index.IsMsi),
                Count(index.IsExe),
                Count(index.IsMsp),
                Count(index.IsSystemContext),
                Count(index.IsUserContext),
                Count(index.IsPaused),
                Count(index.HasPreScript),
                Count(index.HasPostScript),
                Count(index.HasTransformFile),
                Count(index.HasAdditionalArgs),
                Count(index.HasCustomName),
                Count(index.HasCategories),
                Count(index.HasAssignments),
                Count(index.HasReturnCodes),
                Count(index.HasLoggingEnabled),
                Count(index.HasBlockingProcessPolicy),
                Count(index.IsFeatured),
                Count(index.IsExcludedFromAutoEnroll),
                Count(index.DeletesShortcut),
                Count(index.DisablesSelfUpdater),
                Count(index.IsMetadataOnly),
                Count(index.IsRepublish),
                Count(index.IsPublishNow),
                Count(index.IsRecreateDetection));
        }

        /// <summary>Whether the derived view sorts by vendor (used for the order and the letters).</summary>
        protected virtual bool GetSortByVendor() => false;

        /// <summary>The filtered list was dropped.</summary>
        protected virtual void OnInvalidateCache() { }

        /// <summary>The filtered list was built again.</summary>
        protected virtual void OnFilteredProductsCacheRebuilt() { }

        /// <summary>The text filter changed.</summary>
        protected virtual void OnFilterTextChanged() { }

        /// <summary>The filters were applied again.</summary>
        protected virtual void OnRefreshFilter(bool filterChanged = true) { }

        /// <summary>The user opened or closed the statistics panel.</summary>
        protected virtual void OnStatsPanelOpenChanged(bool isOpen) { }

        /// <summary>The same test as a vendor's product view: text on the product or vendor name, then the advanced filters.</summary>
        private bool MatchesFilter(ProductWrapper product)
        {
            if (product == null)
            {
                return false;
            }

            if (!string.IsNullOrWhiteSpace(_filterText)
                && (product.Name ?? string.Empty).IndexOf(_filterText, StringComparison.OrdinalIgnoreCase) < 0
                && (product.Vendor?.Name ?? string.Empty).IndexOf(_filterText, StringComparison.OrdinalIgnoreCase) < 0)
            {
                return false;
            }

            if (AdvancedFilterViewModel != null && AdvancedFilterViewModel.HasActiveFilters && product.ObjectId.HasValue)
            {
                return AdvancedFilterViewModel.ProductMatchesFiltersIndexed(product.ObjectId.Value);
            }

            return true;
        }
    }
}
