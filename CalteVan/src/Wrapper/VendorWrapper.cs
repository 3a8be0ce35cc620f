/*
 * Wraps a Vendor as a product-tree node that owns its product wrappers, a filtered view over them,
 * and a three-state selection flag. The view is built lazily over Products with ProductFilter,
 * which combines the text filter and the advanced filter pane; changing either refreshes the view
 * and recomputes HasVisibleProducts, which reports to AllVendors. Checking the vendor pushes the
 * value down to the products that pass the filters, muting their notifications while it runs.
 * Checking a product leads back up through VerifyCheckState, which reads the product states and
 * passes the result to AllVendors. On thread-pool threads, if no view exists yet, the filter is
 * applied directly to Products instead of creating one.
 */
using PelbeFen;
using TorriLor;
using TordeNia;
using CalteVan.ViewModel.ProductTree;
using System;
using System.Collections;
using System.Collections.Generic;
using System.Collections.ObjectModel;
using System.ComponentModel;
using System.Linq;
using System.Threading;
using System.Windows;
using System.Windows.Data;
using System.Windows.Threading;

namespace CalteVan.Wrapper
{
    /// <summary>
    /// Дополняет Vendor методами взаимодействия с элементом интерфейса
    /// </summary>
    public class VendorWrapper : ModelWrapper<Vendor>
    {
        /// <summary>
        /// Stays null until EnsureProductView first runs; TryGetProductView never creates it from a
        /// thread-pool thread.
        /// </summary>
        private ICollectionView _productView;
        private bool _expanded;
        private AdvancedFilterPaneViewModel _advancedFilterViewModel;
        private string _filterText = string.Empty;
        /// <summary>
        /// Null means a mixed state, with some visible products checked and some not.
        /// </summary>
        private bool? _selected = false;
        /// <summary>
        /// Starts true, so a new vendor counts as having visible products until the first
        /// recompute.
        /// </summary>
        private bool _hasVisibleProducts = true;

        /// <summary>
        /// Создает новый экземпляр обертки поверх Vendor
        /// </summary>
        /// <param name="model">Экземпляр Vendor, под который нужно создать обертку</param>
        public VendorWrapper(Vendor model) : base(model)
        {
            // Products is get-only, so the view created over it always stays bound to this same
            // collection instance.
            Products = new ObservableCollection<ProductWrapper>();
        }

        /// <summary>
        /// Получает или обновляет экземпляр AllVendorsWrapper
        /// </summary>
        public AllVendorsWrapper AllVendors { get; set; }

        public AdvancedFilterPaneViewModel AdvancedFilterViewModel
        {
            get => _advancedFilterViewModel;
            set
            {
                // Assigning the same pane object again does nothing, even if its active filters
                // have changed since.
                if (!ReferenceEquals(_advancedFilterViewModel, value))
                {
                    // Captured before the overwrite, so removing a pane that was hiding rows still
                    // triggers a refresh.
                    var hadActiveFilters = _advancedFilterViewModel?.HasActiveFilters == true;
                    _advancedFilterViewModel = value;
                    // Refreshes only when the text, the old pane or the new pane can hide rows; in
                    // every case visibility is recomputed and bindings re-read ProductsView.
                    if (hadActiveFilters
                        || (_advancedFilterViewModel?.HasActiveFilters == true)
                        || !string.IsNullOrWhiteSpace(_filterText))
                    {
                        TryGetProductView()?.Refresh();
                    }
                    UpdateHasVisibleProducts();
                    RaisePropertyChanged(nameof(ProductsView));
                }
            }
        }

        /// <summary>
        /// Expanded attribute of the Product tree view item
        /// </summary>
        public bool Expanded
        {
            get => _expanded;
            set => SetProperty(ref _expanded, value);
        }

        /// <summary>
        /// True when at least one product passes current filters (text + advanced).
        /// Name lookups still use <see cref="Products"/>.
        /// </summary>
        public bool HasVisibleProducts
        {
            get => _hasVisibleProducts;
            private set
            {
                // Only a real change is passed on to AllVendors, so recomputes that give the same
                // result cost it nothing.
                if (SetProperty(ref _hasVisibleProducts, value))
                {
                    AllVendors?.NotifyHasVisibleProductsChanged();
                }
            }
        }

        /// <summary>
        /// Product TreeView item text filter.
        /// </summary>
        public string FilterText
        {
            get => _filterText;
            set
            {
                // Setting the same text again skips both the refresh and the visibility recompute.
                if (SetProperty(ref _filterText, value))
                {
                    RefreshProductView();
                }
            }
        }

        /// <summary>
        /// Product vendor Name
        /// </summary>
        public string Name
        {
            get => GetValue<string>("Name");
            set => SetValue(value, "Name");
        }

        public string DisplayName => Name;

