using velveren.Logger.Extensions;
using AlroRex.Events;
using AlroRex.Repositories.Interfaces;
using AlroRex.Services.Interfaces;
using AlroRex.Settings;
using AlroRex.UI.Services;
using AlroRex.Utilities;
using static PelbeFen.Enums;
using TordeNia;
using TordeNia.Configuration;
using CalteVan;
using CalteVan.Services;
using CalteVan.UIResources;
using CalteVan.View.ConfigMgr;
using CalteVan.ViewModel;
using CalteVan.ViewModel.ConfigMgr;
using CalteVan.ViewModel.ProductTree;
using CalteVan.ViewModel.Settings.Tabs.DataLoaders;
using CalteVan.Wrapper;
using System;
using System.Collections.Generic;
using System.ComponentModel;
using System.Linq;
using System.Threading.Tasks;
using System.Windows;
using System.Windows.Input;

namespace CalteVan.ViewModel.Settings.Tabs {
    /// <summary>
    /// ConfigMgr Apps tab view model. Three product trees — catalog
    /// (Public), custom (Custom, loaded from the cloud portal), and external
    /// WinGet (WinGet) — aggregated on one tab via
    /// <see cref="ProductTreeTabViewModelBase"/>, plus the ConfigMgr App Manager command.
    /// </summary>
    public class ConfigMgrAppsTabViewModel : ProductTreeTabViewModelBase {
        #region Constructor

        public ConfigMgrAppsTabViewModel(
            ICoreSettingsService coreSettingsService,
            DI.ISubFormFactory subFormFactory,
            IProgressService progressService,
            IPackageRepository packageRepository,
            IProductTreeContextMenuFactory contextMenuFactory,
            IProductTreeContextMenuService contextMenuService,
            IFeatureManagerService featureManagerService,
            IEventAggregator eventAggregator,
            IValidationService validationService,
            IProductMatchingService productMatchingService,
            IProductCopyService productCopyService,
            IMessageDialogService messsageDialogService,
            AlroRex.Factories.Interfaces.IFactory<AdvancedFilterPaneViewModel> filterViewModelFactory,
            DataLoaderFactory dataLoaderFactory,
            IConfigMgrService configMgrService,
            IIconCacheService iconCacheService = null,
            IViewPreferenceService viewPreferenceService = null,
            AlroRex.Factories.ILoggerFactory loggerFactory = null)
            : base(coreSettingsService, subFormFactory, packageRepository, contextMenuFactory,
                   contextMenuService, featureManagerService, eventAggregator,
                   validationService, productMatchingService, productCopyService, messsageDialogService,
                   filterViewModelFactory, iconCacheService, viewPreferenceService, loggerFactory) {
            // The service dependencies are required. Only the icon cache, view preference and
            // logger factory may be null.
            _configMgrService = configMgrService ?? throw new ArgumentNullException(nameof(configMgrService));
            _progressService = progressService ?? throw new ArgumentNullException(nameof(progressService));
            EventAggregator = eventAggregator ?? throw new ArgumentNullException(nameof(eventAggregator));

            // Public = catalog applications.
            AddTree(ProductType.ConfigMgrApp, "ConfigMgr Applications",
                "Select applications to publish to ConfigMgr",
                dataLoaderFactory.CreatePublicCatalogLoader(ProductType.ConfigMgrApp));

            // Custom = the organization's own products, loaded from the cloud portal.
            AddTree(ProductType.ConfigMgrCustomApp, "Custom ConfigMgr Applications",
                "Your organization's custom applications",
                dataLoaderFactory.CreateCustomProductsLoader(ProductType.ConfigMgrCustomApp));

            // External = WinGet products, surfaced as a separate tree.
            AddTree(ProductType.ConfigMgrWinGetApp, "External ConfigMgr Applications",
                "Approved external applications",
                dataLoaderFactory.CreateWinGetProductsLoader(ProductType.ConfigMgrWinGetApp));

            // ConfigMgr-specific commands
            ConfigMgrAppManagerCommand = new DelegateCommand(
                OnConfigMgrAppManager,
                () => !IsLoading);

            // Wire up the Custom tree's refresh command
            ProductTreeViewModel customTree = GetTree(ProductType.ConfigMgrCustomApp);
            // The refresh command is replaced only when the custom tree was created, so a missing
            // tree keeps whatever default it has.
            if (customTree != null) {
                customTree.RefreshCommand = new DelegateCommand(
                    async () => await RefreshCustomProductsAsync(),
                    () => !IsLoading);
            }

            // The trees stay hidden until the configuration check decides the tab can be used.
            IsProductTreeVisible = false;

            // Subscribe to Scan tab selection changes for two-way sync
            EventAggregator.Subscribe<ScanProductSelectionChangedEvent>(OnScanProductSelectionChanged);

            // Subscribe to cloud config updates to refresh custom products
            EventAggregator.Subscribe<CloudConfigUpdatedEvent>(OnCloudConfigUpdated);

            // Re-evaluate command availability once loading has finished.
            PropertyChanged += (s, args) => {
                // Both commands are disabled while loading. Their availability is re-evaluated
                // only when loading ends, not when it starts.
                if (args.PropertyName == nameof(IsLoading) && !IsLoading) {
                    ((DelegateCommand)ConfigMgrAppManagerCommand).RaiseCanExecuteChanged();
                    (customTree?.RefreshCommand as DelegateCommand)?.RaiseCanExecuteChanged();
                }
            };
        }
        #endregion

