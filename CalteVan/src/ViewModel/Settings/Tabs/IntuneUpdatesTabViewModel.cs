/*
 * Drives a settings tab that shows three independent product trees for the selected Intune tenant:
 * the public catalog, custom products and external (WinGet) apps. LoadDataAsync builds
 * AvailableTenants from the core settings and picks a tenant. Setting SelectedTenant starts a
 * cancellable tenant operation that checks licensing and authentication, loads vendors through the
 * base class, applies the saved search patterns and any cloud product selections, and then shows
 * the public tree. SetSettings runs the reverse path, turning enabled products and their extra
 * configurations into search patterns that are written to both the matching settings tenant and
 * SelectedTenant. Command availability depends on IsLoading and SelectedTenant, and is re-queried
 * explicitly whenever either changes.
 */
using System;
using System.Collections.Generic;
using System.Collections.ObjectModel;
using System.Linq;
using System.Threading;
using System.Threading.Tasks;
using System.Windows.Input;
using velveren.Logger.Extensions;
using AlroRex.ConfigApi.Client.Interfaces;
using AlroRex.Events;
using AlroRex.Factories;
using AlroRex.Factories.Interfaces;
using CalteVan.DI;
using AlroRex.Repositories.Interfaces;
using AlroRex.Services.Interfaces;
using AlroRex.UI.Services;
using static PelbeFen.Enums;
using TordeNia;
using TordeNia.Configuration;
using TordeNia.Intune;
using CalteVan.Services;
using CalteVan.UIResources;
using CalteVan.View.Intune;
using CalteVan.ViewModel.ProductTree;
using CalteVan.Wrapper;
using AlroRex.Settings;

namespace CalteVan.ViewModel.Settings.Tabs
{
    /// <summary>
    /// ViewModel for the Intune Updates settings tab.
    /// </summary>
    public class IntuneUpdatesTabViewModel : ProductTreeTabViewModelBase
    {
        /// <summary>
        /// Used only by RefreshCustomProductsAsync, to run the cloud refresh of the custom tree
        /// behind an indeterminate progress display that cannot be cancelled.
        /// </summary>
        private readonly IProgressService _progressService;

        // DAL Clients
        private readonly IProductSelectionsClient _productSelectionsClient;
        /// <summary>
        /// Consulted in OnTenantSelectionChangedAsync before per-tenant product selections are
        /// read; no selections are fetched unless it reports a live connection.
        /// </summary>
        private readonly ICloudConnectionApiClient _cloudConnectionApiClient;

        /// <summary>
        /// Initializes a new instance of the <see cref="IntuneUpdatesTabViewModel"/> class.
        /// </summary>
        public IntuneUpdatesTabViewModel(
            IIntuneClient intuneService,
            ICoreSettingsService coreSettingsService,
            ISubFormFactory subFormFactory,
            IPackageRepository packageRepository,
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
            CalteVan.ViewModel.Settings.Tabs.DataLoaders.DataLoaderFactory dataLoaderFactory,
            IProductSelectionsClient productSelectionsClient,
            ICloudConnectionApiClient cloudConnectionApiClient,
            IIconCacheService? iconCacheService = null,
            IViewPreferenceService? viewPreferenceService = null,
            ILoggerFactory? loggerFactory = null)
            : base(coreSettingsService, subFormFactory, packageRepository, contextMenuFactory, contextMenuService, featureManagerService, eventAggregator, validationService, productMatchingService, productCopyService, messsageDialogService, filterViewModelFactory, iconCacheService, viewPreferenceService, loggerFactory)
        {
            // The three required dependencies throw at construction, so a missing one fails here
            // rather than on first use. The icon cache, view preference and logger services may be
            // null and are passed straight to the base class.
            _progressService = progressService ?? throw new ArgumentNullException(nameof(progressService));

            _productSelectionsClient = productSelectionsClient ?? throw new ArgumentNullException(nameof(productSelectionsClient));
            _cloudConnectionApiClient = cloudConnectionApiClient ?? throw new ArgumentNullException(nameof(cloudConnectionApiClient));

            EventAggregator = eventAggregator;
            // Scan-tab selection events arrive for every scan target; the handler discards those
            // that are not aimed at Intune updates.
            EventAggregator.Subscribe<ScanProductSelectionChangedEvent>(OnScanProductSelectionChanged);

            // Register trees through the modular framework — public and custom are fully independent.
            AddTree(ProductType.IntuneUpdate, "Intune Updates",
                     "Select updates to publish to Intune",
                     dataLoaderFactory.CreatePublicCatalogLoader(ProductType.IntuneUpdate, () => SelectedTenant?.Id));

            // As with the public tree above, each loader gets a delegate that returns
            // SelectedTenant?.Id instead of a fixed id. The delegate is evaluated when the loader
            // runs, so switching tenants needs no new loader. When no tenant is selected it yields
            // null.
            AddTree(ProductType.IntuneCustomUpdate, "Custom Intune Updates",
                    "Your organization's custom updates",
                     dataLoaderFactory.CreateCustomProductsLoader(ProductType.IntuneCustomUpdate, () => SelectedTenant?.Id));

            // Products in this tree are saved by SaveWinGetProducts as top-level products only;
            // unlike the other two trees, their additional configurations are not turned into
            // patterns.
            AddTree(ProductType.IntuneWinGetUpdate, "External Intune Updates",
                    "Approved external applications",
                     dataLoaderFactory.CreateWinGetProductsLoader(ProductType.IntuneWinGetUpdate, () => SelectedTenant?.Id));

            // Enabled only while nothing is loading and a tenant is selected. Both conditions are
            // re-evaluated explicitly: in the IsLoading handler below and in the SelectedTenant
            // setter.
            IntuneUpdateManagerCommand = new DelegateCommand(() => OnIntuneUpdateManager(),
                                                             () => !IsLoading && SelectedTenant != null);
            // GetTree can return null, so the custom refresh command is replaced only when the
            // custom tree exists.
            var customTree = GetTree(ProductType.IntuneCustomUpdate);
            if (customTree != null)
            {
                // Routes the custom tree's refresh through RefreshCustomProductsAsync, so it gets
                // a progress display and an error dialog. Unlike the tab's other commands, it
                // needs no selected tenant, only that loading has finished.
                customTree.RefreshCommand = new DelegateCommand(async () => await RefreshCustomProductsAsync(),
                                                             () => !IsLoading);
            }

            // The tree stays hidden until OnTenantSelectionChangedAsync finds the tenant
            // configured and sets this to true as its last step.
            IsProductTreeVisible = false;
            // LoadDataAsync clears and refills this same instance, so UI bindings to the
            // collection stay attached across reloads.
            AvailableTenants = new ObservableCollection<Tenant>();

            // A settings save only re-raises IsMSP and CurrentTenantName; it does not reload the
            // tenant list.
            this.SubscribeToEvent<CoreSettingsSavedEvent>(OnCoreSettingsSaved);
            // Only the change of IsLoading to false is handled, by re-querying every command whose
            // predicate reads IsLoading so the buttons become clickable again once loading ends.
            PropertyChanged += (sender, args) =>
            {
                if (args.PropertyName == nameof(IsLoading))
                {
                    if (!IsLoading)
                    {
                        ((DelegateCommand)RefreshCommand).RaiseCanExecuteChanged();
                        ((DelegateCommand)IntuneUpdateManagerCommand).RaiseCanExecuteChanged();
                        ((DelegateCommand)CopyProductsCommand).RaiseCanExecuteChanged();

                        // The custom refresh command lives on the tree rather than in a field of
                        // this class, so it is looked up on each change. The `as` cast skips it
                        // quietly if it is not a DelegateCommand.
                        var customProductsTree = GetTree(ProductType.IntuneCustomUpdate);
                        (customProductsTree?.RefreshCommand as DelegateCommand)?.RaiseCanExecuteChanged();
                    }
                }
            };

            // Any cloud configuration change triggers a refresh of the custom tree through
            // OnCloudConfigUpdated.
            EventAggregator.Subscribe<CloudConfigUpdatedEvent>(OnCloudConfigUpdated);
        }