        /// <summary>
        /// Products associated with the vendor
        /// </summary>
        public ObservableCollection<ProductWrapper> Products { get; }

        /// <summary>
        /// Filtered product collection for the expanded tree view item.
        /// Created lazily so collapsed vendors do not initialize CollectionViewSource.
        /// </summary>
        public ICollectionView ProductsView => EnsureProductView();

        /// <summary>
        /// True or False if any of the children have been selected
        /// </summary>
        public new bool? Selected
        {
            get => _selected;

            // A binding write is the same as SetIsSelected(value, true, true): it cascades to the
            // visible products and asks AllVendors to recheck its state.
            set => SetIsSelected(value, true, true);
        }

        private ICollectionView EnsureProductView()
        {
            if (_productView == null)
            {
                // CollectionViewSource.GetDefaultView returns the shared default view of Products,
                // so any other binding to Products sees this same filter.
                _productView = CreateUiThreadDefaultView(Products, ProductFilter);
            }

            return _productView;
        }

        private IEnumerable<ProductWrapper> VisibleProducts()
        {
            var view = TryGetProductView();
            if (view == null)
            {
                // No view can be built on this thread, so the filter is applied directly, which
                // gives the same members as the view would, in collection order.
                return Products.Where(p => ProductFilter(p));
            }

            // Enumerating the view yields only the items that passed its Filter.
            return view.OfType<ProductWrapper>();
        }

        private ICollectionView TryGetProductView()
        {
            // Null comes back only when there is no view yet and the caller is on the thread pool;
            // an existing view is returned to any thread.
            if (_productView == null && Thread.CurrentThread.IsThreadPoolThread)
            {
                return null;
            }

            return EnsureProductView();
        }

        /// <summary>
        /// Creates the item DefaultView on the UI thread. CollectionViewSource touches WPF singletons
        /// and must not run on ThreadPool threads.
        /// </summary>
        internal static ICollectionView CreateUiThreadDefaultView(
            IEnumerable source,
            Predicate<object> filter)
        {
            // Only thread-pool callers are marshalled. Other threads, or a missing Application,
            // create the view on the current thread.
            if (Thread.CurrentThread.IsThreadPoolThread)
            {
                var dispatcher = Application.Current?.Dispatcher;
                if (dispatcher != null && !dispatcher.CheckAccess())
                {
                    // Invoke blocks until creation finishes; the nested call runs on the
                    // dispatcher thread, where the thread-pool check is false.
                    return dispatcher.Invoke(() => CreateUiThreadDefaultView(source, filter));
                }
            }

            var view = CollectionViewSource.GetDefaultView(source);
            // A null filter leaves any filter already on the shared default view in place.
            if (filter != null)
            {
                view.Filter = filter;
            }

            return view;
        }

        private bool ProductFilter(object obj)
        {
            if (obj is null)
            {
                return false;
            }

            var product = obj as ProductWrapper;
            // Text matching is case-insensitive and passes on either name. For example, with
            // FilterText "acme" and vendor Name "Acme Corp", every product passes this step
            // whatever its own name.
            var searchConditionMet = string.IsNullOrWhiteSpace(FilterText)
                                     || product.Name.Contains(FilterText, StringComparison.OrdinalIgnoreCase)
                                     || Name.Contains(FilterText, StringComparison.OrdinalIgnoreCase);
            if (!searchConditionMet)
            {
                return false;
            }

            // The advanced pane is consulted only while it has active filters. Products without an
            // ObjectId skip it and stay visible whenever the text condition holds.
            if (_advancedFilterViewModel != null && _advancedFilterViewModel.HasActiveFilters)
            {
                if (product.ObjectId.HasValue)
                {
                    return _advancedFilterViewModel.ProductMatchesFiltersIndexed(product.ObjectId.Value);
                }
            }

            return true;
        }

        private void RefreshProductView()
        {
            // The view is refreshed before counting, so the count reflects the new filter text.
            TryGetProductView()?.Refresh();
            HasVisibleProducts = VisibleProducts().Any();
        }

        internal void UpdateHasVisibleProducts()
        {
            HasVisibleProducts = VisibleProducts().Any();
        }