        #region Fields

        private BaseInstallOptionsViewModel _pendingBaseInstallOptionsViewModel;
        private readonly IConfigMgrService _configMgrService;
        private readonly IProgressService _progressService;
        #endregion

        #region Properties (Tab Configuration)

        /// <summary>
        /// Display name for the tab (shown in drag/drop indicator).
        /// </summary>
        public override string DisplayName => "ConfigMgr Apps";

        /// <summary>
        /// These must match the three trees created in the constructor, or GetTree returns null for
        /// a missing type.
        /// </summary>
        protected override ProductType[] SupportedProductTypes =>
            new[] { ProductType.ConfigMgrApp, ProductType.ConfigMgrCustomApp, ProductType.ConfigMgrWinGetApp };

        public override ProductTreeViewModel CustomTree => GetTree(ProductType.ConfigMgrCustomApp);

        public override ProductTreeViewModel WinGetTree => GetTree(ProductType.ConfigMgrWinGetApp);

        // Base-class abstracts - ConfigMgr-specific configuration
        protected override SupportedProductTarget SupportedProductTarget => SupportedProductTarget.SCCM;
        /// <summary>
        /// Scan-tab events are filtered on this same target in OnScanProductSelectionChanged.
        /// </summary>
        protected override ScanTabTarget? ScanTabTarget => PelbeFen.Enums.ScanTabTarget.ConfigMgr;

        protected override bool UseProgramDataForLogging => false;

        /// <summary>
        /// Whether ConfigMgr is configured and ready to publish.
        /// </summary>
        public override bool IsConfigured => _isConfigured;
        #endregion

        #region Configuration Check Methods

