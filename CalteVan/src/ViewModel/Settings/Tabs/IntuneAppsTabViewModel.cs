using System;
using System.Collections.Generic;
using System.Collections.ObjectModel;
using System.Linq;
using System.Threading;
using System.Threading.Tasks;
using System.Windows.Input;
using AlroRex.ConfigApi.Client.Interfaces;
using AlroRex.Events;
using AlroRex.Factories;
using AlroRex.Factories.Interfaces;
using AlroRex.Repositories.Interfaces;
using AlroRex.Services.Interfaces;
using AlroRex.Settings;
using AlroRex.UI.Services;
using PelbeFen;
using static PelbeFen.Enums;
using TordeNia;
using TordeNia.Configuration;
using TordeNia.Intune;
using CalteVan.DI;
using CalteVan.Services;
using CalteVan.UIResources;
using CalteVan.View.Intune;
using CalteVan.ViewModel.ProductTree;
using CalteVan.ViewModel.Settings.Tabs.DataLoaders;
using CalteVan.Wrapper;
using velveren.Logger.Extensions;

namespace CalteVan.ViewModel.Settings.Tabs
{
    /// <summary>
    /// ViewModel for the Intune Apps tab in the settings view
    /// </summary>
    public class IntuneAppsTabViewModel : ProductTreeTabViewModelBase
    {
        #region Private Fields

        // Service references
        private readonly ILicenseService _licenseService;
        private readonly IProgressService _progressService;
        private readonly IProductSelectionsClient _productSelectionsClient;
        private readonly ICloudConnectionApiClient _cloudConnectionApiClient;
        private List<ManagedApp> _lastScanChangedApplications;

        #endregion

        #region Constructor

        /// <summary>
        /// Constructor for the IntuneAppsTabViewModel
        /// </summary>
        public IntuneAppsTabViewModel(
            IIntuneClient intuneService,
            ICoreSettingsService coreSettingsService,
            ISubFormFactory subFormFactory,
            IPackageRepository packageRepository,
            ILicenseService licenseService,
            IProgressService progressService,
            IProductTreeContextMenuFactory contextMenuFactory,
            IProductTreeContextMenuService contextMenuService,
            IFeatureManagerService featureManagerService,
            IEventAggregator eventAggregator,
            IValidationService validationService,
            IProductMatchingService productMatchingService,
            IProductCopyService productCopyService,
            IMessageDialogService messsageDialogService,
            IFactory<AdvancedFilterPaneViewModel> filterViewModelFactory,
            DataLoaderFactory dataLoaderFactory,
            IProductSelectionsClient productSelectionsClient,
            ICloudConnectionApiClient cloudConnectionApiClient,
            IIconCacheService iconCacheService = null,
            IViewPreferenceService viewPreferenceService = null,
            ILoggerFactory loggerFactory = null)
            : base(coreSettingsService, subFormFactory, packageRepository, contextMenuFactory, contextMenuService, featureManagerService,
                  eventAggregator, validationService, productMatchingService, productCopyService, messsageDialogService,
                  filterViewModelFactory, iconCacheService, viewPreferenceService, loggerFactory)
        {
            _licenseService = licenseService ?? throw new ArgumentNullException(nameof(licenseService));
            _progressService = progressService ?? throw new ArgumentNullException(nameof(progressService));
            _productSelectionsClient = productSelectionsClient ?? throw new ArgumentNullException(nameof(productSelectionsClient));
            _cloudConnectionApiClient = cloudConnectionApiClient ?? throw new ArgumentNullException(nameof(cloudConnectionApiClient));
            EventAggregator = eventAggregator;
            EventAggregator.Subscribe<ScanProductSelectionChangedEvent>(OnScanProductSelectionChanged);

            // The loaders receive a delegate and not an id, so each load reads whichever tenant is
            // selected at that moment.
            AddTree(ProductType.IntuneApp, "Intune Applications", "Select applications to publish to Intune",
                dataLoaderFactory.CreatePublicCatalogLoader(ProductType.IntuneApp, () => SelectedTenant?.Id));

            AddTree(ProductType.IntuneCustomApp, "Custom Intune Applications", "Your organization's custom applications",
                dataLoaderFactory.CreateCustomProductsLoader(ProductType.IntuneCustomApp, () => SelectedTenant?.Id));

            AddTree(ProductType.IntuneWinGetApp, "External Intune Applications", "Approved external applications",
                dataLoaderFactory.CreateWinGetProductsLoader(ProductType.IntuneWinGetApp, () => SelectedTenant?.Id));

            IntuneAppManagerCommand = new DelegateCommand(
                execute: OnIntuneAppManager,
                canExecute: () => !IsLoading && SelectedTenant != null);

            // Refresh command of the custom tree reloads custom products from the cloud portal
            var customTree = GetTree(ProductType.IntuneCustomApp);
            if (customTree != null)
            {
                // The custom tree's default refresh is replaced with a reload from the cloud
                // portal that shows progress.
                customTree.RefreshCommand = new DelegateCommand(
                    execute: async () => await RefreshCustomProductsAsync(),
                    canExecute: () => !IsLoading);
            }

            IsProductTreeVisible = false;

            AvailableTenants = new ObservableCollection<Tenant>();

            // The command states are re-evaluated only when loading finishes, because every
            // canExecute depends on IsLoading.
            PropertyChanged += (sender, args) =>
            {
                if (args.PropertyName == nameof(IsLoading) && !IsLoading)
                {
                    ((DelegateCommand)RefreshCommand).RaiseCanExecuteChanged();
                    ((DelegateCommand)IntuneAppManagerCommand).RaiseCanExecuteChanged();
                    ((DelegateCommand)CopyProductsCommand).RaiseCanExecuteChanged();

                    var tree = this.GetTree(ProductType.IntuneCustomApp);
                    if (tree?.RefreshCommand is DelegateCommand cmd)
                    {
                        cmd.RaiseCanExecuteChanged();
                    }
                }
            };

            EventAggregator.Subscribe<CloudConfigUpdatedEvent>(OnCloudConfigUpdated);
        }