        /// <summary>
        /// Gets the tab title.
        /// </summary>
        public override string TabTitle => "Intune Updates";

        /// <summary>
        /// Gets the tab description.
        /// </summary>
        public override string TabDescription => "Select updates to publish to Intune";

        /// <summary>
        /// Gets the feature name for this tab.
        /// </summary>
        public override string? FeatureName => "Intune";

        /// <summary>
        /// Gets or sets whether Intune publishing is enabled.
        /// This syncs with SelectedTenant.EnableUpdatesPublishing.
        /// </summary>
        public override bool IsPublishingEnabled
        {
            // Reads straight through to the selected tenant; with no tenant selected, this reads
            // as false.
            get => SelectedTenant?.EnableUpdatesPublishing == true;
            set
            {
                // Setting the same value, or setting it with no tenant selected, does nothing: no
                // notifications are raised and no settings change is published.
                if (SelectedTenant != null && SelectedTenant.EnableUpdatesPublishing != value)
                {
                    SelectedTenant.EnableUpdatesPublishing = value;
                    RaisePropertyChanged(nameof(IsPublishingEnabled));
                    RaisePropertyChanged(nameof(IsProductTreeVisible));
                    RaisePropertyChanged(nameof(IsProductTreeEnabled));
                    // Runs only after the tenant object has been changed, so listeners see the new
                    // flag.
                    PublishSettingsChanged(true);
                }
            }
        }

        /// <inheritdoc />
        public override bool RefreshCanExecute() =>
            !IsLoading && SelectedTenant != null;

        /// <summary>
        /// Gets the product types supported by this tab.
        /// </summary>
        protected override ProductType[] SupportedProductTypes => new[]
        {
            ProductType.IntuneUpdate,
            ProductType.IntuneCustomUpdate,
            ProductType.IntuneWinGetUpdate
        };

        /// <inheritdoc />
        public override ProductTreeViewModel? CustomTree => GetTree(ProductType.IntuneCustomUpdate);

        /// <inheritdoc />
        public override ProductTreeViewModel? WinGetTree => GetTree(ProductType.IntuneWinGetUpdate);

        // ============================================================
        // ABSTRACT METHOD IMPLEMENTATIONS
        // ============================================================

        /// <summary>
        /// Gets the supported product target.
        /// </summary>
        protected override SupportedProductTarget SupportedProductTarget => SupportedProductTarget.IntuneUpdates;

        /// <summary>
        /// Gets whether to use ProgramData for logging.
        /// </summary>
        protected override bool UseProgramDataForLogging => true;

        /// <summary>
        /// Gets the scan tab target for integration.
        /// </summary>
        protected override ScanTabTarget? ScanTabTarget => PelbeFen.Enums.ScanTabTarget.IntuneUpdates;

        /// <summary>
        /// Handles navigation to options.
        /// </summary>
        protected override void OnNavigateToOptions()
        {
            // A failure to publish navigation is logged and swallowed, so the options action never
            // throws into the UI.
            try
            {
                EventAggregator.Publish(new NavigateToSettingsTabEvent(
                    NavigateToSettingsTabEvent.TargetTab.IntuneUpdates,
                    "Configure Intune update settings"));
            }
            catch (Exception ex)
            {
                _uiLogger?.LogException("navigating to Intune Updates options", ex);
            }
        }

        /// <summary>
        /// Checks configuration.
        /// </summary>
        protected override async Task<ConfigurationResult> CheckConfigurationAsync()
        {
            try
            {
                // The checks run in a fixed order and the first one that fails decides the result:
                // license, then tenant presence, then authentication. For example, with the flag
                // off and no tenant selected, the result is LicenseRestricted, not
                // ServiceNotConfigured.
                var intuneUpdatesEnabled = await _featureManagerService.GetFeatureEnablement(FeatureFlags.AllowIntunePublishing);
                if (!intuneUpdatesEnabled)
                {
                    return ConfigurationResult.LicenseRestricted("Your current license does not include Intune update publishing capabilities.", "https://softwarevendor.example/pricing");
                }

                // A null tenant and a tenant without authentication settings give the same "no
                // tenant selected" result.
                if (_selectedTenant?.AuthenticationSettings == null)
                {
                    return ConfigurationResult.ServiceNotConfigured("No Intune tenant is selected. Please select and configure an Intune tenant in the settings.", ConfigurationTarget.IntuneUpdates);
                }

                // Reached only with non-null authentication settings, so the call needs no further
                // null check.
                if (!_selectedTenant.AuthenticationSettings.IsProperlyConfigured())
                {
                    return ConfigurationResult.ServiceNotConfigured("The selected Intune tenant is not properly configured. Please check your authentication settings.", ConfigurationTarget.IntuneUpdates);
                }

                return ConfigurationResult.Success();
            }
            catch (Exception ex)
            {
                // Exceptions become an Error result instead of propagating, so callers such as
                // OnTenantSelectionChangedAsync always receive a result object.
                _uiLogger?.LogException("while checking Intune Updates configuration", ex);
                return ConfigurationResult.Error("An error occurred while checking Intune Updates configuration.");
            }
        }

