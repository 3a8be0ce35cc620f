using System;
using System.Collections.Generic;
using System.ComponentModel;
using System.Linq;
using System.Runtime.CompilerServices;
using System.Threading;
using System.Threading.Tasks;
using System.Windows.Input;
using AlroRex.Factories;
using AlroRex.Repositories.Interfaces;
using AlroRex.Services.Interfaces;
using static PelbeFen.Enums;
using TordeNia;
using TordeNia.Intune;
using CalteVan.Services;
using CalteVan.View.Controls;
using CalteVan.ViewModel.ProductTree;
using CalteVan.ViewModel.Settings.Tabs.DataLoaders;

namespace CalteVan.ViewModel.Settings.Tabs
{
    /// <summary>
    ///     Abstract base class for all ProductTree-based tab view models (Applications, OSD, Firmware, Patches Catalog,
    ///     Updates).
    ///     Encapsulates the shared "Scope" section inside the Settings > Automation tab:
    ///     - Ribbon with tenant selection (dynamically rebuilt from settings)
    ///     - Per-tenant publish toggles for the active product type
    ///     - Packaging Mode selection
    /// </summary>
    public abstract partial class ProductTreeTabViewModelBase : ViewModelBase
    {
    }

    /// <summary>
    /// IEqualityComparer that uses reference equality.
    /// Used where specific object instances must be tracked.
    /// </summary>
    internal sealed class ReferenceComparer<T> : IEqualityComparer<T>
        where T : class
    {
        public static readonly ReferenceComparer<T> Instance = new ReferenceComparer<T>();
        
        /// <summary>
        /// The private constructor makes Instance the only way to obtain this comparer.
        /// </summary>
        private ReferenceComparer() { }
        
        public bool Equals(T x, T y) => ReferenceEquals(x, y);
        
        /// <summary>
        /// RuntimeHelpers.GetHashCode ignores any overridden GetHashCode, which keeps hashing
        /// consistent with ReferenceEquals. Two value-equal objects therefore remain distinct keys.
        /// </summary>
        public int GetHashCode(T obj) => RuntimeHelpers.GetHashCode(obj);
    }

    /// <summary>
    ///     Display wrapper for Tenant that exposes computed properties (e.g., FriendlyName) for UI visualization
    /// </summary>
    public class TenantDisplayWrapper : INotifyPropertyChanged
    {
        public TenantDisplayWrapper(Tenant tenant)
        {
            Tenant = tenant;
        }

        public Tenant Tenant { get; }
        public Guid Id => Tenant.Id;
        /// <summary>
        /// A tenant without AuthenticationSettings or a friendly name displays an empty string
        /// rather than null.
        /// </summary>
        public string FriendlyName => Tenant.AuthenticationSettings?.FriendlyName ?? string.Empty;

        public event PropertyChangedEventHandler PropertyChanged;

        /// <summary>
        ///     Forces notification of FriendlyName change. Call this when the underlying FriendlyName has been updated.
        /// </summary>
        public void RefreshDisplay()
        {
            // Only FriendlyName is raised. Tenant is fixed at construction, and Id reads through
            // it.
            PropertyChanged?.Invoke(this, new PropertyChangedEventArgs(nameof(FriendlyName)));
        }
    }

    /// <summary>
    ///     Represents the outcome computed by an "Include All"/"Uninclude All" action that needs the view
    ///     to show a message dialog and clear its spinner. Using data instead of calling into the View from
    ///     the ViewModel keeps the MVVM boundary intact.
    /// </summary>
    public class CopyProductsOutcome
    {
        public CopyProductsOutcome(MessageDialogImage severity, string caption, string message)
        {
            Severity = severity;
            Caption = caption;
            Message = message;
        }

        public MessageDialogImage Severity { get; }
        public string Caption { get; }
        public string Message { get; }
    }

    /// <summary>
    ///     Base ViewModel for ProductTree controls across all tabs (Applications, Operating System Updates, Firmware,
    ///     Patches Catalog, Updates)
    /// </summary>
    public class ProductTreeViewModel : ViewModelBase
    {
        // Single binding model that wraps vendors/filtering
        private ProductGridBindingViewModel _bindingViewModel;

        // UI State
        private bool _isVisible;
        private string _description;
        private List<Vendor> _vendors;

        // Dependencies
        private readonly IProductTreeDataLoader _dataLoader;
        private readonly IIconCacheService _iconCacheService;
        private readonly IViewPreferenceService _viewPreferenceService;
        private readonly ILoggerFactory _loggerFactory;

