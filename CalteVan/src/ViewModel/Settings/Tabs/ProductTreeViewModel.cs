using Microsoft.Extensions.DependencyInjection;
using AlroRex.Factories;
using AlroRex.Repositories.Interfaces;
using AlroRex.Services.Interfaces;
using static PelbeFen.Enums;
using TordeNia;
using CalteVan.Services;
using CalteVan.ViewModel.ProductTree;
using CalteVan.ViewModel.Settings.Tabs.DataLoaders;
using CalteVan.View.Controls;
using CalteVan.Wrapper;
using System;
using System.Collections.Generic;
using System.Linq;
using System.Threading;
using System.Threading.Tasks;
using System.Windows.Input;

namespace CalteVan.ViewModel.Settings.Tabs
{
	/// <summary>
	/// Unified ViewModel for independent product tree management.
	/// Each product type gets its own instance with dedicated data loading and filter logic.
	/// </summary>
	public class ProductTreeViewModel : ViewModelBase
	{
		#region Properties

		private ProductGridBindingViewModel? _bindingViewModel;
		private bool _isVisible = false;
		private string? _description;
		private List<Vendor>? _vendors;

		private readonly IProductTreeDataLoader? _dataLoader;
		private readonly IIconCacheService? _iconCacheService;
		private readonly IViewPreferenceService? _viewPreferenceService;
		private readonly ILoggerFactory? _loggerFactory;

		/// <summary>
		/// Gets the product type this ViewModel manages.
		/// </summary>
		public ProductType ProductType { get; }

		/// <summary>
		/// Custom description text for this product type (displayed in empty state view).
		/// </summary>
		public string? Description
		{
			get => _description;
			set => SetProperty(ref _description, value);
		}

		/// <summary>
		/// Gets the advanced filter view model for this product type.
		/// Each ProductTreeViewModel has its own isolated filter instance.
		/// </summary>
		public AdvancedFilterPaneViewModel FilterViewModel { get; }

		private bool _isConfigured;
		private bool _allowMultipleConfigurations;
		private readonly EmptyStateViewModel _emptyState = new EmptyStateViewModel();

		/// <summary>
		/// Structured empty-state data (state, headline, bullets, action).
		/// </summary>
		public EmptyStateViewModel EmptyState => _emptyState;

		/// <summary>
		/// Gets or sets the refresh command executed when the tree view is refreshed.
		/// </summary>
		public ICommand? RefreshCommand { get; set; }

		/// <summary>
		/// Gets or sets the binding ViewModel for product grid display and filtering.
		/// </summary>
		public ProductGridBindingViewModel? BindingViewModel
		{
			get => _bindingViewModel;
			set
			{
				// Checked by reference first, so assigning the current instance again never
				// reaches the dispose below.
				if (ReferenceEquals(_bindingViewModel, value))
					return;

				var oldVm = _bindingViewModel;
				if (SetProperty(ref _bindingViewModel, value))
				{
					// The old tree is disposed only after the new one is stored. Assigning null,
					// as Clear does, disposes the current tree.
					oldVm?.Dispose();
				}
			}
		}

		/// <summary>
		/// Gets or sets whether this tab is visible to the user.
		/// Independent per product type.
		/// </summary>
		public bool IsVisible
		{
			get => _isVisible;
			set => SetProperty(ref _isVisible, value);
		}

		/// <summary>
		/// Gets whether this ViewModel has been initialized with data.
		/// </summary>
		public bool IsInitialized => BindingViewModel != null;

		/// <summary>
		/// Gets the count of selected products in this tree.
		/// </summary>
		public int SelectedCount => BindingViewModel?.SelectedCount ?? 0;

		/// <summary>
		/// Gets the total count of products in this tree.
		/// </summary>
		public int TotalCount => BindingViewModel?.TotalCount ?? 0;

		/// <summary>
		/// Gets or sets the vendor list for this product type.
		/// </summary>
		public List<Vendor>? Vendors
		{
			get => _vendors;
			set => SetProperty(ref _vendors, value);
		}

		/// <summary>
		/// Gets or sets whether this tab is visible (configured for the current tenant).
		/// </summary>
		public bool IsConfigured
		{
			get => _isConfigured;
			set => SetProperty(ref _isConfigured, value);
		}