        /// <summary>
        /// Refreshes the configuration state when wizard closes.
        /// </summary>
        protected override async Task RefreshConfigurationStateAsync()
        {
            // After the wizard closes, the tenant list is reloaded first if it has changed, so the
            // base refresh and the checks below see the current tenants.
            if (IsInitialized && HasTenantListChanged())
            {
                await LoadDataAsync();
            }

            // Captured before the base refresh so the change from not configured to configured can
            // be detected afterwards.
            bool wasConfigured = IsConfigured;

            await base.RefreshConfigurationStateAsync();

            // A tenant load is triggered only on that transition; a tab that was already
            // configured is not reloaded here.
            if (!wasConfigured && IsConfigured && SelectedTenant != null)
            {
                _uiLogger?.LogInformation($"[TenantOp:Updates] {TabTitle} became configured - triggering data load for tenant {SelectedTenant.AuthenticationSettings?.FriendlyName}");
                // Cancels any tenant operation still running and takes a fresh token, so two
                // tenant loads cannot interleave. Unlike the setter path, the load is awaited
                // here, and a cancellation caused by a later selection is expected and only
                // logged.
                var token = CancelPendingTenantOperation();
                try
                {
                    await OnTenantSelectionChangedAsync(token);
                }
                catch (OperationCanceledException)
                {
                    _uiLogger?.LogInformation("[TenantOp:Updates] OnTenantSelectionChangedAsync was cancelled during RefreshConfigurationStateAsync");
                }
            }
        }

        /// <summary>
        /// Gets or sets the currently selected tenant.
        /// </summary>
        public override Tenant? SelectedTenant
        {
            get => _selectedTenant;
            set
            {
                // All side effects run only when SetProperty reports a change, so assigning the
                // instance that is already selected starts no reload.
                if (SetProperty(ref _selectedTenant, value))
                {
                    // The selection is synced and persisted before the tenant load starts.
                    SyncAndPersistSelectedTenant();
                    // Starts the tenant load without awaiting it, so the setter returns before
                    // trees and vendors are ready.
                    OnTenantSelectionChanged();
                    // The event carries a null TenantId when the selection is cleared.
                    EventAggregator.Publish(new ActiveTenantChangedEvent { TenantId = _selectedTenant?.Id });
                    RaisePropertyChanged(nameof(CurrentTenantName));
                    RaisePropertyChanged(nameof(IsPublishingEnabled));
                    RaisePropertyChanged(nameof(IsProductTreeEnabled));
                    // The custom tree's advanced filter is scoped to the tenant by its id string;
                    // it becomes null when no tenant is selected.
                    if (CustomTree?.FilterViewModel is { } cvm)
                        cvm.EnvironmentId = _selectedTenant?.Id.ToString();
                    ((DelegateCommand)RefreshCommand).RaiseCanExecuteChanged();
                    ((DelegateCommand)IntuneUpdateManagerCommand).RaiseCanExecuteChanged();
                    ((DelegateCommand)CopyProductsCommand).RaiseCanExecuteChanged();
                    ((DelegateCommand)RemoveTenantCommand).RaiseCanExecuteChanged();
                    ((DelegateCommand)EditTenantCommand).RaiseCanExecuteChanged();
                    // The casts above require every listed command to be a DelegateCommand; each
                    // one is re-queried because its predicate reads SelectedTenant.
                    _uiLogger?.LogDebug("RaiseCanExecuteChanged completed for all commands");
                }
            }
        }

        /// <summary>
        /// Gets the command to open the Intune Update Manager.
        /// </summary>
        public ICommand IntuneUpdateManagerCommand { get; }

        /// <summary>
        /// Routes an advanced-filter change to the tree that owns the sending filter and
        /// refreshes only that tree.
        /// </summary>
        protected override void AdvancedFilter_FilterChanged(object sender, FilterChangedEventArgs e)
        {
            // The tree properties are read once into locals. The sender is matched by reference
            // against each tree's filter view model, public first, and only the first matching
            // tree is refreshed; a sender that matches none is ignored.
            var publicTree = PublicTree;
            var customTree = CustomTree;
            if (sender == publicTree?.FilterViewModel)
                RefreshTreeForFilterChange(publicTree, e);
            else if (sender == customTree?.FilterViewModel)
                RefreshTreeForFilterChange(customTree, e);
            else if (sender == WinGetTree?.FilterViewModel)
                RefreshTreeForFilterChange(WinGetTree, e);
        }

        /// <summary>
        /// Handles Configure Connection action.
        /// </summary>
        protected override void OnConfigureConnection()
        {
            try
            {
                // The navigation target depends on whether the tenant is configured. An
                // IntuneUpdates target gets the tenant-authentication description; any other
                // target gets the cloud-connection text.
                bool tenantConfigured = IsConfigured;
                var targetTab = GetNavigationTarget(tenantConfigured);

                string description = targetTab == NavigateToSettingsTabEvent.TargetTab.IntuneUpdates
                    ? "Configure Intune tenant authentication"
                    : "Configure Cloud connection for custom products";

                _uiLogger?.LogInformation($"Intune Updates tab: Navigating to {targetTab} settings - {description}");
                EventAggregator.Publish(new NavigateToSettingsTabEvent(targetTab, description));
            }
            catch (Exception ex)
            {
                // Failures are logged only, so the configure-connection action never throws into
                // the UI.
                _uiLogger?.LogException("while navigating to settings", ex);
            }
        }

        // ============================================================
        // GUID-BASED TENANT OPERATIONS
        // ============================================================