        // Configuration state
        private bool _isConfigured;
        private bool _allowMultipleConfigurations; // Backing field for BuiltWithMultipleConfigurations

        // Empty-state overlay shown by the advanced-filter pane when filters drop the visible set to zero
        private readonly EmptyStateViewModel _emptyState = new EmptyStateViewModel();

        /// <summary>
        ///     Initializes a new instance of the ProductTreeViewModel class
        /// </summary>
        /// <param name="productType">The product type this tree represents</param>
        /// <param name="title">Tab title (e.g., "Applications", "Operating System Updates")</param>
        /// <param name="description">Tab description explaining what can be selected</param>
        /// <param name="filterViewModel">AdvancedFilterPaneViewModel for filtering logic</param>
        /// <param name="dataLoader">Data loader for fetching vendor products (optional for backwards compatibility)</param>
        /// <param name="iconCacheService">Service for loading product icons in background (optional)</param>
        /// <param name="viewPreferenceService">Service for caching grid/tree view preferences (optional)</param>
        /// <param name="loggerFactory">Logger factory used to construct managed filter-option wrappers (optional)</param>
        /// <exception cref="ArgumentNullException">Thrown when filterViewModel is null</exception>
        public ProductTreeViewModel(ProductType productType, string title, string description,
            AdvancedFilterPaneViewModel filterViewModel, IProductTreeDataLoader dataLoader = null,
            IIconCacheService iconCacheService = null, IViewPreferenceService viewPreferenceService = null,
            ILoggerFactory loggerFactory = null) : base(null)
        {
            ProductType = productType;
            Title = title ?? string.Empty;
            Description = description ?? string.Empty;
            // Only filterViewModel is required. Every other dependency may be null, and the
            // members that use them check for it.
            FilterViewModel = filterViewModel ?? throw new ArgumentNullException(nameof(filterViewModel));
            _dataLoader = dataLoader;
            _iconCacheService = iconCacheService;
            _viewPreferenceService = viewPreferenceService;
            _loggerFactory = loggerFactory;

            // Tree is initially empty - will be populated by caller
            IsVisible = false;
        }

        /// <summary>
        ///     Gets the product type this tree represents
        /// </summary>
        public ProductType ProductType { get; }

        /// <summary>
        ///     Gets the tab description
        /// </summary>
        public string Description
        {
            get => _description;
            set => SetProperty(ref _description, value);
        }

        /// <summary>
        ///     Gets the associated AdvancedFilterPaneViewModel for filtering functionality
        /// </summary>
        public AdvancedFilterPaneViewModel FilterViewModel { get; }

        /// <summary>
        ///     Gets or sets the binding view model containing filtered vendors/filtering logic
        /// </summary>
        public ProductGridBindingViewModel BindingViewModel
        {
            get => _bindingViewModel;
            set
            {
                // Returning early on the same instance ensures that reassigning the current
                // binding view model never disposes it.
                if (ReferenceEquals(_bindingViewModel, value)) return;
                // The old instance is captured before SetProperty overwrites the field. It is
                // disposed only after the new value has been published, so bindings move off it
                // before teardown. Assigning null, as Clear does, disposes the current tree.
                var previous = _bindingViewModel;
                if (SetProperty(ref _bindingViewModel, value))
                {
                    // Dispose the previous binding view model to prevent memory leaks
                    previous?.Dispose();
                }
            }
        }

        /// <summary>
        ///     Gets or sets whether the tree container is visible
        /// </summary>
        public bool IsVisible
        {
            get => _isVisible;
            set => SetProperty(ref _isVisible, value);
        }

        /// <summary>
        ///     Gets whether the tree has been initialized with data
        /// </summary>
        public bool IsInitialized => BindingViewModel != null;

        /// <summary>
        ///     Gets the count of selected products
        /// </summary>
        public int SelectedCount => BindingViewModel?.SelectedCount ?? 0;

        /// <summary>
        ///     Gets the total count of available products
        /// </summary>
        public int TotalCount => BindingViewModel?.TotalCount ?? 0;

        /// <summary>
        ///     Gets or sets the available vendors (before filtering)
        /// </summary>
        public List<Vendor> Vendors
        {
            get => _vendors;
            set => SetProperty(ref _vendors, value);
        }

        /// <summary>
        ///     Gets whether this product type has been configured/imported
        /// </summary>
        public bool IsConfigured
        {
            get => _isConfigured;
            set => SetProperty(ref _isConfigured, value);
        }