        /// <summary>
        /// Checks if ConfigMgr publishing is properly configured.
        /// Checks: License, Service Config, Service Connection, and Valid Content Path.
        /// </summary>
        protected override async Task<ConfigurationResult> CheckConfigurationAsync() {
            try {
                // Check 1: License (feature-gated)
                bool canUse = await _featureManagerService.GetFeatureEnablement(PelbeFen.Enums.FeatureFlags.AllowSccmPublishing);
                if (!canUse) {
                    return ConfigurationResult.LicenseRestricted(
                        "Your current license does not include ConfigMgr publishing capabilities.",
                        "https://vendor.example/pricing");
                }

                // Check 2: Service Configuration
                bool serviceConfigured = _configMgrService?.IsConfigured() ?? false;

                // Check 3: Service Connection (only required while Publishing is switched on)
                bool serviceConnected = serviceConfigured && (!IsPublishingEnabled || (_configMgrService?.IsConnected() ?? false));

                // Check 4: Package Source Folder
                var settings = _coreSettingsService.GetCoreSettings();
                // The content path is valid only when it is non-empty. Whether the folder exists
                // is not checked here. A null settings object counts as invalid.
                bool validPackageSource = !string.IsNullOrEmpty(settings?.PackageSourceFolder);

                // At this point the license check has already returned for an unlicensed feature,
                // so this branch is reached only for configuration, connection or content-path
                // problems.
                if (!canUse || !serviceConfigured || !serviceConnected || !validPackageSource) {
                    string msg;
                    // A missing configuration takes priority over every other problem. The user
                    // sees only the "not configured" message, even when the connection and content
                    // path are also bad.
                    if (!serviceConfigured) {
                        msg = "ConfigMgr is not configured. Please configure your ConfigMgr connection in the Base Install Options.";
                    } else {
                        var missing = new List<string>();
                        if (!serviceConnected)
                            missing.Add("is not connected");
                        if (!validPackageSource)
                            missing.Add("invalid content path set");

                        // The missing parts are joined with " and ". With both failing, the
                        // message reads "ConfigMgr is configured but is not connected and invalid
                        // content path set."
                        msg = $"ConfigMgr is configured but {string.Join(" and ", missing)}. Please check your ConfigMgr connection and content path settings.";
                    }

                    // The connection, content-path and configuration failures all map to the same
                    // ServiceNotConfigured result pointing at ConfigMgr. They differ only in the
                    // message.
                    return ConfigurationResult.ServiceNotConfigured(
                        msg,
                        ConfigurationTarget.ConfigMgr);
                }

                return ConfigurationResult.Success();
            } catch (Exception ex) {
                // Any exception from the checks becomes an Error result instead of propagating, so
                // the tab always receives a ConfigurationResult.
                this._uiLogger?.LogException("while checking ConfigMgr configuration", ex);
                return ConfigurationResult.Error("An error occurred while checking ConfigMgr configuration.");
            }
        }

        /// <summary>
        /// Override: ConfigMgr uses Base Install Options for configuration.
        /// </summary>
        protected override void OnNavigateToOptions() {
            try {
                EventAggregator.Publish(new NavigateToSettingsTabEvent(
                    NavigateToSettingsTabEvent.TargetTab.ConfigMgrOptions,
                    "Configure ConfigMgr settings"));
            } catch (Exception ex) {
                this._uiLogger?.LogException("navigating to ConfigMgr options", ex);
            }
        }
        #endregion

        #region ProductTreeTabViewModelBase Overrides

        /// <summary>
        /// Tab title for display.
        /// </summary>
        public override string TabTitle => "ConfigMgr Applications";

        /// <summary>
        /// Tab description for display.
        /// </summary>
        public override string TabDescription => "Select applications to publish to ConfigMgr";

        /// <summary>
        /// Feature name for policy checks.
        /// </summary>
        public override string FeatureName => "ConfigMgr";

        /// <summary>
        /// Whether publishing to ConfigMgr is enabled.
        /// </summary>
        public override bool IsPublishingEnabled {
            get {
                // Publishing counts as enabled only when the user enabled it and policy has not
                // disabled the feature.
                CoreSettings settings = _coreSettingsService.GetCoreSettings();
                // If feature is disabled via policy, always return false
                return settings.EnableSccmApplications && !settings.DisableSccmFeature;
            }
            set {
                CoreSettings settings = _coreSettingsService.GetCoreSettings();
                // This compares against the stored flag, not the policy-adjusted getter value.
                // When policy disables the feature, enabling stores false but still raises the
                // change notifications below.
                if (settings.EnableSccmApplications != value) {
                    // Only allow enabling if not disabled via policy
                    settings.EnableSccmApplications = value && !settings.DisableSccmFeature;
                    // Tree visibility and enablement depend on this flag, so all three
                    // notifications are raised together before the settings-changed event is
                    // published.
                    RaisePropertyChanged(nameof(IsPublishingEnabled));
                    RaisePropertyChanged(nameof(IsProductTreeVisible));
                    RaisePropertyChanged(nameof(IsProductTreeEnabled));
                    PublishSettingsChanged(true);
                }
            }
        }
        #endregion

        #region ConfigMgr Specific Commands

        /// <summary>
        /// Command to launch ConfigMgr App Manager.
        /// </summary>
        public ICommand ConfigMgrAppManagerCommand { get; }
        #endregion

        #region IHasUnsavedChanges Implementation

        /// <summary>
        /// Load initial configuration data. Routes through the base
        /// <see cref="ProductTreeTabViewModelBase"/> multi-tree loader: catalog +
        /// custom + WinGet trees all initialize.
        /// </summary>
        public override async Task LoadDataAsync() {
            await base.LoadDataAsync();
        }