        #endregion

        #region Abstract Property Implementations

        public override string TabTitle => "Intune Applications";
        public override string TabDescription => "Select applications to publish to Intune";
        public override string FeatureName => "Intune";
        public override bool IsPublishingEnabled
        {
            // With no tenant selected, publishing reads as disabled and the setter ignores writes.
            get => SelectedTenant?.EnableApplicationsPublishing ?? false;
            set
            {
                if (SelectedTenant != null && SelectedTenant.EnableApplicationsPublishing != value)
                {
                    SelectedTenant.EnableApplicationsPublishing = value;
                    RaisePropertyChanged(nameof(IsPublishingEnabled));
                    RaisePropertyChanged(nameof(IsProductTreeVisible));
                    RaisePropertyChanged(nameof(IsProductTreeEnabled));
                    // The related tree visibility properties are raised as well, because both
                    // depend on this flag.
                    PublishSettingsChanged(true);
                }
            }
        }

        public List<ManagedApp> LastScanChangedApplications
        {
            get => _lastScanChangedApplications;
            set
            {
                SetProperty(ref _lastScanChangedApplications, value);
            }
        }

        #endregion

        #region Tree-Based Architecture

        /// <summary>
        /// Product types supported by this ViewModel
        /// </summary>
        protected override ProductType[] SupportedProductTypes =>
            [ProductType.IntuneApp, ProductType.IntuneCustomApp, ProductType.IntuneWinGetApp];

        /// <summary>
        /// Custom tree accessor for Intune Apps tab
        /// </summary>
        public override ProductTreeViewModel CustomTree => GetTree(ProductType.IntuneCustomApp);

        /// <summary>
        /// WinGet tree accessor for External Intune Apps
        /// </summary>
        public override ProductTreeViewModel WinGetTree => GetTree(ProductType.IntuneWinGetApp);

        /// <summary>
        /// Target type for this ViewModel - Intune Apps use IntuneApp
        /// </summary>
        protected override SupportedProductTarget SupportedProductTarget =>
            SupportedProductTarget.IntuneApps;

        /// <summary>
        /// Uses Program Data directory for trigger logging (shared across all users)
        /// </summary>
        protected override bool UseProgramDataForLogging => true;

        /// <summary>
        /// Scan tab target for failed application scan progress tracking
        /// </summary>
        protected override ScanTabTarget? ScanTabTarget => PelbeFen.Enums.ScanTabTarget.IntuneApps;

        /// <summary>
        /// Navigates directly to Intune settings for options
        /// </summary>
        protected override void OnNavigateToOptions()
        {
            try
            {
                this.EventAggregator.Publish(new NavigateToSettingsTabEvent(
                    NavigateToSettingsTabEvent.TargetTab.IntuneAppsOptions,
                    "Configure Intune application settings"));
            }
            catch (Exception ex)
            {
                _uiLogger?.LogException("navigating to Intune Apps options", ex);
            }
        }

        #endregion

        #region Configuration Checking

        /// <summary>
        /// Determines if this ViewModel is properly configured for Intune modules
        /// </summary>
        /// <returns>True if properly configured, false otherwise</returns>
        protected override async Task<ConfigurationResult> CheckConfigurationAsync()
        {
            try
            {
                var isEnabled = await _featureManagerService.GetFeatureEnablement(FeatureFlags.AllowIntunePublishing);
                if (!isEnabled)
                {
                    return ConfigurationResult.LicenseRestricted(
                        "Your current license does not include Intune application publishing capabilities.",
                        "https://vendor.example/pricing");
                }

                // A missing tenant and a tenant with no authentication settings both report as not
                // configured.
                if (_selectedTenant?.AuthenticationSettings == null)
                {
                    return ConfigurationResult.ServiceNotConfigured(
                        "No Intune tenant is selected. Please select and configure an Intune tenant in the settings.",
                        ConfigurationTarget.IntuneApps);
                }

                var isValidTenant = _selectedTenant.AuthenticationSettings.IsProperlyConfigured();
                if (!isValidTenant)
                {
                    return ConfigurationResult.ServiceNotConfigured(
                        "The selected Intune tenant is not properly configured. Please check your authentication settings.",
                        ConfigurationTarget.IntuneApps);
                }

                return ConfigurationResult.Success();
            }
            catch (Exception ex)
            {
                _uiLogger?.LogException("while checking Intune Apps configuration", ex);
                return ConfigurationResult.Error("An error occurred while checking Intune Apps configuration.");
            }
        }

        /// <summary>
        /// Override to reload data when configuration becomes valid after settings save.
        /// 
        /// This method serves two purposes:
        /// 1. Detects when the tenant list has changed (new tenant added, removed, etc.) and reloads
        /// 2. When IsConfigured transitions from false to true, reloads data to show vendors
        ///    that couldn't be loaded earlier because no tenant was configured
        /// </summary>
        protected override async Task RefreshConfigurationStateAsync()
        {
            // Check if the tenant list has changed (new tenant added, removed, etc.)
            // If so, reload data to synchronize with current settings
            if (IsInitialized && HasTenantListChanged())
            {
                await LoadDataAsync();
            }

            // Configuration state is captured around the base refresh so that only a false-to-true
            // transition triggers a tenant reload.
            var wasConfigured = IsConfigured;

            await base.RefreshConfigurationStateAsync();

            var isNowConfigured = IsConfigured;

            // If we just became configured, ensure we load the tenant data
            if (!wasConfigured && isNowConfigured && SelectedTenant != null)
            {
                _uiLogger?.LogInformation($"[TenantOp:Apps] {TabTitle} became configured - triggering data load for tenant {SelectedTenant.AuthenticationSettings?.FriendlyName}");

                // Any in-flight tenant operation is cancelled first, so only the newest one
                // applies results. Cancellation surfaces here as OperationCanceledException and is
                // only logged.
                var ct = this.CancelPendingTenantOperation();
                try
                {
                    await OnTenantSelectionChangedAsync(ct);
                }
                catch (OperationCanceledException)
                {
                    // A newer operation superseded this one.
                    _uiLogger?.LogInformation("[TenantOp:Apps] OnTenantSelectionChangedAsync was cancelled during RefreshConfigurationStateAsync");
                }
            }
        }