        /// <summary>
        ///     Gets the view model backing the empty-state overlay displayed by the advanced-filter pane
        ///     when the current filter yields no results.
        /// </summary>
        public EmptyStateViewModel EmptyState => _emptyState;

        /// <summary>
        ///     Gets or sets the toolbar-refresh command for this tab. Null until it is assigned.
        /// </summary>
        public ICommand RefreshCommand { get; set; }

        /// <summary>
        ///     Gets whether an application config may be built with multiple configurations
        ///     (single local package + more than one tenant deployment).
        /// </summary>
        public bool BuiltWithMultipleConfigurations => _allowMultipleConfigurations;

        /// <summary>
        ///     Initializes the binding view model with vendors and filter control
        /// </summary>
        /// <param name="vendors">The initial vendor collection</param>
        /// <param name="selectedProductIds">Pre-selected product IDs</param>
        /// <param name="allowMultipleConfigurations">Current AllowMultipleConfigurations value (null to keep current)</param>
        /// <param name="cancellationToken">Cancellation token</param>
        /// <exception cref="ArgumentNullException">Thrown when vendors is null</exception>
        /// <exception cref="OperationCanceledException">Thrown when initialization is cancelled</exception>
        public async Task InitializeBindingViewModelAsync(
            List<Vendor> vendors, 
            HashSet<Guid> selectedProductIds,
            bool? allowMultipleConfigurations = null,
            CancellationToken cancellationToken = default)
        {
            if (vendors == null) throw new ArgumentNullException(nameof(vendors));
            if (selectedProductIds == null) selectedProductIds = new HashSet<Guid>();

            if (allowMultipleConfigurations.HasValue)
            {
                // Null keeps the value from the previous call. It is stored before the background
                // construction so the new binding view model receives it.
                _allowMultipleConfigurations = allowMultipleConfigurations.Value;
            }

            // Checking before Task.Run avoids starting background construction that would only be
            // thrown away.
            cancellationToken.ThrowIfCancellationRequested();

            // Create binding view model on background thread to avoid UI blocking
            var newBindingViewModel = await Task.Run(() =>
            {
                return new ProductGridBindingViewModel(vendors, selectedProductIds, FilterViewModel, _iconCacheService, _viewPreferenceService, _loggerFactory, _allowMultipleConfigurations);
            }, cancellationToken);

            // Check for cancellation before updating UI
            if (cancellationToken.IsCancellationRequested)
            {
                // A view model built after cancellation is never assigned, so it is disposed here.
                // The tree already shown stays in place and is not affected.
                newBindingViewModel.Dispose();
                cancellationToken.ThrowIfCancellationRequested();
            }

            // There is no ConfigureAwait(false) on the await, so this resumes on the captured
            // context. In WPF that is the UI thread, so change notifications are raised there.
            BindingViewModel = newBindingViewModel;
            
            // Start loading icons in background after initialization completes
            BindingViewModel.StartLoadingIconsAsync();

            // Make the tree visible
            IsVisible = true;
        }

        /// <summary>
        ///     Clears the tree and hides it
        /// </summary>
        public void Clear()
        {
            BindingViewModel = null;
            IsVisible = false;
        }

        /// <summary>
        ///     Reloads the product list and rebuilds the tree, keeping the currently selected products.
        ///     When the load fails, the tree is cleared.
        /// </summary>
        /// <returns>True if the tree was rebuilt; false otherwise</returns>
        public async Task<bool> RefreshCustomProductsAsync()
        {
            // Without a data loader the tree is left as it is and is not cleared.
            if (_dataLoader == null)
            {
                // No data loader — nothing to reload
                return false;
            }

            var loaded = await LoadVendorsAsync();
            // An empty vendor list still counts as loaded and rebuilds an empty tree. Only a
            // failed load or null Vendors clears it.
            if (!loaded || Vendors == null)
            {
                // Clear disposes the current tree, so the existing selection is lost when a reload
                // fails.
                Clear();
                return false;
            }

            // Preserve currently-selected products by ObjectId
            HashSet<Guid> selectedProductIds;

            if (BindingViewModel != null)
            {
                // Selection is read from the current tree before InitializeBindingViewModelAsync
                // replaces it, because the setter disposes the old tree. Only Selected == true
                // counts. Products without an ObjectId cannot be matched and come back unselected.
                var allWrappers = BindingViewModel.AllVendors.Vendors.SelectMany(v => v.Products);
                selectedProductIds = new HashSet<Guid>(
                    allWrappers
                        .Where(p => p.Selected == true && p.ObjectId.HasValue)
                        .Select(p => p.ObjectId.Value));
            }
            else
            {
                selectedProductIds = new HashSet<Guid>();
            }

            // No cancellation token is passed, so once the load has succeeded the rebuild runs to
            // completion.
            await InitializeBindingViewModelAsync(Vendors, selectedProductIds);

            return true;
        }

