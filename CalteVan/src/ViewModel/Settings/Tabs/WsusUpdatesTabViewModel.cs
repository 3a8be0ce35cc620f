using AlroRex.Events;
using AlroRex.Factories;
using AlroRex.Factories.Interfaces;
using AlroRex.Repositories.Interfaces;
using AlroRex.Services.Interfaces;
using AlroRex.Settings;
using AlroRex.UI.Services;
using static PelbeFen.Enums;
using TordeNia;
using TordeNia.Configuration;
using CalteVan.DI;
using CalteVan.Properties;
using CalteVan.Services;
using CalteVan.UIResources;
using CalteVan.View;
using CalteVan.ViewModel.ProductTree;
using CalteVan.ViewModel.Settings.Tabs.DataLoaders;
using velveren.Logger.Extensions;
using System;
using System.Collections.Generic;
using System.Linq;
using System.Threading;
using System.Threading.Tasks;
using System.Windows.Input;

namespace CalteVan.ViewModel.Settings.Tabs
{
    /// <summary>
    /// Settings tab for WSUS publishing. Publishing turns on only after a connectivity probe
    /// succeeds, and selections are kept in step with the Scan tab through the shared event
    /// aggregator.
    /// </summary>
    public class WsusUpdatesTabViewModel : ProductTreeTabViewModelBase
    {
        private readonly IWsusService _wsusService;

        /// <summary>
        /// Generation counter for asynchronous WSUS publishing changes. Every attempt to turn
        /// publishing on or off claims a generation number, and the result of the connectivity
        /// probe is only applied when its generation is still the newest one, so a completed
        /// probe that has been overtaken can never re-apply a stale 'enabled' state.
        /// </summary>
        private int _publishingChangeSequence;

        /// <summary>
        /// The pending 'turn publishing on' operation started when WSUS publishing was switched
        /// on, or <see cref="Task.CompletedTask"/> when there is none. Lets tests await it;
        /// production code never waits on it.
        /// </summary>
        private Task _pendingPublishingChange = Task.CompletedTask;

        /// <summary>
        /// WSUS Updates tab. Updatable applications are sourced from the public catalog.
        /// Inherits all tree rendering, loading and state from
        /// <see cref="ProductTreeTabViewModelBase"/>.
        /// </summary>
        public WsusUpdatesTabViewModel(
            IWsusService wsusService,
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
            IIconCacheService iconCacheService = null,
            IViewPreferenceService viewPreferenceService = null,
            ILoggerFactory loggerFactory = null) : base(
                coreSettingsService, subFormFactory, packageRepository, 
                contextMenuFactory, contextMenuService, featureManagerService,
                eventAggregator, validationService, productMatchingService, productCopyService,
                messsageDialogService, filterViewModelFactory,
                iconCacheService, viewPreferenceService, loggerFactory)
        {
            _wsusService = wsusService ?? throw new ArgumentNullException(nameof(wsusService));

            AddTree(ProductType.WsusUpdate, "WSUS Updates", "Select updates to publish to WSUS",
                dataLoaderFactory.CreatePublicCatalogLoader(ProductType.WsusUpdate));
            ImportCVEIds = new DelegateCommand(async () => await OnImportCVEIDs(),
                () => !IsLoading);

            // Hide the tree initially - it will be shown when WSUS publishing is enabled
            IsProductTreeVisible = false;
            
            // Subscribe to tree selection changes from the Scan Targets tab
            EventAggregator.Subscribe<ScanProductSelectionChangedEvent>(OnScanProductSelectionChanged);
        }

        public override string TabTitle => "WSUS Updates";
        public override string TabDescription => "Select updates to publish to WSUS";
        public override string FeatureName => "WSUS";
        
        /// <summary>
        /// Opt WSUS back into the pre-states-refactor display baseline. 
        /// </summary>
        protected override bool ShowMetadataStateInTree => true;
        