		/// <summary>
		/// Gets whether this tree was built with multiple-configuration mode enabled.
		/// Read-only external accessor — the backing field is set inside
		/// InitializeBindingViewModelAsync.
		/// </summary>
		public bool BuiltWithMultipleConfigurations => _allowMultipleConfigurations;

		#endregion Properties

		#region Constructor

		/// <summary>
		/// Initializes a new instance of the ProductTreeViewModel.
		/// Creates an isolated AdvancedFilterPaneViewModel instance for this product type.
		/// </summary>
		/// <param name="productType">The product type this ViewModel manages.</param>
		/// <param name="title">The tab header title.</param>
		/// <param name="filterViewModel">The advanced filter view model instance for this product type.</param>
		/// <param name="dataLoader">Optional data loader for loading repository products. If null, skips repository loading.</param>
		public ProductTreeViewModel(ProductType productType, string title, string description, AdvancedFilterPaneViewModel filterViewModel, IProductTreeDataLoader? dataLoader = null,
			IIconCacheService? iconCacheService = null, IViewPreferenceService? viewPreferenceService = null, ILoggerFactory? loggerFactory = null) : base(null)
		{
			ProductType = productType;
			Title = title ?? string.Empty;
			Description = description ?? string.Empty;
			FilterViewModel = filterViewModel ?? throw new ArgumentNullException(nameof(filterViewModel));
			_dataLoader = dataLoader;
			_iconCacheService = iconCacheService;
			_viewPreferenceService = viewPreferenceService;
			_loggerFactory = loggerFactory;

			// Stays hidden until InitializeBindingViewModelAsync has built a tree.
			IsVisible = false;
		}

		#endregion Constructor

		#region Public Methods

		/// <summary>
		/// Initializes the binding ViewModel with vendor and product data.
		/// Moves heavy tree construction off the UI thread.
		/// </summary>
		/// <param name="vendors">The vendor data for this tree.</param>
		/// <param name="selectedProductIds">Pre-selected product IDs.</param>
		/// <param name="allowMultipleConfigurations">Whether to show all configurations or only the latest.</param>
		/// <param name="cancellationToken">Cancellation token to abort background work.</param>
		public async Task InitializeBindingViewModelAsync(
			List<Vendor> vendors,
			HashSet<Guid>? selectedProductIds,
			bool? allowMultipleConfigurations = null,
			CancellationToken cancellationToken = default)
		{
			if (vendors == null)
				throw new ArgumentNullException(nameof(vendors));

			// A null selection means nothing starts selected.
			selectedProductIds ??= new HashSet<Guid>();

			// Apply the per-call flag as the initial value.
			if (allowMultipleConfigurations.HasValue)
				_allowMultipleConfigurations = allowMultipleConfigurations.Value;

			cancellationToken.ThrowIfCancellationRequested();

			// Move expensive tree creation to background thread
			var bindingVm = await Task.Run(() =>
				new ProductGridBindingViewModel(vendors, selectedProductIds, FilterViewModel, _iconCacheService, _viewPreferenceService, _loggerFactory, _allowMultipleConfigurations),
				cancellationToken);

			// The token passed to Task.Run only stops the work from starting. A tree that finished
			// building after cancellation is disposed here, and the current BindingViewModel is
			// left in place.
			if (cancellationToken.IsCancellationRequested)
			{
				bindingVm.Dispose();
				cancellationToken.ThrowIfCancellationRequested();
			}

			// The setter disposes the previous tree. Icon loading is not awaited, so icons fill in
			// after the tab turns visible.
			BindingViewModel = bindingVm;
			BindingViewModel.StartLoadingIconsAsync();
			IsVisible = true;
		}

		/// <summary>
		/// Clears all data from this tree ViewModel.
		/// Used when switching tenants or resetting.
		/// </summary>
		public void Clear()
		{
			BindingViewModel = null;
			IsVisible = false;
		}