        /// <summary>
        ///     Loads vendors from the data loader
        /// </summary>
        /// <returns>True unless the load failed</returns>
        /// <remarks>
        ///     Collapses the outcome of <see cref="ReloadVendorsAsync"/> to a boolean; an empty result counts as success.
        /// </remarks>
        public async Task<bool> LoadVendorsAsync()
        {
            var outcome = await ReloadVendorsAsync();
            // Both Loaded and EmptyResult map to true; only Failed maps to false.
            return outcome != TreeLoadOutcome.Failed;
        }

        /// <summary>
        ///     Outcome-aware load: returns <see cref="TreeLoadOutcome.Loaded"/> when the loader produced a
        ///     non-empty result, <see cref="TreeLoadOutcome.EmptyResult"/> when it produced an empty one, and
        ///     <see cref="TreeLoadOutcome.Failed"/> when it returned null, threw an exception or was cancelled.
        /// </summary>
        /// <remarks>
        ///     Sets <see cref="ViewModelBase.IsLoading"/> for the duration of the call; it is cleared in a
        ///     <c>finally</c> block.
        /// </remarks>
        public async Task<TreeLoadOutcome> ReloadVendorsAsync()
        {
            if (_dataLoader == null)
            {
                // Backwards compatibility: keep the vendors already assigned to this VM (test scenarios set
                // Vendors directly without a loader).
                return Vendors != null && Vendors.Count > 0 ? TreeLoadOutcome.Loaded : TreeLoadOutcome.EmptyResult;
            }

            try
            {
                IsLoading = true;
                var vendors = await _dataLoader.LoadVendorsAsync(ProductType, _cancellationToken);

                // LoadVendorsAsync returns null on any failure caught inside the loader/repository stack.
                if (vendors == null)
                {
                    return TreeLoadOutcome.Failed;
                }

                Vendors = vendors;
                // A loader result with 0 vendors gives EmptyResult with Vendors set to an empty
                // list, not null.
                return vendors.Count > 0 ? TreeLoadOutcome.Loaded : TreeLoadOutcome.EmptyResult;
            }
            catch (OperationCanceledException)
            {
                // A cancelled load is reported as a failure
                Vendors = null;
                return TreeLoadOutcome.Failed;
            }
            catch
            {
                // Any other exception is a genuine load failure (repository auth, network, etc.). The
                // parent VM decides whether to surface it via the overlay, an error dialog, or silence.
                Vendors = null;
                return TreeLoadOutcome.Failed;
            }
            finally
            {
                // IsLoading is reset on every path, including the early return for a null result
                // and both catch blocks.
                IsLoading = false;
            }
        }

        /// <summary>
        ///     Loads vendors from the repository (deprecated - use other LoadVendorsAsync with data loader)
        /// </summary>
        /// <param name="repository">The package repository</param>
        /// <returns>True if vendors loaded successfully, false otherwise</returns>
        /// <exception cref="ArgumentNullException">Thrown when repository is null</exception>
        [Obsolete("Use LoadVendorsAsync() with IProductTreeDataLoader instead")]
        public async Task<bool> LoadVendorsAsync(IPackageRepository repository)
        {
            if (repository == null) throw new ArgumentNullException(nameof(repository));

            try
            {
                IsLoading = true;
                var vendors = await repository.GetSupportedProducts(ProductType);

                // A null result returns false but keeps the previous Vendors. An exception sets
                // Vendors to null.
                if (vendors != null)
                {
                    Vendors = vendors;
                    return true;
                }

                return false;
            }
            catch
            {
                Vendors = null;
                return false;
            }
            finally
            {
                IsLoading = false;
            }
        }

        /// <summary>
        ///     Releases resources used by the ProductTreeViewModel
        /// </summary>
        protected override void Dispose(bool disposing)
        {
            if (disposing)
            {
                // Dispose the binding view model which holds the filtered vendor tree
                BindingViewModel?.Dispose();
            }

            base.Dispose(disposing);
        }
    }
}