        #endregion

        #region Tenant Selection

        /// <summary>
        /// Currently selected tenant
        /// </summary>
        public override Tenant SelectedTenant
        {
            get => _selectedTenant;
            set
            {
                // Side effects run only when the value actually changes. Setting the same tenant
                // again does not reload, persist or publish.
                if (SetProperty(ref _selectedTenant, value))
                {
                    // The selection is persisted before the reload is started, so the stored
                    // tenant always matches the one being loaded.
                    SyncAndPersistSelectedTenant();
                    OnTenantSelectionChanged();

                    this.EventAggregator.Publish(new ActiveTenantChangedEvent
                    {
                        TenantId = _selectedTenant?.Id
                    });

                    // Raise property changed for dependent properties
                    RaisePropertyChanged(nameof(CurrentTenantName));
                    RaisePropertyChanged(nameof(IsPublishingEnabled));
                    RaisePropertyChanged(nameof(IsProductTreeEnabled));

                    // Update filter environment when tenant changes (only affects custom products tree)
                    if (CustomTree?.FilterViewModel != null)
                    {
                        // A null tenant sets the environment filter to null.
                        CustomTree.FilterViewModel.EnvironmentId = _selectedTenant?.Id.ToString();
                    }

                    // Update command states
                    ((DelegateCommand)RefreshCommand).RaiseCanExecuteChanged();
                    ((DelegateCommand)IntuneAppManagerCommand).RaiseCanExecuteChanged();
                    ((DelegateCommand)CopyProductsCommand).RaiseCanExecuteChanged();
                    ((DelegateCommand)RemoveTenantCommand).RaiseCanExecuteChanged();
                    ((DelegateCommand)EditTenantCommand).RaiseCanExecuteChanged();
                }
            }
        }

        #endregion

        #region Commands and Public Methods

        /// <summary>
        /// Command to open Intune App Manager
        /// </summary>
        public ICommand IntuneAppManagerCommand { get; }

        /// <summary>
        /// Sets settings from provided CoreSettings for applications
        /// </summary>
        public override void SetSettings(CoreSettings settings)
        {
            if (settings == null || settings.IntuneTenants == null)
            {
                _uiLogger?.LogWarning("SetSettings called with null settings or IntuneTenants");
                return;
            }

            // Make sure we have a tenant selected
            if (SelectedTenant == null)
            {
                _uiLogger?.LogWarning("SetSettings called with no selected tenant");
                return;
            }

            // Find matching tenant in settings
            var matchTenant = settings.IntuneTenants.FirstOrDefault(t => t.Id == SelectedTenant.Id);
            if (matchTenant == null)
            {
                _uiLogger?.LogWarning($"Could not find matching tenant in settings for ID {SelectedTenant.Id}");
                return;
            }

            if (this.Vendors == null || !this.Vendors.Any())
            {
                _uiLogger?.LogDebug($"No vendors loaded for tenant {SelectedTenant.AuthenticationSettings?.FriendlyName ?? SelectedTenant.Id.ToString()}");
                return;
            }

            // Ensure PublicTree.BindingViewModel exists before trying to access it
            if (PublicTree?.BindingViewModel == null)
            {
                _uiLogger?.LogWarning($"PublicTree not initialized for tenant {SelectedTenant.AuthenticationSettings?.FriendlyName ?? SelectedTenant.Id.ToString()}");
                return;
            }

            try
            {
                // Sync overlay → Product objects before reading IsRightClickOptionEnabled
                FlushOverlayToProducts();

                RebuildRcoDict(
                    matchTenant.DefaultRightClickOptionsForIntuneApps,
                    PrimaryProductType,
                    GetTenantId(),
                    Vendors);
                // Apply selection state from the loaded vendors/products to the tenant's applications
                var updatedSearchPatterns = new List<SearchPattern>();
                foreach (var vendor in this.Vendors)
                {
                    foreach (var product in vendor.Products)
                    {
                        // Log AdditionalConfigurations state for tray-primary debugging
                        if (product.AdditionalConfigurations?.Count > 0)
                        {
                            _uiLogger?.LogDebug(string.Format("IntuneAppsTabViewModel.SetSettings: product='{0}' ({1:D}) has {2} configuration(s): ", product.Name, product.ProductId, product.AdditionalConfigurations.Count) +
                                string.Join(", ", product.AdditionalConfigurations.Select(c =>
                                    string.Format("[configId={0:D} Name='{1}' Enabled={2} RCO.CustomName='{3}']", c.ConfigId, c.Name, c.Enabled, c.RightClickOptions?.CustomName))));
                        }

                        // Create selected product search patterns
                        if (product.Enabled || product.RightClickOptions.ExcludedFromAutoEnroll)
                        {
                            try
                            {
                                var searchPattern = SearchPattern.FromIntuneProduct(product, vendor, matchTenant);
                                updatedSearchPatterns.Add(searchPattern);
                            }
                            catch (Exception ex)
                            {
                                _uiLogger?.LogError($"creating SearchPattern for product {product.Name}: {ex.Message}");
                            }
                        }

                        // Also create one SearchPattern per configuration (config tray)
                        // so each config carries its own Wave, ExcludedFromAutoEnroll and RightClickOptions.CustomName
                        // values. Without this, only the parent product's values would be persisted.
                        if (product.AdditionalConfigurations != null)
                        {
                            foreach (var config in product.AdditionalConfigurations)
                            {
                                try
                                {
                                    var searchPattern = SearchPattern.FromIntuneProduct(product, vendor, matchTenant, config);
                                    updatedSearchPatterns.Add(searchPattern);
                                }
                                catch (Exception ex)
                                {
                                    _uiLogger?.LogError($"creating SearchPattern for configuration '{config.Name}' of product {product.Name}: {ex.Message}");
                                }
                            }
                        }
                    }
                }

                // The stored list is replaced only when the base check does not ask to keep it.
                // Otherwise the previous enabled apps stay untouched in both the settings tenant
                // and SelectedTenant, so a partially loaded tree cannot wipe out saved selections.
                if (!ShouldPreserveAgainstSilentShrink(
                    PrimaryProductType,
                    matchTenant.EnabledApplications.Select(p => p.ProductId),
                    updatedSearchPatterns.Select(p => p.ProductId),
                    $"Intune enabled apps for tenant {SelectedTenant.AuthenticationSettings?.FriendlyName ?? SelectedTenant.Id.ToString()}"))
                {
                    matchTenant.EnabledApplications.Clear();
                    foreach (var searchPattern in updatedSearchPatterns)
                    {
                        matchTenant.EnabledApplications.Add(searchPattern);
                    }

                    // Also update the SelectedTenant property
                    SelectedTenant.EnabledApplications.Clear();
                    foreach (var searchPattern in updatedSearchPatterns)
                    {
                        SelectedTenant.EnabledApplications.Add(searchPattern);
                    }

                    _uiLogger?.LogDebug($"Synced {matchTenant.EnabledApplications.Count} enabled apps for tenant {SelectedTenant.AuthenticationSettings?.FriendlyName ?? SelectedTenant.Id.ToString()}");
                }

                // Save custom individual products from CustomTree
                SaveCustomProducts(matchTenant);

                // Save external Intune applications from WinGetTree
                SaveWinGetProducts(matchTenant);

                // The overlay is cleared only after all three trees have been saved. An exception
                // earlier on leaves it in place.
                _rcoOverlay.Clear();
            }
            catch (Exception ex)
            {
                _uiLogger?.LogException($"syncing settings for tenant {SelectedTenant.Id}", ex);
            }
        }