        /// <summary>
        /// Sets settings for the specified tenant by GUID.
        /// </summary>
        public override void SetSettings(CoreSettings settings)
        {
            // Each guard returns without changing the settings. The order is: settings present, a
            // tenant selected, a matching tenant in the settings, vendors loaded, public tree
            // bound.
            if (settings == null || settings.IntuneTenants == null)
            {
                _uiLogger?.LogWarning("SetSettings called with null settings or IntuneTenants");
                return;
            }

            if (SelectedTenant == null)
            {
                _uiLogger?.LogWarning("SetSettings called with no selected tenant");
                return;
            }

            // The tenant is matched by Id, not by reference. Both the settings tenant found here
            // and SelectedTenant are written below, whether or not they are the same object.
            var tenantFromSettings = settings.IntuneTenants.FirstOrDefault(t => t.Id == SelectedTenant.Id);
            if (tenantFromSettings == null)
            {
                _uiLogger?.LogWarning($"Could not find matching tenant in settings for ID {SelectedTenant.Id}");
                return;
            }

            // With no vendors loaded, the custom and WinGet saves and the overlay clear are all
            // skipped as well, because everything after this point is bypassed.
            if (Vendors == null || !Vendors.Any())
            {
                _uiLogger?.LogDebug($"No vendors loaded for tenant {SelectedTenant.AuthenticationSettings?.FriendlyName ?? SelectedTenant.Id.ToString()}");
                return;
            }

            if (PublicTree?.BindingViewModel == null)
            {
                _uiLogger?.LogWarning($"PublicTree not initialized for tenant {SelectedTenant.AuthenticationSettings?.FriendlyName ?? SelectedTenant.Id.ToString()}");
                return;
            }

            try
            {
                // Apply pending overlay edits to the products and rebuild the tenant's default
                // right-click options, so the save below persists them against THIS tenant.
                FlushOverlayToProducts();
                RebuildRcoDict(tenantFromSettings.DefaultRightClickOptionsForIntuneUpdates,
                    PrimaryProductType, GetTenantId(), Vendors);

                // Gathers one pattern per enabled or excluded product, plus one per additional
                // configuration of every product.
                var enabledPatterns = new List<SearchPattern>();
                foreach (var vendor in Vendors)
                {
                    foreach (var product in vendor.Products)
                    {
                        // Diagnostic logging only; it has no effect on which patterns are saved.
                        if (product.AdditionalConfigurations?.Count > 0)
                        {
                            _uiLogger?.LogDebug($"IntuneUpdatesTabViewModel.SetSettings: product='{product.Name}' ({product.ProductId:D}) has {product.AdditionalConfigurations.Count} configuration(s): " +
                                string.Join(", ", product.AdditionalConfigurations.Select(c =>
                                    $"[configId={c.ConfigId:D} Name='{c.Name}' Enabled={c.Enabled} RCO.CustomName='{c.RightClickOptions?.CustomName}']")));
                        }

                        // Products excluded from auto-enroll are saved even when disabled, so the
                        // exclusion survives a save. UpdateSelectedCount later skips such patterns
                        // when it counts from the tenant.
                        if (product.Enabled || product.RightClickOptions.ExcludedFromAutoEnroll)
                        {
                            // A product that fails to convert is logged and skipped; the remaining
                            // products are still saved.
                            try
                            {
                                var searchPattern = SearchPattern.FromIntuneProduct(product, vendor, tenantFromSettings);
                                enabledPatterns.Add(searchPattern);
                            }
                            catch (Exception ex)
                            {
                                _uiLogger?.LogError($"creating SearchPattern for product {product.Name}: {ex.Message}");
                            }
                        }

                        // Each additional configuration becomes its own pattern without checking
                        // product.Enabled or the configuration's own Enabled flag. For example, a
                        // disabled product with two configurations adds two patterns.
                        if (product.AdditionalConfigurations != null)
                        {
                            foreach (var config in product.AdditionalConfigurations)
                            {
                                try
                                {
                                    var searchPattern = SearchPattern.FromIntuneProduct(product, vendor, tenantFromSettings, config);
                                    enabledPatterns.Add(searchPattern);
                                }
                                catch (Exception ex)
                                {
                                    _uiLogger?.LogError($"creating SearchPattern for configuration '{config.Name}' of product {product.Name}: {ex.Message}");
                                }
                            }
                        }
                    }
                }

                // ===== Push enabled updates into the tenant model unless the in-memory state
                // would silently shrink the state stored in the settings =====
                var iuType = PrimaryProductType;
                // Both id sequences are deferred queries. The file-side query reads EnabledUpdates
                // lazily, so it has to be evaluated by the check below before that list is
                // cleared.
                var iuInFileIds = tenantFromSettings.EnabledUpdates.Select(p => p.ProductId);
                var iuInMemoryIds = enabledPatterns.Select(p => p.ProductId);
                // A label that identifies this list to the shrink check.
                var iuDifferentTenant = $"Intune enabled updates for tenant {SelectedTenant.AuthenticationSettings?.FriendlyName ?? SelectedTenant.Id.ToString()}";
                // When the check decides to preserve, both tenants keep their stored public
                // patterns, and only the custom and WinGet saves below go ahead.
                if (!ShouldPreserveAgainstSilentShrink(iuType, iuInFileIds, iuInMemoryIds, iuDifferentTenant))
                {
                    // The settings tenant and SelectedTenant are rebuilt from the same pattern
                    // instances, so both hold the same selection after the sync.
                    tenantFromSettings.EnabledUpdates.Clear();
                    foreach (var pattern in enabledPatterns)
                        tenantFromSettings.EnabledUpdates.Add(pattern);
                    SelectedTenant.EnabledUpdates.Clear();
                    foreach (var pattern in enabledPatterns)
                        SelectedTenant.EnabledUpdates.Add(pattern);
                    _uiLogger?.LogDebug($"Synced {tenantFromSettings.EnabledUpdates.Count} enabled updates for tenant {SelectedTenant.AuthenticationSettings?.FriendlyName ?? SelectedTenant.Id.ToString()}");
                }

                // These saves run whatever the shrink check decided for the public list.
                SaveCustomProducts(tenantFromSettings);
                SaveWinGetProducts(tenantFromSettings);

                // Clear the overlay AFTER it has been flushed.
                _rcoOverlay.Clear();
            }
            catch (Exception ex)
            {
                // An exception anywhere in the sync skips the overlay clear, which is the last
                // step of the try block, so pending overlay edits remain.
                _uiLogger?.LogException($"syncing settings for tenant {SelectedTenant.Id}", ex);
            }
        }