        /// <summary>
        /// Refresh the data of the currently shown tree.
        /// </summary>
        public override async Task RefreshAsync() {
            CoreSettings settings = _coreSettingsService.GetCoreSettings();
            ProductTreeViewModel currentTree = GetCurrentTree();

            if (currentTree == WinGetTree) {
                // WinGet and custom trees reload from their own sources, while the catalog tree
                // goes through full pattern matching against the saved selections.
                await PerformCustomProductsRefreshAsync(ProductType.ConfigMgrWinGetApp, "ConfigMgr Apps tab - WinGet Products");
            } else if (currentTree == CustomTree) {
                await PerformCustomProductsRefreshAsync(ProductType.ConfigMgrCustomApp, "ConfigMgr Apps tab - Custom Products");
            } else {
                // With no saved settings, matching runs against an empty list, so nothing starts
                // out selected.
                var existingPatterns = settings?.InstallableApplications ?? new List<SearchPattern>();
                await PerformFullRefreshAsync(
                    _productMatchingService,
                    existingPatterns,
                    () => InitializeTreeByProductTypeAsync(ProductType.ConfigMgrApp),
                    "ConfigMgr Apps tab - Public Catalog",
                    ProductType.ConfigMgrApp);
            }
        }

        /// <summary>
        /// Set CoreSettings from UI data (sync selections).
        /// </summary>
        public override void SetSettings(CoreSettings settings) {

            // Without a target collection there is nothing to sync into. Returning here leaves the
            // settings untouched, including any pending Base Install Options.
            if (settings == null || settings.InstallableApplications == null) {
                this._uiLogger?.LogWarning("SetSettings called with null settings or InstallableApplications");
                return;
            }

            // Apply pending Base Install Options settings from the selected vendor
            if (_pendingBaseInstallOptionsViewModel != null) {
                // Pending vendor options are applied first and then dropped, so they are written
                // at most once. They are applied even if the tree or the vendors turn out to be
                // unavailable below.
                _pendingBaseInstallOptionsViewModel.SetSettings(settings);
                _pendingBaseInstallOptionsViewModel = null;
            }

            // If the public tree was never bound, the method stops before anything is cleared.
            // This keeps the saved catalog, custom and WinGet selections as they were.
            if (PublicTree?.BindingViewModel == null) {
                this._uiLogger?.LogWarning("PublicTree not initialized for ConfigMgr Apps tab");
                return;
            }

            // An empty vendor list also returns early, so the custom and WinGet collections are
            // not rewritten on this Save.
            if (Vendors == null || !Vendors.Any()) {
                this._uiLogger?.LogDebug("No vendors loaded for ConfigMgr Apps tab");
                return;
            }

            try {
                // Pending overlay edits must be pushed into the product models before they are
                // read below. Otherwise right-click option changes made in the UI would be missed.
                FlushOverlayToProducts();

                // First set the default right-click options for all vendors.
                try {
                    // The all-vendor defaults are stored before the per-vendor entries. A failure
                    // here is logged, and the per-vendor and product sync still runs.
                    var defaultCatalogRCO = _rcoResolver.ResolveForAllVendors(PrimaryProductType, GetTenantId());
                    StampAndStoreAllVendorsRco(settings.DefaultRightClickOptionsForSccm, defaultCatalogRCO);
                } catch (Exception ex) {
                    this._uiLogger?.LogException("while setting default right-click options for ConfigMgr Apps", ex);
                }

                // Build list of enabled search patterns
                var enabledPatterns = new List<SearchPattern>();

                // Now set vendor-specific right-click options
                foreach (var vendor in Vendors) {
                    // Right-click options are stored for every vendor, even vendors whose products
                    // are all unselected and are skipped below.
                    StampAndStoreVendorRco(settings.DefaultRightClickOptionsForSccm, vendor,
                        _rcoResolver.ResolveForVendor(PrimaryProductType, GetTenantId(), vendor.Name, vendor.VendorId));

                    // A vendor is examined only if at least one product is enabled, excluded from
                    // auto-enroll, or has additional configurations. A null product list counts as
                    // none.
                    bool hasEnabledProductsOrConfigs = vendor.Products?.Any(p => p.Enabled || p.RightClickOptions.ExcludedFromAutoEnroll || (p.AdditionalConfigurations?.Count > 0)) ?? false;

                    if (hasEnabledProductsOrConfigs) {
                        foreach (var product in vendor.Products) {
                            // Debug: Log products with configurations being read from UI
                            if (product.AdditionalConfigurations?.Count > 0) {
                                this._uiLogger?.LogDebug($"ConfigMgrAppsTabViewModel.SetSettings: product='{product.Name}' ({product.ProductId:D}) has {product.AdditionalConfigurations.Count} configuration(s): " +
                                    string.Join(", ", product.AdditionalConfigurations.Select(c => $"[configId={c.ConfigId:D} Name='{c.Name}' Enabled={c.Enabled} RCO.CustomName='{c.RightClickOptions?.CustomName}']")));
                            }

                            // Add base product if it's enabled
                            if (product.Enabled || product.RightClickOptions.ExcludedFromAutoEnroll) {
                                try {
                                    // A product whose pattern cannot be built is logged and
                                    // skipped. The remaining products are still saved.
                                    var baseSearchPattern = SearchPattern.FromSCCMProduct(product, vendor);
                                    enabledPatterns.Add(baseSearchPattern);
                                } catch (Exception ex) {
                                    this._uiLogger?.LogError($"setting settings from UI for product {product.Name}: {ex.Message}");
                                }
                            }

                            // Add all enabled configurations
                            if (product.AdditionalConfigurations != null) {
                                // Every configuration in the list is saved, whether or not its own
                                // Enabled flag is set and whether or not the base product was
                                // saved.
                                foreach (var config in product.AdditionalConfigurations) {
                                    try {
                                        var configSearchPattern = SearchPattern.FromSCCMProduct(product, vendor, config);
                                        enabledPatterns.Add(configSearchPattern);
                                    } catch (Exception ex) {
                                        this._uiLogger?.LogError($"setting settings from UI for configuration '{config.Name}' of product {product.Name}: {ex.Message}");
                                    }
                                }
                            }
                        }
                    }
                }

                // Guard against a transient/partial UI tree (e.g. the tree was not fully
                // built when the user clicks Save) silently wiping the saved catalog
                // selection. See ProductTreeTabViewModelBase.ShouldPreserveAgainstSilentShrink.
                bool skipCatalogReplace = ShouldPreserveAgainstSilentShrink(PrimaryProductType,
                    settings.InstallableApplications.Select(p => p.ProductId),
                    enabledPatterns.Select(p => p.ProductId),
                    "ConfigMgr installable applications");
                // When the shrink guard triggers, the existing catalog list is kept untouched. The
                // custom and WinGet collections below are still rebuilt.
                if (!skipCatalogReplace) {
                    // The list is cleared and refilled in place rather than replaced, so holders
                    // of the same list instance see the new contents.
                    settings.InstallableApplications.Clear();
                    foreach (SearchPattern pattern in enabledPatterns) {
                        settings.InstallableApplications.Add(pattern);
                    }
                    this._uiLogger?.LogDebug($"Synced {settings.InstallableApplications.Count} enabled products for ConfigMgr Apps");
                }

                // Also save custom products to separate collection
                SaveCustomProducts(settings);

                // Also save WinGet products to separate collection
                SaveWinGetProducts(settings);

                // Clear this tab's overlay scratch so a subsequent Save doesn't re-apply
                // stale edits into the now-saved VM tree.
                _rcoOverlay.Clear();

            } catch (Exception ex) {
                this._uiLogger?.LogException("syncing ConfigMgr settings", ex);
            }
        }