        /// <summary>
        /// Saves individual custom products from CustomTree to the tenant's Intune apps list
        /// </summary>
        /// <param name="settingsTenant">Tenant settings object to save to</param>
        private void SaveCustomProducts(Tenant settingsTenant)
        {
            try
            {
                // Get custom products from CustomTree (if it exists and is loaded). A tree that is
                // not loaded yet leaves the saved custom products and their defaults as they were.
                if (CustomTree?.BindingViewModel == null)
                {
                    _uiLogger?.LogDebug("CustomTree is null or not loaded, saved custom products are kept");
                    return;
                }

                // Clear existing custom products to ensure we have an up-to-date list
                settingsTenant.EnabledCustomApplications.Clear();

                // Get custom vendors and products from CustomTree
                var allVendors = CustomTree.BindingViewModel.AllVendors?.Vendors;
                if (allVendors == null || !allVendors.Any())
                {
                    _uiLogger?.LogDebug("No custom vendors loaded, no custom products to save");
                    settingsTenant.DefaultRightClickOptionsForCustomIntuneApps.Clear();
                    return;
                }

                RebuildRcoDict(
                    settingsTenant.DefaultRightClickOptionsForCustomIntuneApps,
                    PelbeFen.Enums.ProductType.IntuneCustomApp,
                    GetTenantId(),
                    allVendors.Select(v => v.Model));

                var updatedCustomPatterns = new List<SearchPattern>();
                foreach (var vendorWrapper in allVendors)
                {
                    var vendor = vendorWrapper.Model;

                    foreach (var productWrapper in vendorWrapper.Products)
                    {
                        var product = productWrapper.Model;

                        if (product.Enabled || product.RightClickOptions.ExcludedFromAutoEnroll)
                        {
                            try
                            {
                                var searchPattern = SearchPattern.FromIntuneProduct(product, vendor, settingsTenant);
                                updatedCustomPatterns.Add(searchPattern);
                            }
                            catch (Exception ex)
                            {
                                _uiLogger?.LogError($"Error creating SearchPattern for custom product {product.Name}: {ex.Message}");
                            }
                        }

                        if (product.AdditionalConfigurations != null)
                        {
                            foreach (var config in product.AdditionalConfigurations)
                            {
                                try
                                {
                                    var searchPattern = SearchPattern.FromIntuneProduct(product, vendor, settingsTenant, config);
                                    updatedCustomPatterns.Add(searchPattern);
                                }
                                catch (Exception ex)
                                {
                                    _uiLogger?.LogError($"Error creating SearchPattern for configuration '{config.Name}' of custom product {product.Name}: {ex.Message}");
                                }
                            }
                        }
                    }
                }

                // Add custom products to settings tenant
                foreach (var nestedSearchPattern in updatedCustomPatterns)
                {
                    settingsTenant.EnabledCustomApplications.Add(nestedSearchPattern);
                }

                // Also update the UI tenant object
                SelectedTenant.EnabledCustomApplications.Clear();
                foreach (var nestedSearchPattern in updatedCustomPatterns)
                {
                    SelectedTenant.EnabledCustomApplications.Add(nestedSearchPattern);
                }

                _uiLogger?.LogInformation($"Saved {updatedCustomPatterns.Count} custom products for tenant {SelectedTenant.AuthenticationSettings?.FriendlyName ?? SelectedTenant.Id.ToString()}");
            }
            catch (Exception ex)
            {
                _uiLogger?.LogException("saving custom products", ex);
            }
        }