        /// <summary>
        /// Whether WSUS publishing is enabled. This is persisted across app restarts via CoreSettings.EnableWsusUpdates.
        /// When changed, this raises PropertyChanged and toggles tree visibility.
        /// </summary>
        public override bool IsPublishingEnabled
        {
            get
            {
                var settings = _coreSettingsService.GetCoreSettings();
                // Publishing counts as on only while the feature itself is not disabled, even if
                // the stored flag is true.
                return settings.EnableWsusUpdates && !settings.DisableWsusFeature;
            }
            set
            {
                // Claim a new generation for every attempt to change the state, so any probe still
                // in flight is recognised as stale even if it completes after the user has flipped
                // the switch back.
                var changeSequence = Interlocked.Increment(ref _publishingChangeSequence);

                // Read before the off check so the 'already on' test below sees the current stored
                // flag. Turning off never reads it, because SetPublishingEnabled does its own
                // comparison.
                var settings = _coreSettingsService.GetCoreSettings();

                if (!value)
                {
                    // Turning publishing off needs no connectivity check.
                    SetPublishingEnabled(false);
                    return;
                }

                // Already on - nothing to do, and no WSUS probe to run.
                if (settings.EnableWsusUpdates)
                {
                    return;
                }

                // Turning publishing ON must be gated on the WSUS service actually answering,
                // otherwise Save would persist 'enabled' in a state that can never publish.
                _pendingPublishingChange = ConfirmWsusReachableAsync(changeSequence);
            }
        }

        /// <summary>
        /// The pending 'turn WSUS publishing on' operation, when one was started by switching
        /// <see cref="IsPublishingEnabled"/> on; otherwise a completed task. Exists so tests can
        /// await it deterministically instead of sleeping, and production code never blocks on it.
        /// </summary>
        internal Task PendingPublishingChange => _pendingPublishingChange;

        /// <summary>
        /// Asks the WSUS service whether it can actually be reached, and only then turns WSUS
        /// publishing on. The reachability check runs off the UI thread, but the state change and
        /// the tab initialisation it triggers are marshalled back onto it.
        /// </summary>
        /// <param name="changeSequence">
        /// The generation this attempt was given by the setter. The result is ignored if a newer
        /// attempt has superseded it by the time the probe completes.
        /// </param>
        private async Task ConfirmWsusReachableAsync(int changeSequence)
        {
            bool connected;
            try
            {
                // The context is not captured; the result is marshalled back onto the UI
                // dispatcher by ApplyProbeResultAsync.
                connected = await _wsusService.IsConnected().ConfigureAwait(continueOnCapturedContext: false);
            }
            catch (Exception ex)
            {
                _uiLogger?.LogWarning($"The WSUS connectivity check failed, so WSUS publishing was not enabled: {ex.Message}");
                // A thrown probe is treated like a failed one. The result still goes through
                // ApplyProbeResultAsync, so the switch is reset and the error dialog shown.
                connected = false;
            }

            // This always runs, even on failure, so a failed attempt still gets its generation
            // check and its UI reset.
            await ApplyProbeResultAsync(changeSequence, connected).ConfigureAwait(continueOnCapturedContext: false);
        }

        /// <summary>
        /// Applies the outcome of a WSUS reachability probe on the UI thread. A stale result (a
        /// newer change request arrived while the probe was running) is discarded.
        /// </summary>
        private Task ApplyProbeResultAsync(int changeSequence, bool connected)
        {
            // With no dispatcher, or when already on the UI thread, the result is applied inline
            // and the returned task is already complete.
            if (_uiDispatcher is not null && !_uiDispatcher.CheckAccess())
            {
                // Return the Task so callers can observe completion; BeginInvoke's DispatcherOperation
                // is not awaitable on its own.
                return _uiDispatcher.BeginInvoke(new Action(ApplyProbeResult)).Task;
            }

            ApplyProbeResult();
            return Task.CompletedTask;

            void ApplyProbeResult()
            {
                // Superseded: a newer change request has taken this attempt's place. Whatever it
                // resolves to is what the state should now reflect.
                if (changeSequence != Interlocked.CompareExchange(ref _publishingChangeSequence, 0, 0))
                {
                    return;
                }

                if (connected)
                {
                    SetPublishingEnabled(true);

                    // Enabling publishing for the first time is what triggers the tab's data load.
                    // The load is started without being awaited.
                    if (!IsInitialized)
                    {
                        _ = LoadDataAsync();
                    }
                    return;
                }

                _uiLogger?.LogWarning("WSUS publishing was enabled but WSUS is not reachable. Turning WSUS publishing back off.");
                // Forced because the stored flag is usually already false here. The notification
                // makes the toggle, which the user flipped on, snap back off.
                SetPublishingEnabled(false, forceNotification: true);

                MessageDialogService?.ShowError(
                    Resources.Err_UnableToConnectToWsus,
                    "Unable to Connect to WSUS");
            }
        }

