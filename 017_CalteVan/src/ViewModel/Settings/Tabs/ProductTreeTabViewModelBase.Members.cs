using velveren.Logger.Extensions;
using System.Threading.Tasks;
using TordeNia.Intune;

namespace CalteVan.ViewModel.Settings.Tabs
{
    /// <summary>
    /// The members every product tree tab overrides or uses through the base class: loading the
    /// tab's data, opening the tab's options and the selected tenant (Intune tabs add the side
    /// effects of a tenant change).
    /// </summary>
    public abstract partial class ProductTreeTabViewModelBase
    {
        /// <summary>
        /// Loads the tab's trees (catalog, custom, WinGet): each tree reads its vendors through its
        /// data loader and is initialized with the products the settings enable. A tree that fails
        /// to load keeps what it had; the others still load.
        /// </summary>
        public virtual async Task LoadDataAsync()
        {
            IsLoading = true;
            try
            {
                foreach (ProductTreeViewModel tree in System.Linq.Enumerable.ToList(ProductTreeViewModels))
                {
                    if (!await tree.LoadVendorsAsync().ConfigureAwait(true))
                    {
                        _uiLogger?.LogWarning($"The {tree.ProductType} tree of the {TabTitle} tab could not be loaded.");
                        continue;
                    }

                    await InitializeTreeByProductTypeAsync(tree.ProductType, tree.Vendors).ConfigureAwait(true);
                }

                IsInitialized = true;
            }
            finally
            {
                IsLoading = false;
            }
        }

        /// <summary>Opens the options page of the tab's target (NavigateToOptionsCommand).</summary>
        protected abstract void OnNavigateToOptions();

        /// <summary>The tenant whose products the tab shows; null for the targets without tenants.</summary>
        public virtual Tenant SelectedTenant
        {
            get => _selectedTenant;
            set
            {
                // The Intune tabs share the tenant last chosen on either of them.
                if (SetProperty(ref _selectedTenant, value) && value != null && _viewPreferenceService != null)
                {
                    _viewPreferenceService.LastSelectedIntuneTenantId = value.Id;
                }
            }
        }

        /// <summary>The tenants an Intune tab offers; null for the targets without tenants.</summary>
        public System.Collections.ObjectModel.ObservableCollection<Tenant> AvailableTenants
        {
            get => _availableTenants;
            set => SetProperty(ref _availableTenants, value);
        }

        /// <summary>Selects the tenant last chosen on any Intune tab, when this tab lists it.</summary>
        public void SyncToLastSelectedTenant()
        {
            System.Guid? lastTenantId = _viewPreferenceService?.LastSelectedIntuneTenantId;
            if (lastTenantId is null || AvailableTenants is null || SelectedTenant?.Id == lastTenantId)
            {
                return;
            }

            Tenant tenant = System.Linq.Enumerable.FirstOrDefault(AvailableTenants, t => t.Id == lastTenantId.Value);
            if (tenant != null)
            {
                SelectedTenant = tenant;
            }
        }
    }
}