        /// <summary>
        /// Saves external Intune applications from WinGetTree to the tenant's settings
        /// </summary>
        /// <param name="settingsTenant">Tenant settings object to save to</param>
        private void SaveWinGetProducts(Tenant settingsTenant)
        {
            try
            {
                // Get WinGet products from WinGetTree (if it exists and is loaded)
                if (WinGetTree?.BindingViewModel == null)
                {
                    _uiLogger?.LogDebug("WinGetTree is null or not loaded, saved WinGet products are kept");
                    // Unlike the empty-vendors branch below, this branch leaves the saved WinGet
                    // products and right-click option defaults as they were.
                    return;
                }

                // Clear existing WinGet products to ensure we have an up-to-date list
                settingsTenant.EnabledWinGetApplications.Clear();

                // Get WinGet vendors and products from WinGetTree
                var allVendors = WinGetTree.BindingViewModel.AllVendors?.Vendors;
                if (allVendors == null || !allVendors.Any())
                {
                    _uiLogger?.LogDebug("No WinGet vendors loaded, no WinGet products to save");
                    settingsTenant.DefaultRightClickOptionsForWinGetIntuneApps.Clear();
                    return;
                }

                RebuildRcoDict(
                    settingsTenant.DefaultRightClickOptionsForWinGetIntuneApps,
                    PelbeFen.Enums.ProductType.IntuneWinGetApp,
                    GetTenantId(),
                    allVendors.Select(v => v.Model));

                // Add selected WinGet products as search patterns
                var updatedWinGetPatterns = new List<SearchPattern>();
                foreach (var vendorWrapper in allVendors)
                {
                    var vendor = vendorWrapper.Model;

                    foreach (var productWrapper in vendorWrapper.Products)
                    {
                        var product = productWrapper.Model;

                        // Only save products that are enabled/selected for Intune publishing
                        if (product.Enabled || product.RightClickOptions.ExcludedFromAutoEnroll)
                        {
                            try
                            {
                                var searchPattern = SearchPattern.FromIntuneProduct(product, vendor, settingsTenant);
                                updatedWinGetPatterns.Add(searchPattern);
                            }
                            catch (Exception ex)
                            {
                                _uiLogger?.LogError($"Error creating SearchPattern for WinGet product {product.Name}: {ex.Message}");
                            }
                        }
                    }
                }

                // Add WinGet products to settings tenant
                foreach (var searchPattern in updatedWinGetPatterns)
                {
                    settingsTenant.EnabledWinGetApplications.Add(searchPattern);
                }

                // Also update the UI tenant object
                SelectedTenant.EnabledWinGetApplications.Clear();
                foreach (var searchPattern in updatedWinGetPatterns)
                {
                    SelectedTenant.EnabledWinGetApplications.Add(searchPattern);
                }

                _uiLogger?.LogInformation($"Saved {updatedWinGetPatterns.Count} WinGet products for tenant {SelectedTenant.AuthenticationSettings?.FriendlyName ?? SelectedTenant.Id.ToString()}");
            }
            catch (Exception ex)
            {
                _uiLogger?.LogException("saving WinGet products", ex);
            }
        }

        public override bool RefreshCanExecute()
        {
            return !IsLoading && SelectedTenant != null;
        }

        /// <summary>
        /// Updates the selected product count based on the selected tenant
        /// </summary>
        protected override void UpdateSelectedCount()
        {
            if (PublicTree?.BindingViewModel != null)
            {
                SelectedCount = PublicTree.BindingViewModel.SelectedCount;
            }
            else if (SelectedTenant != null)
            {
                // When the public tree is not bound, the count comes from the stored patterns and
                // leaves out excluded-from-auto-enroll entries.
                SelectedCount = SelectedTenant.EnabledApplications.Count(app => !app.ExcludedFromAutoEnroll);
            }
        }

        /// <summary>
        /// Gets the tenant ID
        /// </summary>
        protected override Guid? GetTenantId() => SelectedTenant?.Id;

        /// <summary>
        /// Gets the search patterns from the tenant
        /// </summary>
        protected override List<SearchPattern> GetSearchPatterns() =>
            SelectedTenant?.EnabledApplications ?? new List<SearchPattern>();

        /// <summary>
        /// Gets the current tenant object for search pattern creation
        /// </summary>
        protected override Tenant GetCurrentTenant() => SelectedTenant;

        /// <summary>
        /// Checks if Intune multitenancy is enabled
        /// </summary>
        protected override bool IsMultitenantEnabled()
        {
            try
            {
                // The flag is read synchronously by blocking on the task, because the base
                // override is synchronous. Any failure means single-tenant.
                return _featureManagerService.GetFeatureEnablement(FeatureFlags.AllowIntuneMultitenancy).GetAwaiter().GetResult();
            }
            catch (Exception ex)
            {
                _uiLogger?.LogException("while reading the Intune multitenancy feature flag, defaulting to single tenant", ex);
                return false;
            }
        }

        /// <summary>
        /// Handles filter changes for Intune Apps tab
        /// </summary>
        protected override void AdvancedFilter_FilterChanged(
            object sender,
            FilterChangedEventArgs e)
        {
            var publicTree = this.PublicTree;
            var customTree = this.CustomTree;

            if (sender == publicTree?.FilterViewModel)
            {
                RefreshTreeForFilterChange(publicTree, e);
            }
            else if (sender == customTree?.FilterViewModel)
            {
                RefreshTreeForFilterChange(customTree, e);
            }
            else if (sender == WinGetTree?.FilterViewModel)
            {
                RefreshTreeForFilterChange(WinGetTree, e);
            }
        }

        /// <summary>
        /// Navigates to the appropriate settings tab based on configuration state
        /// </summary>
        protected override void OnConfigureConnection()
        {
            try
            {
                var isConfigured = IsConfigured;
                var navigationTarget = GetNavigationTarget(isConfigured);
                var context = navigationTarget == NavigateToSettingsTabEvent.TargetTab.IntuneApps
                    ? "Configure Intune tenant authentication"
                    : "Configure Cloud connection for custom products";

                _uiLogger?.LogInformation($"Intune Apps tab: Navigating to {navigationTarget} settings - {context}");

                this.EventAggregator.Publish(new NavigateToSettingsTabEvent(navigationTarget, context));
            }
            catch (Exception ex)
            {
                _uiLogger?.LogException("while navigating to settings", ex);
            }
        }