        /// <summary>
        /// Save custom products from the custom tree to the separate CustomInstallableApplications collection.
        /// </summary>
        private void SaveCustomProducts(CoreSettings settings) {
            try {
                ProductTreeViewModel customTreeVm = CustomTree;
                // A tree that is not loaded yet leaves the saved custom selection and its defaults
                // as they were.
                if (customTreeVm?.BindingViewModel == null) {
                    this._uiLogger?.LogDebug("CustomTree binding ViewModel is null, saved custom products are kept");
                    return;
                }

                // The collection is cleared before the vendor check, so a loaded tree with no
                // vendors saves an empty custom selection.
                settings.CustomInstallableApplications.Clear();

                var vendors = customTreeVm.BindingViewModel.AllVendors?.Vendors;
                // A null or empty vendor list is treated the same way.
                if (vendors == null || !vendors.Any()) {
                    this._uiLogger?.LogDebug("No custom vendors loaded, no custom products to save");
                    // No custom vendors - clear the custom catalog defaults
                    settings.DefaultRightClickOptionsForCustomSccm.Clear();
                    return;
                }
                // Rebuild default catalog right-click options
                // from the in-tree vendors so any global RCO edits in the UI persist.
                RebuildRcoDict(settings.DefaultRightClickOptionsForCustomSccm, ProductType.ConfigMgrCustomApp, GetTenantId(), vendors.Select(v => v.Model));

                // Iterate through all vendors and their enabled/configured products
                var customPatterns = new List<SearchPattern>();
                foreach (var vendorWrapper in vendors) {
                    var vendorModel = vendorWrapper.Model;

                    foreach (var productWrapper in vendorWrapper.Products) {
                        var productModel = productWrapper.Model;

                        // Add base product if enabled or excluded from auto-enroll
                        if (productModel.Enabled || productModel.RightClickOptions.ExcludedFromAutoEnroll) {
                            try {
                                // A failed pattern is logged and skipped without aborting the
                                // remaining custom products.
                                var searchPattern = SearchPattern.FromSCCMProduct(productModel, vendorModel);
                                customPatterns.Add(searchPattern);
                            } catch (Exception ex) {
                                this._uiLogger?.LogError($"Error creating SearchPattern for custom product {productModel.Name}: {ex.Message}");
                            }
                        }

                        // Add all enabled configurations
                        if (productModel.AdditionalConfigurations != null) {
                            foreach (var config in productModel.AdditionalConfigurations) {
                                try {
                                    // Configurations are added whether or not the base product was
                                    // selected, mirroring the catalog sync above.
                                    var configSearchPattern = SearchPattern.FromSCCMProduct(productModel, vendorModel, config);
                                    customPatterns.Add(configSearchPattern);
                                } catch (Exception ex) {
                                    this._uiLogger?.LogError($"Error creating SearchPattern for configuration '{config.Name}' of custom product {productModel.Name}: {ex.Message}");
                                }
                            }
                        }
                    }
                }

                // Add all custom patterns to the collection
                foreach (SearchPattern pattern in customPatterns) {
                    // Patterns are collected first and added only after every vendor is processed.
                    // An exception thrown outside the per-item catches leaves the collection
                    // cleared.
                    settings.CustomInstallableApplications.Add(pattern);
                }

                this._uiLogger?.LogInformation($"Saved {customPatterns.Count} custom products for ConfigMgr Apps");
            } catch (Exception ex) {
                this._uiLogger?.LogException("saving custom products", ex);
            }
        }