        /// <summary>
        /// Unlike the public save, this reads products through the custom tree's vendor and product
        /// wrappers (their Model), and rewrites EnabledCustomUpdates and the custom default
        /// right-click options.
        /// </summary>
        private void SaveCustomProducts(Tenant settingsTenant)
        {
            try
            {
                // A custom tree that is not loaded yet leaves the saved custom selection and its
                // default right-click options as they were.
                if (CustomTree?.BindingViewModel == null)
                {
                    _uiLogger?.LogDebug("CustomTree is null or not loaded, saved custom products are kept");
                    return;
                }

                // A loaded tree with no vendors empties the saved custom selection, together with
                // its default right-click options.
                settingsTenant.EnabledCustomUpdates.Clear();

                // The settings list has already been emptied, so if no vendors are found the saved
                // custom selection stays empty.
                var vendors = CustomTree.BindingViewModel.AllVendors?.Vendors;
                // A loaded but empty tree also clears the custom default right-click options, so
                // neither survives. Example: every custom product removed in the portal leaves
                // zero saved custom patterns.
                if (vendors == null || !vendors.Any())
                {
                    _uiLogger?.LogDebug("No custom vendors loaded, no custom products to save");
                    settingsTenant.DefaultRightClickOptionsForCustomIntuneUpdates.Clear();
                    return;
                }

                // The options are rebuilt from the unwrapped vendor models, under the custom
                // product type and the current tenant id.
                RebuildRcoDict(settingsTenant.DefaultRightClickOptionsForCustomIntuneUpdates,
                    ProductType.IntuneCustomUpdate, GetTenantId(),
                    vendors.Select(v => v.Model));

                var customPatterns = new List<SearchPattern>();
                foreach (var vendorWrapper in vendors)
                {
                    var vendor = vendorWrapper.Model;
                    foreach (var productWrapper in vendorWrapper.Products)
                    {
                        var product = productWrapper.Model;

                        // The same inclusion rule as the public list: a product is saved if it is
                        // enabled or excluded from auto-enroll.
                        if (product.Enabled || product.RightClickOptions.ExcludedFromAutoEnroll)
                        {
                            try
                            {
                                var searchPattern = SearchPattern.FromIntuneProduct(product, vendor, settingsTenant);
                                customPatterns.Add(searchPattern);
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
                                    customPatterns.Add(searchPattern);
                                }
                                catch (Exception ex)
                                {
                                    _uiLogger?.LogError($"Error creating SearchPattern for configuration '{config.Name}' of custom product {product.Name}: {ex.Message}");
                                }
                            }
                        }
                    }
                }

                // The settings tenant is filled first; SelectedTenant's list is then cleared and
                // refilled with the same instances.
                foreach (var pattern in customPatterns)
                {
                    settingsTenant.EnabledCustomUpdates.Add(pattern);
                }

                // SelectedTenant was already checked for null by SetSettings, the only caller.
                SelectedTenant.EnabledCustomUpdates.Clear();
                foreach (var pattern in customPatterns)
                {
                    SelectedTenant.EnabledCustomUpdates.Add(pattern);
                }

                _uiLogger?.LogInformation($"Saved {customPatterns.Count} custom updates for tenant {SelectedTenant.AuthenticationSettings?.FriendlyName ?? SelectedTenant.Id.ToString()}");
            }
            catch (Exception ex)
            {
                _uiLogger?.LogException("saving custom products", ex);
            }
        }

        /// <summary>
        /// Mirrors SaveCustomProducts for the external tree. It writes EnabledWinGetUpdates and the
        /// WinGet default right-click options, with no pass over additional configurations.
        /// </summary>
        private void SaveWinGetProducts(Tenant settingsTenant)
        {
            try
            {
                // A WinGet tree that is not loaded yet leaves the saved WinGet selection and its
                // default right-click options as they were.
                if (WinGetTree?.BindingViewModel == null)
                {
                    _uiLogger?.LogDebug("WinGetTree is null or not loaded, saved WinGet products are kept");
                    return;
                }

                // Cleared before the vendor check, so a loaded tree with no vendors saves an empty
                // WinGet selection.
                settingsTenant.EnabledWinGetUpdates.Clear();

                var vendors = WinGetTree.BindingViewModel.AllVendors?.Vendors;
                if (vendors == null || !vendors.Any())
                {
                    _uiLogger?.LogDebug("No WinGet vendors loaded, no WinGet products to save");
                    settingsTenant.DefaultRightClickOptionsForWinGetIntuneUpdates.Clear();
                    return;
                }

                RebuildRcoDict(settingsTenant.DefaultRightClickOptionsForWinGetIntuneUpdates,
                    ProductType.IntuneWinGetUpdate, GetTenantId(),
                    vendors.Select(v => v.Model));

                var wingetPatterns = new List<SearchPattern>();
                foreach (var vendorWrapper in vendors)
                {
                    var vendor = vendorWrapper.Model;
                    foreach (var productWrapper in vendorWrapper.Products)
                    {
                        var product = productWrapper.Model;

                        // The same enabled-or-excluded rule as the other trees.
                        if (product.Enabled || product.RightClickOptions.ExcludedFromAutoEnroll)
                        {
                            try
                            {
                                var searchPattern = SearchPattern.FromIntuneProduct(product, vendor, settingsTenant);
                                wingetPatterns.Add(searchPattern);
                            }
                            catch (Exception ex)
                            {
                                _uiLogger?.LogError($"Error creating SearchPattern for WinGet product {product.Name}: {ex.Message}");
                            }
                        }
                    }
                }

                foreach (var pattern in wingetPatterns)
                {
                    settingsTenant.EnabledWinGetUpdates.Add(pattern);
                }

                SelectedTenant.EnabledWinGetUpdates.Clear();
                foreach (var pattern in wingetPatterns)
                {
                    SelectedTenant.EnabledWinGetUpdates.Add(pattern);
                }

                _uiLogger?.LogInformation($"Saved {wingetPatterns.Count} WinGet updates for tenant {SelectedTenant.AuthenticationSettings?.FriendlyName ?? SelectedTenant.Id.ToString()}");
            }
            catch (Exception ex)
            {
                _uiLogger?.LogException("saving WinGet products", ex);
            }
        }