        #endregion

        #region Data Loading

        /// <summary>
        /// Load data for the tab
        /// </summary>
        public override async Task LoadDataAsync()
        {
            // Guard: enforce UI-thread invocation by re-dispatching the whole load
            // to the dispatcher and awaiting its completion.
            if (_uiDispatcher != null && !_uiDispatcher.CheckAccess())
            {
                _uiLogger?.LogDebug("Intune Apps tab: LoadDataAsync invoked off the UI thread - marshalling to the dispatcher");
                // The whole method is re-run on the dispatcher and the inner Task is unwrapped, so
                // callers wait for the full load and not just for the dispatch. The early return
                // stops the body from running a second time off the UI thread.
                await _uiDispatcher
                    .InvokeAsync<Task>(LoadDataAsync)
                    .Task.Unwrap()
                    .ConfigureAwait(false);
                return;
            }

            try
            {
                var settings = _coreSettingsService.GetCoreSettings();
                if (settings == null || settings.IntuneTenants == null)
                {
                    _uiLogger?.LogWarning("CoreSettings or IntuneTenants collection is null");
                    MessageDialogService.Show(
                        "No Intune tenants are configured. Please configure an Intune tenant in the settings.",
                        "No Tenants Available");
                    return;
                }

                _uiLogger?.LogInformation($"IntuneTenants count from settings: {settings.IntuneTenants.Count}");

                // Store the currently selected tenant ID before refresh
                var currentTenantId = this.SelectedTenant?.Id;
                _uiLogger?.LogDebug($"Current tenant before refresh: {this.SelectedTenant?.AuthenticationSettings?.FriendlyName ?? "null"} (Id: {currentTenantId})");

                // Preserve pending tenants (added but not yet saved) ONLY — a saved tenant
                // absent from settings was deleted and must NOT be resurrected.
                var pendingTenants = AvailableTenants
                    .Where(t => IsTenantPending(t.Id))
                    .ToList();

                AvailableTenants.Clear();

                // Tenants without authentication settings are dropped. Pending tenants are skipped
                // here and re-added afterwards from the in-memory copies, so unsaved edits to them
                // are not overwritten by settings.
                var validTenants = settings.IntuneTenants.Where(t => t != null && t.AuthenticationSettings != null && !IsTenantPending(t.Id)).ToList();
                
                // No configured or pending tenants: inform the user and leave the list empty
                if (!validTenants.Any() && !pendingTenants.Any())
                {
                    _uiLogger?.LogWarning("No valid Intune tenants found in settings");
                    MessageDialogService.Show(
                        "No Intune tenants are configured. Please configure an Intune tenant in the settings.",
                        "No Tenants Available");
                    return;
                }

                foreach (var tenant in validTenants)
                {
                    _uiLogger?.LogDebug($"Processing tenant - Id: {tenant.Id}, " +
                        $"FriendlyName before infer: '{tenant.AuthenticationSettings?.FriendlyName ?? "(null)"}', " +
                        $"Authority: '{tenant.AuthenticationSettings?.Authority ?? "(null)"}'");
                    
                    if (tenant.AuthenticationSettings != null)
                    {
                        tenant.AuthenticationSettings.InferFriendlyName();
                        _uiLogger?.LogDebug($"Tenant FriendlyName after infer: '{tenant.AuthenticationSettings.FriendlyName}'");
                    }
                    
                    this.AvailableTenants.Add(tenant);
                }

                // Re-add pending tenants that aren't yet in settings
                foreach (var pending in pendingTenants)
                {
                    if (!this.AvailableTenants.Any(t => t.Id == pending.Id))
                    {
                        pending.AuthenticationSettings?.InferFriendlyName();
                        this.AvailableTenants.Add(pending);
                    }
                }

                _uiLogger?.LogInformation($"Loaded {this.AvailableTenants.Count} Intune tenant(s)");
                // IsInitialized is set before SelectedTenant is assigned, so the assignment below
                // starts the async tenant load.
                this.IsInitialized = true;

                // Try to restore the previously selected tenant, or select the first one
                Tenant selectedTenant = null;

                // Priority 1: Restore the currently selected tenant (from memory)
                // Priority 2: Restore the last persisted tenant (after restart)
                var preferredTenantId = currentTenantId ?? _viewPreferenceService?.LastSelectedIntuneTenantId;
                
                if (preferredTenantId.HasValue)
                {
                    selectedTenant = this.AvailableTenants.FirstOrDefault(t => t.Id == preferredTenantId.Value);
                    if (selectedTenant != null)
                    {
                        _uiLogger?.LogInformation($"Restoring selected tenant: {selectedTenant.AuthenticationSettings?.FriendlyName ?? "Unknown"} (Id: {selectedTenant.Id})");
                    }
                    else
                    {
                        _uiLogger?.LogWarning($"Previously selected tenant (Id: {preferredTenantId.Value}) no longer exists, selecting first tenant");
                    }
                }

                // Fall back to first tenant if no previous selection or previously selected was removed
                if (selectedTenant == null)
                {
                    // First() cannot throw here, because the early return above guarantees that at
                    // least one valid or pending tenant was added.
                    selectedTenant = this.AvailableTenants.First();
                    _uiLogger?.LogInformation($"Selected first tenant: {selectedTenant.AuthenticationSettings?.FriendlyName ?? "Unknown"} (Id: {selectedTenant.Id})");
                }

                // Assignment triggers SyncAndPersistSelectedTenant(); the selection
                // is loaded, bound and persisted in lockstep.
                this.SelectedTenant = selectedTenant;
            }
            catch (Exception ex)
            {
                _uiLogger?.LogException("while loading Intune Apps tab data", ex);
                MessageDialogService.ShowError($"An error occurred while loading Intune Apps tab: {ex.Message}", "Load Error");
            }
        }