        /// <summary>
        /// Save WinGet products from the WinGet tree to the separate WinGetInstallableApplications collection.
        /// </summary>
        private void SaveWinGetProducts(CoreSettings settings) {
            try {
                ProductTreeViewModel winGetTreeVm = WinGetTree;
                if (winGetTreeVm?.BindingViewModel == null) {
                    this._uiLogger?.LogDebug("WinGetTree binding ViewModel is null, saved WinGet products are kept");
                    // Unlike the no-vendor case below, the saved WinGet selection and defaults are
                    // left as they are when the tree is not bound.
                    return;
                }

                // The collection is cleared before the vendor check, so a loaded tree with no
                // vendors results in an empty WinGet selection.
                settings.WinGetInstallableApplications.Clear();

                var vendors = winGetTreeVm.BindingViewModel.AllVendors?.Vendors;
                if (vendors == null || !vendors.Any()) {
                    this._uiLogger?.LogDebug("No WinGet vendors loaded, no WinGet products to save");
                    // No WinGet products - clear the WinGet catalog defaults
                    settings.DefaultRightClickOptionsForWinGetSccm.Clear();
                    return;
                }
                // Rebuild default catalog right-click
                // options from the in-tree vendors so any global RCO edits in the UI persist.
                RebuildRcoDict(settings.DefaultRightClickOptionsForWinGetSccm, ProductType.ConfigMgrWinGetApp, GetTenantId(), vendors.Select(v => v.Model));

                // Iterate through all vendors and their enabled products
                var winGetPatterns = new List<SearchPattern>();
                foreach (var vendorWrapper in vendors) {
                    var vendorModel = vendorWrapper.Model;

                    foreach (var productWrapper in vendorWrapper.Products) {
                        var productModel = productWrapper.Model;

                        // Add base product if enabled or excluded from auto-enroll
                        if (productModel.Enabled || productModel.RightClickOptions.ExcludedFromAutoEnroll) {
                            try {
                                var searchPattern = SearchPattern.FromSCCMProduct(productModel, vendorModel);
                                winGetPatterns.Add(searchPattern);
                            } catch (Exception ex) {
                                this._uiLogger?.LogError($"Error creating SearchPattern for WinGet product {productModel.Name}: {ex.Message}");
                            }
                        }
                    }
                }

                // Add all WinGet patterns to the collection
                foreach (SearchPattern pattern in winGetPatterns) {
                    settings.WinGetInstallableApplications.Add(pattern);
                }

                this._uiLogger?.LogInformation($"Saved {winGetPatterns.Count} WinGet products for ConfigMgr Apps");
            } catch (Exception ex) {
                this._uiLogger?.LogException("saving WinGet products", ex);
            }
        }
        /// <summary>
        /// Update the SelectedCount property based on selected products.
        /// </summary>
        protected override void UpdateSelectedCount() {
            if (PublicTree?.BindingViewModel != null) {
                // A bound tree is the source of truth for the count. The saved settings are only a
                // fallback before the tree exists.
                SelectedCount = PublicTree.BindingViewModel.SelectedCount;
                return;
            }

            CoreSettings settings = _coreSettingsService.GetCoreSettings();
            if (settings?.InstallableApplications != null) {
                // Excluded-from-auto-enroll patterns are stored but not counted as selected. For
                // example, 5 saved patterns with 2 excluded give a count of 3.
                SelectedCount = settings.InstallableApplications.Count(p => !p.ExcludedFromAutoEnroll);
            }
        }