		/// <summary>
		/// Reloads the custom products tree from the repository so it picks up
		/// new entries (e.g. custom updates synced from a publishing tenant)
		/// without having to rebuild the whole tab or re-run the configuration
		/// dialog. Uses the existing FilterViewModel and IconCacheService so
		/// the filter panel stays wired to the same instance.
		/// </summary>
		/// <returns>True if the tree was reloaded successfully, false if the
		/// data loader is missing or the repository fetch returned no products.</returns>
		public async Task<bool> RefreshCustomProductsAsync()
		{
			if (_dataLoader == null)
				return false;

			// Only a failed load clears the tree. An empty repository still gives a non-null,
			// zero-count Vendors, which is rebuilt as an empty tree.
			if (!await LoadVendorsAsync() || Vendors == null)
			{
				Clear();
				return false;
			}

			// Selections are read from the old tree before it is replaced, so ticks survive the
			// reload. Products without an ObjectId cannot carry over, and a null tree yields an
			// empty set.
			var selectedIds = new HashSet<Guid>(
				BindingViewModel?.AllVendors.Vendors
					.SelectMany(v => v.Products)
					.Where(p => p.Selected == true && p.ObjectId != null)
					.Select(p => p.ObjectId!.Value)
				?? Enumerable.Empty<Guid>());

			await InitializeBindingViewModelAsync(Vendors, selectedIds);
			return true;
		}

		/// <summary>
		/// Loads product vendor data into this tree's Vendors property.
		/// </summary>
		/// <returns>True if loading was successful, false otherwise.</returns>
		public async Task<bool> LoadVendorsAsync()
		{
			var outcome = await ReloadVendorsAsync();
			// Empty counts as success here; only Failed returns false.
			return outcome != TreeLoadOutcome.Failed;
		}

		/// <summary>
		/// Reloads vendors and reports the outcome distinctly, so callers can tell
		/// a real "repository is empty for this product type" (safe to hide/wipe the
		/// tab) apart from an error or cancellation (must preserve the last good data).
		/// </summary>
		public async Task<TreeLoadOutcome> ReloadVendorsAsync()
		{
			// Without a loader nothing is fetched. The outcome reflects whatever Vendors already
			// holds.
			if (_dataLoader == null)
				return Vendors != null && Vendors.Count > 0 ? TreeLoadOutcome.Loaded : TreeLoadOutcome.Empty;

			try
			{
				IsLoading = true;

				var vendors = await _dataLoader.LoadVendorsAsync(ProductType, _cancellationToken);

				// A null result reports Failed and leaves Vendors untouched, as the exception
				// paths below do.
				if (vendors == null)
					return TreeLoadOutcome.Failed;

				Vendors = vendors;
				return vendors.Count > 0 ? TreeLoadOutcome.Loaded : TreeLoadOutcome.Empty;
			}
			catch (OperationCanceledException)
			{
				// Cancellation is handled the same as any other error: Vendors keeps the last
				// good list and Failed is returned.
				return TreeLoadOutcome.Failed;
			}
			catch
			{
				return TreeLoadOutcome.Failed;
			}
			finally
			{
				// Runs on every path, including the early Failed return, so the loading flag
				// cannot stick.
				IsLoading = false;
			}
		}

		/// <summary>
		/// Loads product vendor data using the provided repository.
		/// Handles both empty state display and error conditions.
		/// </summary>
		/// <param name="repository">The package repository to load data from.</param>
		/// <returns>True if loading was successful, false otherwise.</returns>
		[Obsolete("Use LoadVendorsAsync() with IProductTreeDataLoader instead")]
		public async Task<bool> LoadVendorsAsync(IPackageRepository repository)
		{
			if (repository == null)
				throw new ArgumentNullException(nameof(repository));

			try
			{
				IsLoading = true;

				var vendors = await repository.GetSupportedProducts(ProductType);

				// In this overload an empty list counts as success; only null or an exception
				// gives false.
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

		#endregion Public Methods

		#region IDisposable

		/// <summary>
		/// Disposes managed resources.
		/// </summary>
		protected override void Dispose(bool disposing)
		{
			if (disposing)
			{
				// Disposes directly rather than through the setter, so no change notification is
				// raised during disposal.
				BindingViewModel?.Dispose();
			}

			base.Dispose(disposing);
		}

		#endregion IDisposable
	}
}