        /// <summary>
        /// Updates the selected count from the ProductTreeViewModel.
        /// </summary>
        protected override void UpdateSelectedCount()
        {
            // The bound public tree is the source of truth when present. Otherwise the count comes
            // from saved patterns that are not excluded from auto-enroll; for example, 5 patterns
            // with 2 excluded give 3. With neither a tree nor a tenant, SelectedCount is left
            // unchanged.
            if (PublicTree?.BindingViewModel != null)
            {
                SelectedCount = PublicTree.BindingViewModel.SelectedCount;
            }
            else if (SelectedTenant != null)
            {
                SelectedCount = SelectedTenant.EnabledUpdates.Count(u => !u.ExcludedFromAutoEnroll);
            }
        }

        /// <summary>
        /// Gets the current tenant ID or null.
        /// </summary>
        protected override Guid? GetTenantId()
        {
            return SelectedTenant?.Id;
        }

        /// <summary>
        /// Gets search patterns from the current tenant.
        /// </summary>
        protected override List<SearchPattern> GetSearchPatterns()
        {
            // With no tenant selected, a new empty list is returned, so callers need no null
            // check.
            return SelectedTenant?.EnabledUpdates ?? new List<SearchPattern>();
        }

        /// <summary>
        /// Gets the current tenant.
        /// </summary>
        protected override Tenant? GetCurrentTenant()
        {
            return SelectedTenant;
        }

        // ============================================================
        // MULTITENANT CHECK
        // ============================================================

        /// <summary>
        /// Gets whether multitenant patching is enabled.
        /// </summary>
        protected override bool IsMultitenantEnabled()
        {
            try
            {
                // Blocks the calling thread until the asynchronous flag lookup completes. Any
                // failure falls back to false, meaning single-tenant behaviour.
                return _featureManagerService.GetFeatureEnablement(FeatureFlags.AllowIntuneMultitenancy).GetAwaiter().GetResult();
            }
            catch (Exception ex)
            {
                _uiLogger?.LogException("while reading the Intune multitenancy feature flag, defaulting to single tenant", ex);
                return false;
            }
        }

        /// <summary>
        /// Loads data specific to this tab.
        /// </summary>
        public override async Task LoadDataAsync()
        {
            // A call from a background thread is re-invoked on the UI dispatcher. Unwrap flattens
            // the resulting Task<Task>, so the caller waits for the whole reload. When no
            // dispatcher is set, the method runs on the current thread.
            if (_uiDispatcher != null && !_uiDispatcher.CheckAccess())
            {
                _uiLogger?.LogDebug("Intune Updates tab: LoadDataAsync invoked off the UI thread - marshalling to the dispatcher");
                await _uiDispatcher.InvokeAsync(() => LoadDataAsync()).Task.Unwrap().ConfigureAwait(false);
                return;
            }

            try
            {
                // Both missing-settings cases show the same dialog and leave AvailableTenants and
                // the selection untouched.
                var coreSettings = _coreSettingsService.GetCoreSettings();
                if (coreSettings == null || coreSettings.IntuneTenants == null)
                {
                    _uiLogger?.LogWarning("CoreSettings or IntuneTenants collection is null");
                    MessageDialogService.Show("No Intune tenants are configured. Please configure an Intune tenant in the settings.", "No Tenants Available");
                    return;
                }

                _uiLogger?.LogInformation($"IntuneTenants count from settings: {coreSettings.IntuneTenants.Count}");

                var preservedTenantId = SelectedTenant?.Id;
                _uiLogger?.LogDebug($"Current tenant before refresh: {SelectedTenant?.AuthenticationSettings?.FriendlyName ?? "null"} (Id: {preservedTenantId})");

                // Tenants that are still pending are captured before the Clear, so they survive
                // the reload even though the settings do not yet contain them or they are filtered
                // out below.
                var pendingTenants = AvailableTenants.Where(t => IsTenantPending(t.Id)).ToList();

                AvailableTenants.Clear();

                // Settings entries whose id is pending are excluded here and re-added from the
                // pending list, so the in-memory pending instance is the one that is kept.
                var validTenants = coreSettings.IntuneTenants
                    .Where(t => t != null && t.AuthenticationSettings != null && !IsTenantPending(t.Id))
                    .ToList();

                // When both lists are empty, a dialog is shown and the method returns with
                // AvailableTenants empty and IsInitialized unchanged, so no tenant is selected.
                if (!validTenants.Any() && !pendingTenants.Any())
                {
                    _uiLogger?.LogWarning("No valid Intune tenants found in settings");
                    MessageDialogService.Show("No Intune tenants are configured. Please configure an Intune tenant in the settings.", "No Tenants Available");
                    return;
                }

                foreach (var tenant in validTenants)
                {
                    if (tenant.AuthenticationSettings != null)
                    {
                        tenant.AuthenticationSettings.InferFriendlyName();
                    }
                    AvailableTenants.Add(tenant);
                }

                // A pending tenant is skipped if a tenant with the same id was already added.
                foreach (var pending in pendingTenants)
                {
                    if (!AvailableTenants.Any(t => t.Id == pending.Id))
                    {
                        pending.AuthenticationSettings?.InferFriendlyName();
                        AvailableTenants.Add(pending);
                    }
                }

                _uiLogger?.LogInformation($"Loaded {AvailableTenants.Count} Intune tenant(s)");

                // Set before SelectedTenant is assigned, because OnTenantSelectionChanged starts a
                // tenant load only once the tab is initialized.
                IsInitialized = true;

                Tenant? tenantToSelect = null;

                // Preference order: the tenant selected before the reload, then the last id
                // remembered by the view preference service, then the first tenant. Example: no
                // current selection and a remembered id that no longer exists leads to a warning
                // and the first tenant.
                var preferredTenantId = preservedTenantId ?? _viewPreferenceService?.LastSelectedIntuneTenantId;
                if (preferredTenantId.HasValue)
                {
                    tenantToSelect = AvailableTenants.FirstOrDefault(t => t.Id == preferredTenantId.Value);

                    if (tenantToSelect != null)
                    {
                        _uiLogger?.LogInformation($"Restoring selected tenant: {tenantToSelect.AuthenticationSettings?.FriendlyName ?? "Unknown"} (Id: {tenantToSelect.Id})");
                    }
                    else
                    {
                        _uiLogger?.LogWarning($"Previously selected tenant (Id: {preferredTenantId.Value}) no longer exists, selecting first tenant");
                    }
                }

                if (tenantToSelect == null)
                {
                    // At least one tenant was added above, because the guard ensured that valid or
                    // pending tenants exist, so First() has an element.
                    tenantToSelect = AvailableTenants.First();
                    _uiLogger?.LogInformation($"Selected first tenant: {tenantToSelect.AuthenticationSettings?.FriendlyName ?? "Unknown"} (Id: {tenantToSelect.Id})");
                }

                // Selection side effects, including the tenant load, run only if this differs from
                // the current selection instance.
                SelectedTenant = tenantToSelect;
            }
            catch (Exception ex)
            {
                _uiLogger?.LogException("while loading Intune Updates tab data", ex);
                MessageDialogService.ShowError($"An error occurred while loading Intune Updates tab: {ex.Message}",
                        "Load Error");
            }
        }