        /// <summary>
        /// Adds or removes only rows whose filter membership changed. Caller must refresh the view
        /// afterwards (usually via HasActiveFilters setter).
        /// </summary>
        internal bool ApplyIncrementalFilterMembership()
        {
            // Returns false when there is nothing to reconcile: no view has been created, or there
            // are no products.
            if (_productView == null || Products.Count == 0)
            {
                return false;
            }

            // Only the view's own dispatcher thread may touch it; from any other thread this
            // returns false and changes nothing.
            var dispatcher = (_productView as DispatcherObject)?.Dispatcher;
            if (dispatcher != null && !dispatcher.CheckAccess())
            {
                return false;
            }

            // The view's members are captured before any edit, so each product is compared with
            // its membership before this update.
            var inView = new HashSet<ProductWrapper>(_productView.OfType<ProductWrapper>());
            var all = Products.ToArray();
            var changed = false;
            for (var i = 0; i < all.Length; i++)
            {
                var product = all[i];
                var matches = ProductFilter(product);
                var wasInView = inView.Contains(product);
                if (matches != wasInView)
                {
                    // Writing the same item back at the same index makes the ObservableCollection
                    // raise a Replace notification, so the view re-checks its filter for that one
                    // item instead of doing a full Refresh. The index lines up because the
                    // snapshot keeps Products' order.
                    Products[i] = product;
                    changed = true;
                }
            }

            if (changed)
            {
                UpdateHasVisibleProducts();
            }

            return changed;
        }

        /// <summary>
        /// If the product has selected it will select the vendor
        /// </summary>
        public void SetIsSelected(bool? value, bool updateChildren, bool updateParent)
        {
            // An unchanged value returns at once, with no parent recheck and no notification.
            if (_selected == value)
            {
                return;
            }

            // Stores the value without touching products. This path is taken for recomputed states
            // and for null, which cannot be pushed down to children.
            if (!updateChildren || !value.HasValue)
            {
                _selected = value;

                if (updateParent && AllVendors != null)
                {
                    AllVendors.VerifyCheckState();
                }

                RaisePropertyChanged(nameof(Selected));
            }
            else
            {
                // Clicking a mixed checkbox that sends false selects everything instead. For
                // example, _selected null with value false becomes true.
                if (!_selected.HasValue && value == false)
                {
                    value = true;
                }

                // Only products passing the current filters are changed; hidden products keep
                // their selection.
                var visibleProducts = VisibleProducts().ToList();

                HashSet<ProductWrapper> bulkValidationBypass = null;
                // The validator is called once, only when selecting, with the visible products not
                // yet checked; the set it returns lists products to skip.
                if (value == true && AllVendors?.BulkSelectionValidator != null)
                {
                    var productsToValidate = visibleProducts
                        .Where(p => p.Selected != true)
                        .ToList();
                    if (productsToValidate.Count > 0)
                    {
                        bulkValidationBypass = AllVendors.BulkSelectionValidator(productsToValidate);
                    }
                }

                foreach (var p in visibleProducts)
                {
                    // The flags are raised on every visible product before any change and cleared
                    // in finally, even if a product's SetIsSelected throws.
                    p.SuppressSelectedNotification = true;
                    p.SuppressSelectionChanging = true;
                }

                if (visibleProducts.Count > 0)
                {
                    // Stays true after this method returns; it is cleared by
                    // ConsumeSuppressedChildNotifications or by the tree-wide clear in
                    // VerifyCheckState.
                    SuppressedChildNotifications = true;
                }

                try
                {
                    foreach (var p in visibleProducts)
                    {
                        if (value == true && bulkValidationBypass != null
                            && bulkValidationBypass.Contains(p))
                        {
                            continue;
                        }

                        p.SetIsSelected(value, updateParent: false);
                    }
                }
                finally
                {
                    foreach (var p in visibleProducts)
                    {
                        p.SuppressSelectedNotification = false;
                        p.SuppressSelectionChanging = false;
                    }
                }

                // Derived from the products' actual states, so skipped products show up. For
                // example, with three visible products and one skipped while selecting, the states
                // are true, true, false, which gives null.
                _selected = ComputeAggregateSelection(visibleProducts, value);

                if (updateParent && AllVendors != null)
                {
                    AllVendors.VerifyCheckState();
                }

                RaisePropertyChanged(nameof(Selected));
            }
        }

        internal bool SuppressedChildNotifications { get; private set; }

        /// <summary>
        /// Read-and-reset: returns true once after a cascading change, then false until the next
        /// one.
        /// </summary>
        internal bool ConsumeSuppressedChildNotifications()
        {
            var wasSuppressed = SuppressedChildNotifications;
            SuppressedChildNotifications = false;
            return wasSuppressed;
        }

        /// <summary>
        /// Shared suppression flags must be cleared tree-wide after any family validator failure;
        /// vendor-local clear leaves other panels (e.g. All products) suppressed.
        /// </summary>
        private void ClearSuppressedChildNotificationsAcrossTree()
        {
            var vendors = AllVendors?.Vendors;
            if (vendors == null)
            {
                // A vendor not attached to AllVendors, or whose AllVendors has no vendor list,
                // clears only its own flag.
                SuppressedChildNotifications = false;
                return;
            }

            foreach (var vendor in vendors)
            {
                vendor.SuppressedChildNotifications = false;
            }
        }