        /// <summary>
        /// Get SearchPattern collection for this tab.
        /// </summary>
        protected override List<SearchPattern> GetSearchPatterns() {
            CoreSettings settings = _coreSettingsService.GetCoreSettings();
            // This returns the live settings list, so edits through it change the settings. The
            // empty fallback list is not stored anywhere.
            return settings?.InstallableApplications ?? new List<SearchPattern>();
        }

        /// <summary>
        /// Override to handle ConfigMgr Apps-specific filter changes.
        /// </summary>
        protected override void AdvancedFilter_FilterChanged(object sender, FilterChangedEventArgs e) {
            // The trees are read once so the sender comparisons below use the same instances.
            ProductTreeViewModel publicTree = PublicTree;
            ProductTreeViewModel customTree = CustomTree;

            // Determine which view sent the event
            if (sender == publicTree?.FilterViewModel) {
                // Public catalog tree view changed
                this.RefreshTreeForFilterChange(publicTree, e);
            } else if (sender == customTree?.FilterViewModel) {
                // Custom tree view changed
                this.RefreshTreeForFilterChange(customTree, e);
            } else if (sender == WinGetTree?.FilterViewModel) {
                // WinGet tree view changed
                this.RefreshTreeForFilterChange(WinGetTree, e);
            }
            // Unknown senders are ignored
        }

        /// <summary>
        /// Handle "Configure" button click to open vendor/cloud settings tab.
        /// </summary>
        protected override void OnConfigureConnection() {
            try {
                bool configMgrConfigured = _configMgrService?.IsConfigured() ?? false;
                // Connection is checked only when the service is configured, so IsConnected is
                // never called on an unconfigured service.
                bool configMgrConnected = configMgrConfigured && (_configMgrService?.IsConnected() ?? false);

                // The detail text follows whichever target is chosen, not the raw configured or
                // connected state.
                NavigateToSettingsTabEvent.TargetTab target = GetNavigationTarget(configMgrConfigured && configMgrConnected);
                string details = target == NavigateToSettingsTabEvent.TargetTab.ConfigMgrOptions
                    ? "Configure ConfigMgr connection in Base Install Options"
                    : "Configure Cloud connection for custom products";

                this._uiLogger?.LogInformation($"ConfigMgr Apps tab: Navigating to {target} settings - {details}");
                // Navigation is done by publishing an event, and failures are only logged, so a
                // broken listener does not surface to the user.
                EventAggregator.Publish(new NavigateToSettingsTabEvent(target, details));
            }
            catch (Exception ex) {
                this._uiLogger?.LogException("while navigating to settings", ex);
            }
        }