        /// <summary>
        /// Single point where the WSUS publishing flag is written back to <see cref="CoreSettings"/>.
        /// </summary>
        private void SetPublishingEnabled(bool value, bool forceNotification = false)
        {
            var settings = _coreSettingsService.GetCoreSettings();
            bool changed = settings.EnableWsusUpdates != value;

            // A repeat call with the same value does nothing unless forceNotification is set. This
            // keeps settings-changed events from firing for no-ops.
            if (!changed && !forceNotification)
            {
                return;
            }

            settings.EnableWsusUpdates = value;
            // Raise the property so the UI updates the toggle button state.
            RaisePropertyChanged(nameof(IsPublishingEnabled));
            // Also raise IsProductTreeVisible since it's bound to IsPublishingEnabled
            RaisePropertyChanged(nameof(IsProductTreeVisible));
            // IsProductTreeEnabled also depends on IsPublishingEnabled
            RaisePropertyChanged(nameof(IsProductTreeEnabled));

            // Tell the hosting settings view the shared CoreSettings changed, but only when the
            // flag actually flipped - a forced notification with no change leaves Save disabled.
            if (changed)
            {
                PublishSettingsChanged();
            }
        }

        public override string DisplayName => "WSUS Updates";
        protected override ProductType[] SupportedProductTypes => new[] { ProductType.WsusUpdate };
        protected override SupportedProductTarget SupportedProductTarget => SupportedProductTarget.WSUS;
        protected override ScanTabTarget? ScanTabTarget => PelbeFen.Enums.ScanTabTarget.Wsus;
        protected override bool UseProgramDataForLogging => false;

        protected override async Task<ConfigurationResult> CheckConfigurationAsync()
        {
            try
            {
                // The license check comes first, so an unlicensed tab never contacts WSUS.
                if (!await _featureManagerService.GetFeatureEnablement(FeatureFlags.AllowWsusPublishing))
                    return ConfigurationResult.LicenseRestricted("Your current license does not include WSUS publishing capabilities.", "https://vendor.example/pricing");

                // This cannot be true here because the constructor throws on a null service. The
                // check only matters if the field is replaced later.
                if (_wsusService is null)
                {
                    return ConfigurationResult.ServiceNotConfigured(
                        "WSUS service is unavailable. Please restart the application.",
                        ConfigurationTarget.Wsus);
                }

                // This is awaited with the captured context, unlike the toggle probe, so the
                // result returns to the caller's thread.
                var isConnected = await _wsusService.IsConnected();
                if (!isConnected)
                {
                    return ConfigurationResult.ServiceNotConfigured(
                        "WSUS is not connected. Please ensure WSUS is installed and running on this machine. " +
                        "Visit the RallaTix documentation for setup guidance.",
                        documentationUrl: "https://docs.vendor.example/ui-doc-wsus-setup");
                }

                return ConfigurationResult.Success();
            }
            catch (Exception ex)
            {
                _uiLogger?.LogException("while checking WSUS configuration", ex);
                return ConfigurationResult.Error("An error occurred while checking WSUS configuration.");
            }
        }

        protected override void OnNavigateToOptions()
        {
            try
            {
                EventAggregator.Publish(new NavigateToSettingsTabEvent(NavigateToSettingsTabEvent.TargetTab.WsusOptions, "Configure WSUS settings"));
            }
            catch (Exception ex)
            {
                _uiLogger?.LogException("navigating to WSUS options", ex);
            }
        }