        /// <summary>
        /// Refreshes data for the Intune Apps tab
        /// </summary>
        /// <returns>Task associated with the async operation</returns>
        public override async Task RefreshAsync()
        {
            var tenantName = SelectedTenant?.AuthenticationSettings?.FriendlyName ?? "Unknown";
            
            // Determine which tree to refresh based on active filter or selected tree
            var currentTree = GetCurrentTree();
            // The tree in view decides the refresh. The WinGet and custom trees go through the
            // custom-products refresh, and anything else goes through the full public-catalog
            // refresh.
            if (currentTree == WinGetTree)
            {
                await PerformCustomProductsRefreshAsync(ProductType.IntuneWinGetApp, $"Intune Apps tab - External apps for tenant {tenantName}");
                return;
            }

            if (currentTree == CustomTree)
            {
                await PerformCustomProductsRefreshAsync(ProductType.IntuneCustomApp, $"Intune Apps tab - Custom Products for tenant {tenantName}");
                return;
            }
            
            // Default: refresh Public Catalog
            var enabledApplications = SelectedTenant?.EnabledApplications ?? new List<SearchPattern>();
            
            await PerformFullRefreshAsync(
                _productMatchingService,
                enabledApplications,
                () => InitializeTreeByProductTypeAsync(PelbeFen.Enums.ProductType.IntuneApp),
                $"Intune Apps tab - Public Catalog for tenant {tenantName}",
                PelbeFen.Enums.ProductType.IntuneApp);
        }

        /// <summary>
        /// Gets managed applications from selected products
        /// </summary>
        /// <returns>List of managed applications</returns>
        public List<ManagedApp> GetManagedAppsForScan()
        {
            if (this.Vendors == null)
            {
                return new List<ManagedApp>();
            }

            var changedApps = new List<ManagedApp>();

            foreach (var vendor in this.Vendors)
            {
                foreach (var product in vendor.Products)
                {
                    // Every product is included, not just the selected ones.
                    changedApps.Add(new ManagedApp(product, vendor.Name));
                }
            }

            return changedApps;
        }

        /// <summary>
        /// Performs tenant-specific operations when tenant selection changes
        /// </summary>
        private void OnTenantSelectionChanged()
        {
            // Before initialization, a non-null selection does nothing. The load is instead
            // triggered by LoadDataAsync or by the configuration refresh.
            if (SelectedTenant != null && IsInitialized)
            {
                var ct = this.CancelPendingTenantOperation();
                this.FireTenantChangeAsync(token => OnTenantSelectionChangedAsync(token), ct);
                return;
            }

            if (SelectedTenant == null)
            {
                IsProductTreeVisible = false;
            }
        }

        /// <summary>
        /// Async implementation of tenant selection change operations
        /// </summary>
        private async Task OnTenantSelectionChangedAsync(CancellationToken ct)
        {
            var tenantName = SelectedTenant?.AuthenticationSettings?.FriendlyName ?? "(null)";
            // Cancellation is checked after every await. A newer tenant selection can start during
            // any of them, and stale results must not be written to the shared trees.
            ct.ThrowIfCancellationRequested();

            // Check configuration status
            var configResult = await CheckConfigurationAsync();
            ct.ThrowIfCancellationRequested();
            IsConfigured = configResult.IsConfigured;

            // Update public tree configuration state
            if (PublicTree != null)
            {
                PublicTree.IsConfigured = configResult.IsConfigured;
                
                // Apply configuration to empty state if not configured
                if (!configResult.IsConfigured)
                {
                    PublicTree.EmptyState.ApplyConfiguration(configResult, ConfigureConnectionCommand);
                }
            }

            if (!IsConfigured)
            {
                // Hide both trees when not configured
                IsProductTreeVisible = false;
                
                // Update custom tree state to match
                if (CustomTree != null)
                {
                    CustomTree.IsConfigured = false;
                    CustomTree.IsVisible = false;
                    // This reads PublicTree without a null check, so it assumes the public tree
                    // exists whenever the custom tree does.
                    CustomTree.EmptyState.CopyFrom(PublicTree.EmptyState);
                    _lastCustomProductsConfigurationResult = configResult;
                }

                return;
            }

            // Ensure data is loaded (ViewModel initialized) before restoring search patterns
            await base.LoadDataAsync();
            ct.ThrowIfCancellationRequested();

            // Validate vendors are loaded before processing
            if (this.Vendors == null || !this.Vendors.Any())
            {
                _uiLogger?.LogWarning("[TenantOp:Apps] OnTenantSelectionChangedAsync - No vendors available after LoadDataAsync, aborting");
                return;
            }

            // When we have a valid tenant selected, restore search patterns
            if (SelectedTenant != null)
            {
                var searchPatterns = SelectedTenant.EnabledApplications ?? new List<SearchPattern>();
                ct.ThrowIfCancellationRequested();
                
                // Load product selections from Cloud portal to enable auto-grouped products
                IDictionary<string, bool> productSelections = null;
                try
                {
                    var connectionStatus = await _cloudConnectionApiClient.GetConnectionAsync();
                    // Cloud product selections are requested only when the cloud connection is up
                    // and the tenant's authentication is valid. Any failure falls back to null,
                    // which means the stored patterns alone drive the selection.
                    if (connectionStatus.Connected && SelectedTenant.AuthenticationSettings.IsProperlyConfigured())
                    {
                        productSelections = await _productSelectionsClient.GetProductSelectionsAsync(SelectedTenant.Id);
                        _uiLogger?.LogInformation($"[TenantOp:Apps] Loaded {productSelections?.Count ?? 0} product selections from Cloud portal for tenant: {SelectedTenant.AuthenticationSettings?.FriendlyName}");
                    }
                }
                catch (Exception ex)
                {
                    _uiLogger?.LogWarning($"[TenantOp:Apps] Failed to load product selections from Cloud portal: {ex.Message}");
                    productSelections = null;
                }
                
                // Matching runs when there are stored patterns or when cloud selections were
                // fetched. An empty pattern list combined with a non-null selection map still
                // applies the cloud selections.
                if (searchPatterns.Any() || productSelections != null)
                {
                    ct.ThrowIfCancellationRequested();
                    // Apply search patterns and product selections to restore selection state for this tenant
                    await _productMatchingService.ApplySearchPatternsToProductsAsync(
                        this.Vendors,
                        searchPatterns,
                        await _featureManagerService.GetFeatureEnablement(FeatureFlags.AllowArmSupport),
                        productSelections);
                    _uiLogger?.LogInformation($"[TenantOp:Apps] Applied {searchPatterns.Count} Intune Apps SearchPatterns during OnTenantSelectionChangedAsync");
                }
            }

            ct.ThrowIfCancellationRequested();

        // Load the appropriate products for this tenant (Public Catalog by default for Intune)
        _uiLogger?.LogDebug("[TenantOp:Apps] OnTenantSelectionChangedAsync - Calling InitializeTreeByProductTypeAsync");
        // The public catalog tree is built only after the search patterns have been applied to
        // Vendors, so it starts with the restored selection state.
        await InitializeTreeByProductTypeAsync(ProductType.IntuneApp);
        ct.ThrowIfCancellationRequested();

        // Ensure the tree is marked as visible (InitializeTreeByProductTypeAsync should do this, but ensure it)
        if (PublicTree != null)
        {
            PublicTree.IsVisible = true;
        }
        _uiLogger?.LogDebug($"[TenantOp:Apps] OnTenantSelectionChangedAsync - After InitializeTreeByProductTypeAsync(). PublicTree null: {PublicTree == null}");

        // Set visibility LAST after everything is loaded
        // This prevents the tree from showing partial state during lazy load
        IsProductTreeVisible = true;
        _uiLogger?.LogDebug($"[TenantOp:Apps] OnTenantSelectionChangedAsync - COMPLETE, IsProductTreeVisible = true");
        }