        /// <summary>
        /// Refreshes the tree that is currently shown for the selected tenant.
        /// </summary>
        public override async Task RefreshAsync()
        {
            if (SelectedTenant == null)
            {
                _uiLogger?.LogWarning("Cannot refresh - no tenant selected");
                return;
            }

            // The fallback name "Unknown" is used only in progress labels.
            var tenantName = SelectedTenant?.AuthenticationSettings?.FriendlyName ?? "Unknown";
            // The tree currently shown decides what is refreshed. External and custom trees reload
            // their products by type; any other tree, the public one included, gets a full refresh
            // that re-applies the saved patterns and re-initializes the public tree.
            var currentTree = GetCurrentTree();

            if (currentTree == WinGetTree)
            {
                await PerformCustomProductsRefreshAsync(ProductType.IntuneWinGetUpdate, $"Intune Updates tab - External apps for tenant {tenantName}");
            }
            else if (currentTree == CustomTree)
            {
                await PerformCustomProductsRefreshAsync(ProductType.IntuneCustomUpdate, $"Intune Updates tab - Custom Products for tenant {tenantName}");
            }
            else
            {
                var searchPatterns = SelectedTenant.EnabledUpdates ?? new List<SearchPattern>();
                await PerformFullRefreshAsync(_productMatchingService, searchPatterns,
                    () => InitializeTreeByProductTypeAsync(ProductType.IntuneUpdate),
                    $"Intune Updates tab - Public Catalog for tenant {tenantName}",
                    ProductType.IntuneUpdate);
            }
        }

        /// <summary>
        /// Reloads the tree when a tenant is selected.
        /// </summary>
        public async Task RefreshTreeAsync()
        {
            // Does nothing without a tenant; otherwise it defers to the base LoadAsync.
            if (SelectedTenant == null)
            {
                return;
            }

            await LoadAsync();
        }

        private async void OnCoreSettingsSaved(CoreSettingsSavedEvent @event)
        {
            // Handle MSP visibility change
            RaisePropertyChanged(nameof(IsMSP));
            // Nothing here awaits, so the handler finishes synchronously despite being marked
            // async.
            RaisePropertyChanged(nameof(CurrentTenantName));
        }

        private void OnTenantSelectionChanged()
        {
            // With a tenant selected and the tab initialized, the previous operation is cancelled
            // and a new one is fired without waiting. Before initialization nothing is loaded,
            // which is why LoadDataAsync sets IsInitialized first.
            if (SelectedTenant != null && IsInitialized)
            {
                var token = CancelPendingTenantOperation();
                FireTenantChangeAsync(ct => OnTenantSelectionChangedAsync(ct), token);
                return;
            }
            // Clearing the selection hides the tree; the trees' contents are left as they were.
            if (SelectedTenant == null)
            {
                IsProductTreeVisible = false;
            }
        }