        public ICommand ImportCVEIds { get; }

        public override async Task LoadDataAsync()
        {
            await base.LoadDataAsync();
        }

        public override async Task RefreshAsync()
        {
            var coreSettings = _coreSettingsService.GetCoreSettings();
            // A null settings object or null list is treated as an empty pattern list rather than
            // an error.
            var currentAppsForMatching = coreSettings?.UpdatableApplications ?? new List<SearchPattern>();

            await PerformFullRefreshAsync(_productMatchingService, 
                currentAppsForMatching, 
                () => InitializeTreeByProductTypeAsync(ProductType.WsusUpdate),
                "WSUS Updates tab");
        }

        public override void SetSettings(CoreSettings settings)
        {
            // Each guard below returns without touching settings. A tree or vendor list that has
            // not loaded yet must not be read as "nothing selected" and wipe the saved list.
            if (settings is null || settings.UpdatableApplications is null)
            {
                _uiLogger?.LogWarning("SetSettings called with null settings or UpdatableApplications");
                return;
            }

            if (PublicTree?.BindingViewModel == null)
            {
                _uiLogger?.LogDebug("PublicTree not initialized for WSUS Updates tab");
                return;
            }

            if (Vendors is null || !Vendors.Any())
            {
                _uiLogger?.LogDebug("No vendors loaded for WSUS Updates tab");
                return;
            }

            try
            {
                // Complete any in-progress edits before extracting products
                FlushOverlayToProducts();

                // Stamp the parsed default RCO onto each vendor and store in rcoOverlay
                try
                {
                    // A failure to resolve the all-vendor defaults is logged and skipped. The
                    // per-vendor stamping and the product sync still run.
                    var allVendorsRco = _rcoResolver.ResolveForAllVendors(PrimaryProductType, GetTenantId());
                    StampAndStoreAllVendorsRco(settings.DefaultRightClickOptionsForWsus, allVendorsRco);
                }
                catch (Exception ex)
                {
                    _uiLogger?.LogException("while setting default right-click options for WSUS Updates", ex);
                }

                var newUpdatableApps = new List<SearchPattern>();

                foreach (var vendor in Vendors)
                {
                    // Stamp the parsed default RCO onto this vendor and store in rcoOverlay
                    StampAndStoreVendorRco(settings.DefaultRightClickOptionsForWsus, vendor,
                        _rcoResolver.ResolveForVendor(PrimaryProductType, GetTenantId(), vendor.Name, vendor.VendorId));

                    // Include vendors with products that are enabled OR excluded from auto-enroll OR have additional configurations (v3.25+)
                    var hasSelectedProducts = vendor.Products.Any(p => p.Enabled || p.RightClickOptions.ExcludedFromAutoEnroll || (p.AdditionalConfigurations?.Count > 0));
                    if (hasSelectedProducts)
                    {
                        // Flatten product + additional configurations (v3.25+) to List<SearchPattern>.
                        foreach (var product in vendor.Products)
                        {
                            // Diagnostic per-product logging - logs product name, GUID,
                            // configuration count, and config GUIDs.
                            if (product.AdditionalConfigurations?.Count > 0)
                            {
                                _uiLogger?.LogDebug($"WsusUpdatesTabViewModel.SetSettings: product='{product.Name}' ({product.ProductId:D}) has {product.AdditionalConfigurations.Count} configuration(s): " +
                                    string.Join(", ", product.AdditionalConfigurations.Select(c =>
                                        $"[configId={c.ConfigId:D} Name='{c.Name}' Enabled={c.Enabled} RCO.CustomName='{c.RightClickOptions?.CustomName}']")));
                            }

                            // Base pattern for the product itself - include if enabled or excluded from auto-enroll
                            if (product.Enabled || product.RightClickOptions.ExcludedFromAutoEnroll)
                            {
                                try
                                {
                                    var pattern = new SearchPattern(product);
                                    pattern.Vendor = vendor.Name;
                                    pattern.ExcludedFromAutoEnroll = product.RightClickOptions.ExcludedFromAutoEnroll;
                                    pattern.IsResolvedSnapshot = true;
                                    newUpdatableApps.Add(pattern);
                                }
                                catch (Exception ex)
                                {
                                    _uiLogger?.LogError($"setting settings from UI for product {product.Name}: {ex.Message}");
                                }
                            }

                            // Pattern per additional configuration
                            if (product.AdditionalConfigurations is not null)
                            {
                                foreach (var config in product.AdditionalConfigurations)
                                {
                                    try
                                    {
                                        var configPattern = new SearchPattern(product, config);
                                        configPattern.Vendor = vendor.Name;
                                        newUpdatableApps.Add(configPattern);
                                    }
                                    catch (Exception ex)
                                    {
                                        _uiLogger?.LogError($"setting settings from UI for configuration '{config.Name}' of product {product.Name}: {ex.Message}");
                                    }
                                }
                            }
                        }
                    }

                    // Vendors without selected products add no entries.
                }

                // Check for silent shrink before overwriting
                var isShrink = ShouldPreserveAgainstSilentShrink(
                    PrimaryProductType,
                    settings.UpdatableApplications.Select(p => p.ProductId),
                    newUpdatableApps.Select(p => p.ProductId),
                    "WSUS updatable applications");

                // Update the actual CoreSettings with the already-built patterns
                if (!isShrink)
                {
                    // The list is cleared and refilled in place rather than replaced, so other
                    // holders of this settings list see the new contents.
                    settings.UpdatableApplications.Clear();
                    foreach (var pattern in newUpdatableApps)
                    {
                        settings.UpdatableApplications.Add(pattern);
                    }
                    _uiLogger?.LogDebug($"Synced {settings.UpdatableApplications.Count} enabled products for WSUS Updates");
                }

                // The overlay is cleared even when a shrink kept the old list, so the next sync
                // starts from fresh stamps.
                _rcoOverlay.Clear();
            }
            catch (Exception ex)
            {
                _uiLogger?.LogException("syncing WSUS settings", ex);
            }
        }