        /// <summary>
        /// Handle single product selection changes from Scan tab.
        /// Used for event-driven two-way sync - changes fire immediately.
        /// </summary>
        private void OnScanProductSelectionChanged(ScanProductSelectionChangedEvent e) {
            // Only respond to events targeted at ConfigMgr tab
            if (e.Target != PelbeFen.Enums.ScanTabTarget.ConfigMgr) return;

            // Settings are persisted only when the selection actually changed. This keeps a
            // repeated or echoed event from triggering another save.
            bool changed = ApplySingleProductSelectionInternal(e.ProductId, e.IsSelected);

            // Persist change immediately (no tab switch needed)
            if (changed) {
                // The change is saved right away, so the Scan tab and this tab stay in sync
                // without needing a tab switch.
                PublishSettingsChangedInternal(true);
            }
        }

        #endregion

        #region Command Handlers

        /// <summary>
        /// Open the ConfigMgr App Manager window.
        /// </summary>
        private void OnConfigMgrAppManager() {
            try {
                // The factory runs only when no App Manager window is already open. Otherwise the
                // existing window is focused.
                SingletonWindowManager.ShowOrFocus<ConfigMgrAppManagerView>(
                    () => _subFormFactory.CreateConfigMgrAppManagerView());
            } catch (Exception ex) {
                // Errors are shown to the user instead of being logged, because this runs from a
                // button command.
                MessageDialogService.ShowError(
                    "Error opening ConfigMgr App Manager: " + ex.Message,
                    "Manager Error");
            }
        }
        /// <summary>
        /// Refresh custom products when settings are changed from the cloud portal.
        /// </summary>
        private async void OnCloudConfigUpdated(CloudConfigUpdatedEvent e) {
            // This handler is async void, so any exception escaping it would go unobserved.
            // RefreshCustomProductsAsync catches and reports its own errors.
            var customTreeVm = CustomTree;
            if (customTreeVm != null) {
                this._uiLogger?.LogInformation("Cloud config updated - refreshing custom ConfigMgr applications");
                await RefreshCustomProductsAsync();
            }
        }

        /// <summary>
        /// Runtime refresh of custom products from cloud portal with progress feedback.
        /// </summary>
        private async Task RefreshCustomProductsAsync() {
            var customTree = this.CustomTree;
            // A missing custom tree makes the refresh a no-op, with no progress window shown.
            if (customTree == null) return;

            try {
                // The progress window cannot be cancelled, so the supplied token is not used by
                // the refresh.
                await _progressService.RunAsync(
                    new ProgressOptions {
                        Title = "Refreshing Custom Products",
                        Message = "Loading custom ConfigMgr applications from cloud portal...",
                        IsIndeterminate = true,
                        IsCancelable = false
                    },
                    async (ct) => {
                        var success = await customTree.RefreshCustomProductsAsync();
                        if (success) {
                            this._uiLogger?.LogInformation("Successfully refreshed custom ConfigMgr applications from cloud");
                        } else {
                            this._uiLogger?.LogWarning("Failed to refresh custom ConfigMgr applications - no data returned");
                            // A refresh with no data marks the custom tree as unconfigured and
                            // replaces its empty state with guidance toward the Cloud tab.
                            customTree.IsConfigured = false;
                            customTree.EmptyState.Title = "Custom Products Not Available";
                            customTree.EmptyState.Message = "Unable to load custom products from cloud portal. Please check your cloud connection in the Cloud tab.";
                        }
                    });
            }
            catch (Exception ex) {
                // Exceptions are both logged and shown, while a failure that returns no data is
                // only logged and reflected in the empty state.
                this._uiLogger?.LogError($"Error refreshing custom ConfigMgr applications: {ex.Message}");
                MessageDialogService.ShowError(
                    $"Failed to refresh custom applications: {ex.Message}",
                    "Refresh Error");
            }
        }
        #endregion
    }
}