        /// <summary>
        /// Checks configuration, updates the tab and tree flags, then either hides the trees or
        /// loads vendors, applies the patterns and builds the public tree. Cancellation is checked
        /// between awaits, so a newer tenant selection stops stale work from updating the UI.
        /// </summary>
        private async Task OnTenantSelectionChangedAsync(CancellationToken ct)
        {
            var tenantFriendlyName = SelectedTenant?.AuthenticationSettings?.FriendlyName ?? "(null)";

            ct.ThrowIfCancellationRequested();
            var result = await CheckConfigurationAsync();

            ct.ThrowIfCancellationRequested();
            IsConfigured = result.IsConfigured;
            if (PublicTree != null)
            {
                PublicTree.IsConfigured = result.IsConfigured;

                if (!result.IsConfigured)
                {
                    PublicTree.EmptyState.ApplyConfiguration(result, ConfigureConnectionCommand);
                }
            }

            // A tenant that is not configured hides the custom tree as well and copies the public
            // tree's empty-state message into it. The result is kept for later use by the custom
            // tree.
            if (!IsConfigured)
            {
                IsProductTreeVisible = false;
                if (CustomTree != null)
                {
                    CustomTree.IsConfigured = false;
                    CustomTree.IsVisible = false;
                    CustomTree.EmptyState.CopyFrom(PublicTree.EmptyState);
                    _lastCustomProductsConfigurationResult = result;
                }
                return;
            }

            // The token is not passed to the base load. The check right after it drops the result
            // if a newer selection arrived meanwhile.
            await base.LoadDataAsync();

            ct.ThrowIfCancellationRequested();

            // Without vendors there is nothing to match or show, so the trees stay hidden.
            if (Vendors == null || !Vendors.Any())
            {
                _uiLogger?.LogWarning("[TenantOp:Updates] OnTenantSelectionChangedAsync - No vendors available after LoadDataAsync, aborting");
                return;
            }

            if (SelectedTenant != null)
            {
                var searchPatterns = SelectedTenant.EnabledUpdates ?? new List<SearchPattern>();

                ct.ThrowIfCancellationRequested();

                IDictionary<string, bool>? productSelections = null;

                try
                {
                    // Cloud selections are fetched only when the connection is live and the
                    // tenant's authentication is set up. Any failure is logged and treated as
                    // having no selections, so the saved patterns still apply.
                    var connectionStatus = await _cloudConnectionApiClient.GetConnectionAsync();
                    if (connectionStatus.Connected && SelectedTenant.AuthenticationSettings.IsProperlyConfigured())
                    {
                        productSelections = await _productSelectionsClient.GetProductSelectionsAsync(SelectedTenant.Id);

                        _uiLogger?.LogInformation($"[TenantOp:Updates] Loaded {productSelections?.Count ?? 0} product selections from Cloud portal for tenant: {SelectedTenant.AuthenticationSettings?.FriendlyName}");
                    }
                }
                catch (Exception ex)
                {
                    _uiLogger?.LogWarning($"[TenantOp:Updates] Failed to load product selections from Cloud portal: {ex.Message}");
                    productSelections = null;
                }

                // Matching is skipped only when there are no saved patterns and no cloud
                // selections at all. Example: an empty pattern list with a cloud dictionary, even
                // an empty one, still runs matching. The ARM feature flag is read inline for the
                // call.
                if (searchPatterns.Any() || productSelections != null)
                {
                    ct.ThrowIfCancellationRequested();
                    await _productMatchingService.ApplySearchPatternsToProductsAsync(Vendors, searchPatterns, await _featureManagerService.GetFeatureEnablement(FeatureFlags.AllowArmSupport), productSelections);
                    _uiLogger?.LogInformation($"[TenantOp:Updates] Applied {searchPatterns.Count} Intune Updates SearchPatterns during OnTenantSelectionChangedAsync");
                }
            }

            ct.ThrowIfCancellationRequested();
            _uiLogger?.LogDebug("[TenantOp:Updates] OnTenantSelectionChangedAsync - Calling InitializeTreeByProductTypeAsync");
            // The public tree is built only after the patterns have been applied, so it shows the
            // restored selection.
            await InitializeTreeByProductTypeAsync(ProductType.IntuneUpdate);

            ct.ThrowIfCancellationRequested();
            if (PublicTree != null)
            {
                PublicTree.IsVisible = true;
            }
            // Reached only by an uncancelled run with vendors; this is the single point where the
            // tree is made visible.
            IsProductTreeVisible = true;
            _uiLogger?.LogDebug("[TenantOp:Updates] OnTenantSelectionChangedAsync - COMPLETE, IsProductTreeVisible = true");
        }

        private void OnIntuneUpdateManager()
        {
            // Without a tenant the command does nothing; a tenant that is not configured gets a
            // dialog instead of the window.
            if (SelectedTenant == null) return;

            try
            {
                if (!SelectedTenant.AuthenticationSettings.IsProperlyConfigured())
                {
                    MessageDialogService.ShowError("The selected Intune tenant is not properly configured. Please check your authentication settings in the Intune Updates tab before opening the Update Manager.",
                        "Configuration Required");
                    return;
                }

                // A factory delegate is passed rather than a built window, so the view is created
                // only if the window manager invokes it.
                SingletonWindowManager.ShowOrFocus(() =>
                {
                    return _subFormFactory.CreateIntuneAppManagerView(SelectedTenant, isUpdatesManager: true);
                });
            }
            catch (Exception ex)
            {
                // Any failure while opening the manager is shown to the user rather than logged.
                MessageDialogService.ShowError($"Error opening Intune Update Manager: {ex.Message}",
                        "Manager Error");
            }
        }

        /// <summary>
        /// Events for other scan targets are ignored. A settings change is published only when
        /// applying the selection changed the selected count.
        /// </summary>
        private void OnScanProductSelectionChanged(ScanProductSelectionChangedEvent e)
        {
            if (e.Target != PelbeFen.Enums.ScanTabTarget.IntuneUpdates)
                return;

            var countChanged = ApplySingleProductSelectionInternal(e.ProductId, e.IsSelected);

            if (countChanged)
            {
                PublishSettingsChangedInternal(true);
            }
        }

        /// <summary>
        /// Every cloud configuration update refreshes the custom tree; RefreshCustomProductsAsync
        /// catches its own exceptions, so none escape this async void handler.
        /// </summary>
        private async void OnCloudConfigUpdated(CloudConfigUpdatedEvent e)
        {
            var customTree = CustomTree;
            if (customTree != null)
            {
                _uiLogger?.LogInformation($"Cloud config updated - refreshing custom Intune updates for tenant: {SelectedTenant?.AuthenticationSettings?.FriendlyName}");
                await RefreshCustomProductsAsync();
            }
        }

        /// <summary>
        /// Refreshes custom products from the cloud portal.
        /// </summary>
        private async Task RefreshCustomProductsAsync()
        {
            // The tree is read once so the progress callback works on the same instance.
            var customTree = CustomTree;
            if (customTree == null) return;

            try
            {
                // The refresh runs under a progress display that shows no percentage and cannot be
                // cancelled.
                await _progressService.RunAsync(new ProgressOptions
                {
                    Title = "Refreshing Custom Products",
                    Message = "Loading custom Intune updates from cloud portal...",
                    IsIndeterminate = true,
                    IsCancelable = false
                },
                async (ct) =>
                {
                    // A false result marks the tree not configured and replaces its empty-state
                    // title and message with a pointer to the cloud connection settings.
                    var success = await customTree.RefreshCustomProductsAsync();

                    if (success)
                    {
                        _uiLogger?.LogInformation($"Successfully refreshed custom Intune updates from cloud for tenant: {SelectedTenant?.AuthenticationSettings?.FriendlyName}");
                    }
                    else
                    {
                        _uiLogger?.LogWarning("Failed to refresh custom Intune updates - no data returned");
                        customTree.IsConfigured = false;
                        customTree.EmptyState.Title = "Custom Products Not Available";
                        customTree.EmptyState.Message = "Unable to load custom products from cloud portal. Please check your cloud connection in the Cloud tab.";
                    }
                });
            }
            catch (Exception ex)
            {
                // Exceptions from the refresh or the progress service are logged and shown in an
                // error dialog; none reach the caller.
                _uiLogger?.LogError($"Error refreshing custom Intune updates: {ex.Message}");
                MessageDialogService.ShowError($"Failed to refresh custom updates: {ex.Message}",
                        "Refresh Error");
            }
        }
    }
}