        /// <summary>
        /// Returns the shared Selected value when all products agree and null at the first
        /// disagreement. For example, [true, true, false] returns null at index 2, and an empty
        /// list returns valueWhenEmpty.
        /// </summary>
        private static bool? ComputeAggregateSelection(
            IReadOnlyList<ProductWrapper> products,
            bool? valueWhenEmpty)
        {
            if (products.Count == 0)
            {
                return valueWhenEmpty;
            }

            bool? aggregate = null;
            for (var i = 0; i < products.Count; i++)
            {
                var selected = products[i].Selected;
                if (i == 0)
                {
                    aggregate = selected;
                    continue;
                }

                if (aggregate != selected)
                {
                    return null;
                }
            }

            return aggregate;
        }

        /// <summary>
        /// Works like the cascading branch of SetIsSelected, but with no validator call, no
        /// mixed-to-true conversion and no call to AllVendors.VerifyCheckState. Exclusions apply
        /// only when selecting.
        /// </summary>
        internal void SetIsSelectedBulk(bool value, HashSet<ProductWrapper> exclusions = null)
        {
            if (_selected == value)
            {
                return;
            }

            var visibleProducts = VisibleProducts().ToList();

            foreach (var p in visibleProducts)
            {
                p.SuppressSelectedNotification = true;
                p.SuppressSelectionChanging = true;
            }

            if (visibleProducts.Count > 0)
            {
                SuppressedChildNotifications = true;
            }

            try
            {
                foreach (var p in visibleProducts)
                {
                    if (value && exclusions != null && exclusions.Contains(p))
                    {
                        continue;
                    }

                    p.SetIsSelected(value, updateParent: false);
                }
            }
            finally
            {
                foreach (var p in visibleProducts)
                {
                    p.SuppressSelectedNotification = false;
                    p.SuppressSelectionChanging = false;
                }
            }

            var aggregate = ComputeAggregateSelection(visibleProducts, value);
            // Can match even after the first check passed. For example, with _selected false,
            // selecting true while every visible product is excluded leaves them false, and
            // nothing is raised.
            if (_selected == aggregate)
            {
                return;
            }

            _selected = aggregate;
            RaisePropertyChanged(nameof(Selected));
        }

        /// <summary>
        /// Resolves the vendor selection state strictly from child flags.
        /// Unlike all/family wrappers, a vendor with no checked children must remain unselected
        /// even if some product is later hydrated by the family wrapper.
        /// </summary>
        public virtual void VerifyCheckState()
        {
            VerifyCheckState(updateParent: true);
        }

        /// <summary>
        /// Clears suppression across the tree first, then derives the state from the visible
        /// products and stores it without cascading back to them.
        /// </summary>
        internal void VerifyCheckState(bool updateParent)
        {
            ClearSuppressedChildNotificationsAcrossTree();

            bool? result = null;
            var productCount = 0;
            // The loop stops at the first disagreement; productCount is then above zero, so the
            // null result is kept.
            foreach (var product in VisibleProducts())
            {
                var currResult = product.Selected;
                if (productCount == 0)
                {
                    result = currResult;
                }
                else if (result != currResult)
                {
                    result = null;
                    break;
                }

                productCount++;
            }

            if (productCount == 0)
            {
                // With no visible products the vendor reads as unchecked rather than mixed.
                result = false;
            }

            SetIsSelected(result, updateChildren: false, updateParent: updateParent);
        }

        public bool IsExcludedFromAutoEnroll
        {
            get
            {
                // An empty vendor reports false in all three exclusion properties.
                if (Products.Count > 0)
                {
                    return Products.Any(p => p.IsExcludedFromAutoEnroll);
                }
                return false;
            }
        }

        public bool IsAllExcludedFromAutoEnroll
        {
            get
            {
                // Without the count guard, All would return true for an empty collection.
                if (Products.Count > 0)
                {
                    return Products.All(p => p.IsExcludedFromAutoEnroll);
                }
                return false;
            }
        }

        public bool IsSomeExcludedFromAutoEnroll
        {
            get
            {
                if (Products.Count > 0)
                {
                    // True only for a mix: at least one product excluded and at least one not. All
                    // three properties read Products, not just the visible ones.
                    return Products.Any(p => p.IsExcludedFromAutoEnroll)
                        && !Products.All(p => p.IsExcludedFromAutoEnroll);
                }
                return false;
            }
        }

        /// <summary>
        /// The three getters keep no state, so raising their names here is what makes bound
        /// controls read them again.
        /// </summary>
        public void NotifyExcludedFromAutoEnrollChanged()
        {
            RaisePropertyChanged(nameof(IsExcludedFromAutoEnroll));
            RaisePropertyChanged(nameof(IsAllExcludedFromAutoEnroll));
            RaisePropertyChanged(nameof(IsSomeExcludedFromAutoEnroll));
        }
    }
}