        /// <summary>
        /// Opens the Intune App Manager window
        /// </summary>
        public void OpenAppManager()
        {
            OnIntuneAppManager();
        }

        #endregion

        #region Private Methods

        /// <summary>
        /// Handles the Intune App Manager command
        /// </summary>
        private void OnIntuneAppManager()
        {
            if (SelectedTenant == null)
            {
                return;
            }

            try
            {
                // Validate tenant configuration before opening IntuneAppManager
                if (!SelectedTenant.AuthenticationSettings.IsProperlyConfigured())
                {
                    MessageDialogService.ShowError(
                        "The selected Intune tenant is not properly configured. Please check your authentication settings in the Intune Apps tab before opening the App Manager.",
                        "Configuration Required");
                    return;
                }

                // Use singleton pattern to prevent multiple instances - now using SubFormFactory DI
                SingletonWindowManager.ShowOrFocus<IntuneAppManagerView>(() =>
                    _subFormFactory.CreateIntuneAppManagerView(SelectedTenant, false));
            }
            catch (Exception ex)
            {
                MessageDialogService.ShowError($"Error opening Intune App Manager: {ex.Message}", "Manager Error");
            }
        }

        private void OnScanProductSelectionChanged(ScanProductSelectionChangedEvent e)
        {
            if (e.Target != PelbeFen.Enums.ScanTabTarget.IntuneApps)
                return;

            // The settings form is synced only when the selection really changed, so repeated scan
            // events with the same state do not mark the settings as dirty.
            bool changed = ApplySingleProductSelectionInternal(e.ProductId, e.IsSelected);
            if (changed)
                PublishSettingsChangedInternal(true);
        }

        /// <summary>
        /// This is async void because it is an event handler. Exceptions inside
        /// RefreshCustomProductsAsync are caught there, so none escape to the aggregator.
        /// </summary>
        private async void OnCloudConfigUpdated(CloudConfigUpdatedEvent e)
        {
            // Refresh if this is the Intune Apps tab with CustomTree
            ProductTreeViewModel customTree = this.CustomTree;
            if (customTree != null)
            {
                _uiLogger?.LogInformation($"Cloud config updated - refreshing custom Intune applications for tenant: {SelectedTenant?.AuthenticationSettings?.FriendlyName}");
                await RefreshCustomProductsAsync();
            }
        }

        private async Task RefreshCustomProductsAsync()
        {
            ProductTreeViewModel customTree = this.CustomTree;
            if (customTree == null)
            {
                return;
            }

            try
            {
                // Show progress dialog while loading custom products
                await _progressService.RunAsync(
                    options: new ProgressOptions
                    {
                        Title = "Refreshing Custom Products",
                        Message = "Loading custom Intune applications from cloud portal...",
                        IsIndeterminate = true,
                        IsCancelable = false
                    },
                    operation: async (ct) =>
                    {
                        var success = await customTree.RefreshCustomProductsAsync();
                        
                        if (success)
                        {
                            _uiLogger?.LogInformation($"Successfully refreshed custom Intune applications from cloud for tenant: {SelectedTenant?.AuthenticationSettings?.FriendlyName}");
                        }
                        else
                        {
                            _uiLogger?.LogWarning("Failed to refresh custom Intune applications - no data returned");
                            // Configure empty state for no data available
                            customTree.IsConfigured = false;
                            customTree.EmptyState.Title = "Custom Products Not Available";
                            customTree.EmptyState.Message = "Unable to load custom products from cloud portal. Please check your cloud connection in the Cloud tab.";
                        }
                    });
            }
            catch (Exception ex)
            {
                _uiLogger?.LogError($"Error refreshing custom Intune applications: {ex.Message}");
                MessageDialogService.ShowError($"Failed to refresh custom applications: {ex.Message}", "Refresh Error");
            }
        }

        #endregion
    }
}