        protected override void UpdateSelectedCount()
        {
            if (PublicTree?.BindingViewModel is not null)
            {
                // Once the tree exists it is the source of the count. Before that, the count falls
                // back to saved patterns that are not excluded from auto-enroll.
                SelectedCount = PublicTree.BindingViewModel.SelectedCount;
            }
            else
            {
                var coreSettings = _coreSettingsService.GetCoreSettings();
                if (coreSettings?.UpdatableApplications is not null)
                {
                    SelectedCount = coreSettings.UpdatableApplications.Count(p => !p.ExcludedFromAutoEnroll);
                }
            }
        }

        protected override List<SearchPattern> GetSearchPatterns()
        {
            var coreSettings = _coreSettingsService.GetCoreSettings();
            return coreSettings?.UpdatableApplications ?? new List<SearchPattern>();
        }

        protected override void AdvancedFilter_FilterChanged(object sender, FilterChangedEventArgs e)
        {
            RefreshTreeForFilterChange(PublicTree, e);
        }

        // ---- Scan tab tree sync ----

        private void OnScanProductSelectionChanged(ScanProductSelectionChangedEvent e)
        {
            if (e.Target != PelbeFen.Enums.ScanTabTarget.Wsus)
                return;

            // The settings-changed event is published only when the selection was actually applied
            // to a tree product.
            if (ApplySingleProductSelectionInternal(e.ProductId, e.IsSelected))
            {
                PublishSettingsChangedInternal();
            }
        }

        private async Task OnImportCVEIDs()
        {
            try
            {
                // Use singleton pattern to show or focus existing wizard
                SingletonWindowManager.ShowOrFocus(() => _subFormFactory.CreateCveImportWizard(Vendors?.ToList(), _cancellationToken));
            }
            catch (Exception ex)
            {
                MessageDialogService.ShowError($"Error showing CVE Import wizard: {ex.Message}", "Import Error");
            }
        }
    }
}
