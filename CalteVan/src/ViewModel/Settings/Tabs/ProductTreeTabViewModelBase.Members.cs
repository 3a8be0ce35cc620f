using System.Linq;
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

        /// <summary>The window's load (and a tenant's): the trees, then whether the tab is configured to show them.</summary>
        public override async Task LoadAsync()
        {
            await LoadDataAsync().ConfigureAwait(true);
            await RefreshConfigurationStateAsync().ConfigureAwait(true);
        }

        /// <summary>Opens the options page of the tab's target (NavigateToOptionsCommand).</summary>
        protected abstract void OnNavigateToOptions();

        /// <summary>The tenant whose products the tab shows; null for the targets without tenants.</summary>
        public virtual Tenant SelectedTenant
        {
            get => _selectedTenant;
            set => SetProperty(ref _selectedTenant, value);
        }

        private bool _tenantManagerEnabled;

        /// <summary>Intune multitenancy is licensed: the tenants are managed on their own tab.</summary>
        public bool IsMSP => _tenantManagerEnabled;

        public bool TenantManagerEnabled => _tenantManagerEnabled;

        /// <summary>Without the tenant manager the tab keeps its own tenant drop-down.</summary>
        public bool ShowLegacyTenantSelector => !_tenantManagerEnabled && AvailableTenants != null;

        public string CurrentTenantName => SelectedTenant?.AuthenticationSettings?.FriendlyName ?? SelectedTenant?.Id.ToString() ?? string.Empty;

        /// <summary>Reads whether the licence allows Intune multitenancy.</summary>
        protected async Task RefreshTenantManagerEnabledAsync()
        {
            try
            {
                _tenantManagerEnabled = _featureManagerService != null
                    && await _featureManagerService.GetFeatureEnablement(PelbeFen.Enums.FeatureFlags.AllowIntuneMultitenancy).ConfigureAwait(true);
            }
            catch (System.Exception ex)
            {
                _uiLogger?.LogException("while reading the Intune multitenancy feature", ex);
                _tenantManagerEnabled = false;
            }

            RaisePropertyChanged(nameof(IsMSP));
            RaisePropertyChanged(nameof(TenantManagerEnabled));
            RaisePropertyChanged(nameof(ShowLegacyTenantSelector));
        }

        /// <summary>Whether any tenant in the settings has its authentication configured.</summary>
        protected bool HasValidIntuneConfiguration()
        {
            return _coreSettingsService.GetCoreSettings()?.IntuneTenants?.Any(t => t?.AuthenticationSettings?.IsProperlyConfigured() == true) == true;
        }

        /// <summary>A tenant added on this tab that the settings do not hold yet.</summary>
        protected bool IsTenantPending(System.Guid tenantId) => _pendingTenantIds.Contains(tenantId);

        /// <summary>Drops a tenant that was never saved from the tab.</summary>
        protected void RemoveSinglePendingTenant(Tenant tenant)
        {
            _pendingTenantIds.Remove(tenant.Id);
            AvailableTenants?.Remove(tenant);
            if (SelectedTenant?.Id == tenant.Id)
            {
                SelectedTenant = AvailableTenants?.FirstOrDefault();
            }

            RefreshAvailableTenantsDisplay();
        }

        /// <summary>Whether the settings' tenants (and the pending ones) differ from the tenants the tab lists.</summary>
        protected bool HasTenantListChanged()
        {
            var saved = (_coreSettingsService.GetCoreSettings()?.IntuneTenants ?? new System.Collections.Generic.List<Tenant>())
                .Where(t => t?.AuthenticationSettings != null).Select(t => t.Id);
            var expected = new System.Collections.Generic.HashSet<System.Guid>(saved.Concat(_pendingTenantIds));
            var listed = new System.Collections.Generic.HashSet<System.Guid>((AvailableTenants ?? new System.Collections.ObjectModel.ObservableCollection<Tenant>()).Select(t => t.Id));
            return !expected.SetEquals(listed);
        }

        protected void RefreshAvailableTenantsDisplay()
        {
            RaisePropertyChanged(nameof(AvailableTenants));
            RaisePropertyChanged(nameof(CurrentTenantName));
            RaisePropertyChanged(nameof(ShowLegacyTenantSelector));
            UpdateCommandStates(RemoveTenantCommand, EditTenantCommand);
        }

        /// <summary>Records the selected tenant as the one both Intune tabs open with.</summary>
        protected void SyncAndPersistSelectedTenant()
        {
            if (SelectedTenant != null && _viewPreferenceService != null)
            {
                _viewPreferenceService.LastSelectedIntuneTenantId = SelectedTenant.Id;
            }

            RaisePropertyChanged(nameof(CurrentTenantName));
        }

        /// <summary>Opens the selected tenant's options (Intune options dialog) and keeps the edited tenant.</summary>
        private void OnEditTenant()
        {
            if (SelectedTenant is null)
            {
                return;
            }

            OnNavigateToOptions();
        }

        /// <summary>Opens a web page (the portal's catalog pages, a configuration result's action link).</summary>
        protected void NavigateToUrl(string url)
        {
            if (string.IsNullOrWhiteSpace(url))
            {
                return;
            }

            try
            {
                System.Diagnostics.Process.Start(new System.Diagnostics.ProcessStartInfo(url) { UseShellExecute = true });
            }
            catch (System.Exception ex)
            {
                _uiLogger?.LogException("while opening " + url, ex);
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
