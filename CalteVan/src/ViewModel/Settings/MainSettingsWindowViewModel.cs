/*
 * Backs the settings window. The constructor claims a single-window admission slot, wires commands
 * and event subscriptions, starts session acquisition and background checks, then builds the child
 * view models. Child view models are kept in a lookup keyed by instance identifier, and a parallel
 * set records which of them have errors. Views get their data context through that lookup, so a
 * view that is shown again reuses its earlier, possibly edited, view model. The tab-selection
 * properties trigger refreshes or tenant syncs only when a tab becomes selected. Several steps run
 * fire-and-forget and log their own failures rather than throwing.
 */
using AlroRex.Diagnostics;
using AlroRex.ConfigApi;
using AlroRex.ConfigApi.Client;
using AlroRex.ConfigApi.Client.Interfaces;
using AlroRex.ConfigApi.DTOs;
using AlroRex.Events;
using AlroRex.Factories;
using AlroRex.Services;
using AlroRex.Services.Interfaces;
using AlroRex.Settings;
using AlroRex.UI.Services;
using AlroRex.Utilities;
using PelbeFen;
using static PelbeFen.Enums;
using TordeNia.Intune;
using CalteVan.DI;
using CalteVan.Services;
using CalteVan.Services.Interfaces;
using CalteVan.UIResources;
using CalteVan.ViewModel.ConfigMgr;
using CalteVan.ViewModel.Settings.Tabs;
using CalteVan.ViewModel.Wsus;
using velveren.Logger.Extensions;
using System;
using System.Collections.Generic;
using System.ComponentModel;
using System.Linq;
using System.Net.Http;
using System.Threading;
using System.Threading.Tasks;
using System.Timers;
using System.Windows;

namespace CalteVan.ViewModel.Settings
{
    /// <summary>
    /// View model responsible for the settings window.
    /// </summary>
    public partial class MainSettingsWindowViewModel : ViewModelBase
    {
        /// <summary>
        /// DateTime.MinValue stands for "not renewed yet", so the first comparison against it
        /// always counts as overdue.
        /// </summary>
        private DateTime _lastActivityRenewUtc = DateTime.MinValue;

        /// <summary>
        /// Completed to wake the connection monitor. Continuations run asynchronously so the
        /// completing thread does not run them inline.
        /// </summary>
        private volatile TaskCompletionSource<bool> _connectionMonitorWake = new TaskCompletionSource<bool>(TaskCreationOptions.RunContinuationsAsynchronously);

        /// <summary>
        /// Child view models keyed by InstanceIdentifier. Registering an identifier a second time
        /// replaces the earlier entry.
        /// </summary>
        private readonly Dictionary<string, ViewModelBase> _viewModels = new Dictionary<string, ViewModelBase>();

        /// <summary>
        /// Identifiers of registered children whose HasErrors was true when they were last
        /// registered. Entries are removed on unregister.
        /// </summary>
        private readonly HashSet<string> _childrenWithErrors = new HashSet<string>();

        /// <summary>
        /// The four tab-visibility flags start visible. OnTabVisibilityChanged updates the first
        /// three and raises change notification itself, because these auto-properties do not
        /// notify.
        /// </summary>
        public bool WSUSTabVisible { get; set; } = true;

        public bool ConfigMgrTabVisible { get; set; } = true;

        public bool IntuneTabVisible { get; set; } = true;

        public bool CloudTabVisible { get; set; } = true;

        /// <summary>
        /// Starts empty rather than null, so readers can enumerate it before any session data
        /// arrives.
        /// </summary>
        private List<UiSessionInfo> _activeSessions = new List<UiSessionInfo>();

        // Serializes save operations.
        private readonly SemaphoreSlim _saveSemaphore = new SemaphoreSlim(1, 1);

        /// <summary>
        /// An already completed task holding true, so code that awaits the current save before any
        /// save has run gets true at once.
        /// </summary>
        private Task<bool> _currentSaveTask = Task.FromResult(true);

        /// <summary>
        /// Tooltip shown until a reachability check replaces it.
        /// </summary>
        private string _networkStatusTooltip = "Check network endpoint reachability";

        /// <summary>
        /// Starts at DefaultReleaseNotesUri until something assigns a specific link.
        /// </summary>
        private Uri _releaseNotesLinkUrl = DefaultReleaseNotesUri;

        /// <summary>
        /// Resolves the tenant shown on the Intune options tab: the shared tenant, the requested tenant
        /// or the tenant selected on the active Intune tab.
        /// </summary>
        private Tenant ResolveIntuneOptionsTenant(CoreSettings settings)
        {
            // In shared mode, takes the first tenant that has authentication settings at all,
            // whether or not they are properly configured.
            if (_useSharedIntuneOptionsTenant)
            {
                // Returns null when settings, the tenant list or every tenant's authentication
                // settings are null. Null entries in the list are skipped by t?.
                return settings?.IntuneTenants?.FirstOrDefault(t => t?.AuthenticationSettings != null);
            }

            // A requested id that matches no tenant falls through to the active-tab choice below
            // instead of returning null.
            if (_requestedIntuneOptionsTenantId.HasValue)
            {
                var requestedTenant = settings?.IntuneTenants?.FirstOrDefault(t => t.Id == _requestedIntuneOptionsTenantId.Value);
                if (requestedTenant is not null)
                {
                    return requestedTenant;
                }
            }

            // Picks the active tab first and falls back to the other one. With the Updates tenant
            // active and nothing selected on the Updates tab, for example, the Apps tab's
            // selection is returned. The result is null only when neither tab has a selection.
            return _intuneUpdatesTenantIsActive
                ? IntuneUpdatesTabViewModel?.SelectedTenant ?? IntuneAppsTabViewModel?.SelectedTenant
                : IntuneAppsTabViewModel?.SelectedTenant ?? IntuneUpdatesTabViewModel?.SelectedTenant;
        }

        /// <summary>
        /// Looked up by type on every read, so it is null until a WsusOptionsViewModel has been
        /// registered.
        /// </summary>
        public WsusOptionsViewModel WsusOptionsViewModel => GetViewModel<Wsus.WsusOptionsViewModel>();

        public BaseInstallOptionsViewModel BaseInstallOptionsViewModel => GetViewModel<BaseInstallOptionsViewModel>();

        public ConfigMgrBaseScanTabViewModel WsusScanTabViewModel => _wsusScanTabViewModel;

        public ConfigMgrBaseScanTabViewModel ConfigMgrScanTabViewModel => _configMgrScanTabViewModel;

        public bool IsConfigMgrScanTabSelected
        {
            get => _isConfigMgrScanTabSelected;
            set
            {
                // SetProperty returns true only when the value actually changed. A refresh
                // therefore runs only on a false-to-true change, never on deselection or when the
                // same value is set again.
                if (SetProperty(ref _isConfigMgrScanTabSelected, value) && value)
                {
                    RefreshConfigMgrScanTab();
                }
            }
        }

        public bool IsWsusScanTabSelected
        {
            get => _isWsusScanTabSelected;
            set
            {
                if (SetProperty(ref _isWsusScanTabSelected, value) && value)
                {
                    RefreshWsusScanTab();
                }
            }
        }

        public Intune.IntuneScanTabViewModel IntuneAppsScanTabViewModel => _intuneAppsScanTabViewModel;

        public Intune.IntuneScanTabViewModel IntuneUpdatesScanTabViewModel => _intuneUpdatesScanTabViewModel;

        // When the tab is selected, the tab view model is synced to the last selected tenant.
        public bool IsIntuneAppsTabSelected
        {
            get => _isIntuneAppsTabSelected;
            set
            {
                // Selecting the tab syncs its view model to the last selected tenant. A null tab
                // view model is skipped.
                if (SetProperty(ref _isIntuneAppsTabSelected, value) && value)
                {
                    IntuneAppsTabViewModel?.SyncToLastSelectedTenant();
                }
            }
        }

        public bool IsIntuneUpdatesTabSelected
        {
            get => _isIntuneUpdatesTabSelected;
            set
            {
                if (SetProperty(ref _isIntuneUpdatesTabSelected, value) && value)
                {
                    IntuneUpdatesTabViewModel?.SyncToLastSelectedTenant();
                }
            }
        }

        public bool IsIntuneTenantsTabSelected
        {
            get => _isIntuneTenantsTabSelected;
            set => SetProperty(ref _isIntuneTenantsTabSelected, value);
        }

        /// <summary>
        /// Warns if the Intune tenant is not configured and refreshes the Intune Apps Scan tab when the tab is selected.
        /// </summary>
        public bool IsIntuneAppsScanTabSelected
        {
            get => _isIntuneAppsScanTabSelected;
            set
            {
                // The warning is shown first, and the refresh still runs even when the tenant is
                // missing or misconfigured.
                if (SetProperty(ref _isIntuneAppsScanTabSelected, value) && value)
                {
                    WarnIfIntuneNotConfigured(ScanTabTarget.IntuneApps);
                    RefreshIntuneAppsScanTab();
                }
            }
        }

        /// <summary>
        /// Warns if the Intune tenant is not configured and refreshes the Intune Updates Scan tab when the tab is selected.
        /// </summary>
        public bool IsIntuneUpdatesScanTabSelected
        {
            get => _isIntuneUpdatesScanTabSelected;
            set
            {
                if (SetProperty(ref _isIntuneUpdatesScanTabSelected, value) && value)
                {
                    WarnIfIntuneNotConfigured(ScanTabTarget.IntuneUpdates);
                    RefreshIntuneUpdatesScanTab();
                }
            }
        }

        /// <summary>
        /// Shows an error dialog when the Intune Apps / Intune Updates scan tab is opened without a selected tenant
        /// or with a tenant whose authentication settings are not properly configured. The check is logged at
        /// debug level.
        /// </summary>
        private void WarnIfIntuneNotConfigured(ScanTabTarget target)
        {
            // Any target other than IntuneApps is treated as the Updates tab.
            bool isAppsTab = target == ScanTabTarget.IntuneApps;

            var tenant = isAppsTab
                ? IntuneAppsTabViewModel?.SelectedTenant
                : IntuneUpdatesTabViewModel?.SelectedTenant;

            // Returns silently only when the selected tenant's authentication settings report
            // IsProperlyConfigured. A null tenant or null settings falls through to the dialog.
            if (tenant?.AuthenticationSettings?.IsProperlyConfigured() is true)
            {
                return;
            }

            // Uses the friendly name, then the tenant id, then a placeholder. A null tenant yields
            // "(none selected)". A tenant with no authentication settings yields its id as text.
            var tenantName = tenant?.AuthenticationSettings?.FriendlyName ?? tenant?.Id.ToString() ?? "(none selected)";
            var tabName = isAppsTab ? "Intune Apps" : "Intune Updates";

            _uiLogger?.LogDebug($"WarnIfIntuneNotConfigured: {tabName} scan tab opened with misconfigured tenant '{tenantName}'. Showing configuration-required dialog.");

            // A missing tenant and a misconfigured tenant get different messages. No dialog
            // appears when MessageDialogService is null, but the debug log entry is still written.
            MessageDialogService?.ShowError(
                tenant == null
                    ? $"No Intune tenant is selected for {tabName}. Add and configure a tenant on the Intune Options tab before running a scan."
                    : $"The selected Intune tenant ('{tenantName}') is not properly configured. Please check your authentication settings on the {tabName} Options tab before running a scan.",
                "Intune Not Configured");
        }

        private TViewModel GetViewModel<TViewModel>()
            where TViewModel : ViewModelBase
        {
            // Matches by type among the registered values and returns null when none matches. The
            // identifier key plays no part in the lookup.
            return _viewModels.Values.OfType<TViewModel>().FirstOrDefault();
        }

        /// <summary>
        /// Registers the view model into the view-model lookup so it can be retrieved later via
        /// <see cref="GetViewModel{TViewModel}"/>. Shares the dialog and progress services with it and
        /// records whether it currently has errors.
        /// </summary>
        private void RegisterViewModel<TViewModel>(TViewModel viewModel)
            where TViewModel : ViewModelBase
        {
            if (viewModel is null)
            {
                return;
            }

            // Only fills services the child lacks, so a child that brought its own dialog or
            // progress service keeps it.
            if (viewModel.MessageDialogService is null && MessageDialogService is not null)
            {
                viewModel.MessageDialogService = MessageDialogService;
            }

            if (viewModel.ProgressService is null && ProgressService is not null)
            {
                viewModel.ProgressService = ProgressService;
            }

            // The child's InstanceIdentifier keys both the lookup and the error set, so the two
            // stay aligned.
            var identifier = viewModel.InstanceIdentifier;
            _viewModels[identifier] = viewModel;

            // Error state is sampled only at registration time. A later change must arrive some
            // other way, for example through ValidationStateChangedEvent.
            if (viewModel.HasErrors)
            {
                _childrenWithErrors.Add(identifier);
            }
            else
            {
                _childrenWithErrors.Remove(identifier);
            }
        }

        private void UnregisterViewModel<TViewModel>(TViewModel viewModel)
            where TViewModel : ViewModelBase
        {
            if (viewModel is null)
            {
                return;
            }

            string identifier = viewModel.InstanceIdentifier;

            // Removing an identifier that is not registered is a no-op. After that the method
            // still continues.
            if (_viewModels.ContainsKey(identifier))
            {
                _viewModels.Remove(identifier);
            }

            // Apply's state is re-queried only when a child that counted as having errors leaves
            // the set.
            if (_childrenWithErrors.Contains(identifier))
            {
                _childrenWithErrors.Remove(identifier);
                UpdateCommandStates(ApplyCommand);
            }

            // The parent disposes the child here, so an unregistered view model must not be reused
            // afterwards.
            viewModel?.Dispose();
        }

        /// <summary>
        /// Sets the given view's <see cref="FrameworkElement.DataContext"/> to the view-model of type <typeparamref name="TViewModel"/>. If such a view-model does not exist in the lookup, one will be created using the <paramref name="factory"/> method and registered.
        /// </summary>
        /// <typeparam name="TView">Type of the view</typeparam>
        /// <typeparam name="TViewModel">Type of the view-model</typeparam>
        /// <param name="view">The view</param>
        /// <param name="factory">Factory method for creating a possibly non-existent view-model</param>
        private void InitializeView<TView, TViewModel>(TView view, Func<TView, TViewModel> factory)
            where TView : FrameworkElement
            where TViewModel : ViewModelBase
        {
            // The factory runs only when no view model of this type is registered yet. Reopening a
            // view keeps its earlier edits.
            var viewModel = GetViewModel<TViewModel>();

            // Use prior, possibly modified, view model if it exists.
            if (viewModel is null)
            {
                viewModel = factory(view);
                RegisterViewModel(viewModel);
            }

            // The data context is set whether the view model was reused or newly created. A
            // factory that returns null leaves DataContext null, and nothing gets registered.
            view.DataContext = viewModel;
        }

        public MainSettingsWindowViewModel(
            ISubFormFactory subFormFactory,
            ICoreSettingsService coreSettingsService,
            IProgressService progressService,
            IThemeService themeService,
            IEventAggregator eventAggregator,
            IServiceActionClient serviceActionClient,
            IUiSessionClient uiSessionClient,
            UiSessionSignalRClient uiSessionSignalRClient,
            IUiUsageClient uiUsageClient,
            IUsageSessionClient usageSessionClient,
            IMessageDialogService messageDialogService,
            ILoggerFactory loggerFactory,
            ISelfUpdateClient selfUpdateClient,
            IViewPreferenceService viewPreferenceService,
            IFeatureManagerService featureManagerService)
            : base(loggerFactory)
        {
            // Most dependencies are required and throw ArgumentNullException. EventAggregator and
            // themeService are different: EventAggregator may be null, and themeService is checked
            // later, inside the try.
            _subFormFactory = subFormFactory ?? throw new ArgumentNullException(nameof(subFormFactory));
            _coreSettingsService = coreSettingsService ?? throw new ArgumentNullException(nameof(coreSettingsService));
            ProgressService = progressService ?? throw new ArgumentNullException(nameof(progressService));
            EventAggregator = eventAggregator;
            _serviceActionClient = serviceActionClient ?? throw new ArgumentNullException(nameof(serviceActionClient));
            _uiSessionClient = uiSessionClient ?? throw new ArgumentNullException(nameof(uiSessionClient));
            _uiSessionSignalRClient = uiSessionSignalRClient ?? throw new ArgumentNullException(nameof(uiSessionSignalRClient));
            UiUsageClient = uiUsageClient ?? throw new ArgumentNullException(nameof(uiUsageClient));
            UsageSessionClient = usageSessionClient ?? throw new ArgumentNullException(nameof(usageSessionClient));
            _selfUpdateClient = selfUpdateClient ?? throw new ArgumentNullException(nameof(selfUpdateClient));
            // Null when loggerFactory is null, which is why every use of it is null-conditional.
            _UILogger = loggerFactory?.CreateInstance("RallaTix-UI");
            _viewPreferenceService = viewPreferenceService ?? throw new ArgumentNullException(nameof(viewPreferenceService));
            _featureManagerService = featureManagerService ?? throw new ArgumentNullException(nameof(featureManagerService));
            MessageDialogService = messageDialogService ?? throw new ArgumentNullException(nameof(messageDialogService));
            // These two services come from the sub-form factory rather than injection. The session
            // state service may be null, which is handled below.
            _uiSessionStateService = _subFormFactory.Retrieve<IUiSessionStateService>();
            _revisionTracker = _subFormFactory.Retrieve<SettingsRevisionTracker>();

            // The admission check is timed, so its duration appears in the startup log.
            var startupLogger = StartupTimer.TryCreateLogger(loggerFactory);

            bool admitted;
            using (StartupTimer.Measure(startupLogger, "UI.MainVM.Admission"))
            {
                admitted = TryAdmitSettingsWindow();
            }

            // When admission fails, nothing has been claimed, so the exception is thrown before
            // the try block and no release is attempted.
            if (!admitted)
            {
                throw new SettingsWindowAlreadyOpenException("Another instance of the settings window is already open.");
            }

            // Every step after admission is covered. Any exception releases the admission slot
            // before rethrowing, so a failed construction does not block later settings windows.
            try
            {
                // Snapshot of the settings at open time, kept as a baseline for later comparison.
                _smsSettingsBaseline = SmsSettingsSnapshot.Capture(_coreSettingsService.GetCoreSettings());

                // The theme commands read _themeService when they execute, not when they are
                // created, so assigning it a few lines later is enough.
                SaveCommand = new DelegateCommand(async () => await OnOkAsync(), CanExecuteOk);
                CancelCommand = new DelegateCommand(BeginDiscardAndClose);
                ApplyCommand = new DelegateCommand(async () => await OnApplyAsync(), CanExecuteApply);
                ToggleThemeCommand = new DelegateCommand(ToggleTheme);
                SwitchToTenantsCommand = new DelegateCommand(() =>
                {
                    ShowTenantOptionsDrillIn = false;
                    IsIntuneTenantsTabSelected = true;
                });
                SetLightThemeCommand = new DelegateCommand(() => _themeService.SetTheme(AppTheme.Light));
                SetDarkThemeCommand = new DelegateCommand(() => _themeService.SetTheme(AppTheme.Dark));
                SetHCThemeCommand = new DelegateCommand(() => _themeService.SetTheme(AppTheme.HighContrast));
                SetLightHAThemeCommand = new DelegateCommand(() => _themeService.SetTheme(AppTheme.LightHA));
                SetDarkHAThemeCommand = new DelegateCommand(() => _themeService.SetTheme(AppTheme.DarkHA));
                CycleThemeCommand = new DelegateCommand(CycleTheme);
                LikeFeedbackCommand = new DelegateCommand(() => OpenFeedback("Like"));
                DislikeFeedbackCommand = new DelegateCommand(() => OpenFeedback("Dislike"));
                SuggestionFeedbackCommand = new DelegateCommand(() => OpenFeedback("Suggestion"));
                TakeoverSessionCommand = new DelegateCommand(() => OnTakeoverSession(false), CanTakeoverSession);
                ShowSessionInfoCommand = new DelegateCommand(OnShowSessionInfo);
                ShowPermissionsCommand = new DelegateCommand(OnShowPermissions);
                ShowNetworkReachabilityCommand = new DelegateCommand(OnShowNetworkReachability);
                NavigateToAboutTabCommand = new DelegateCommand(OnNavigateToAboutTab);

                // A null themeService throws here, inside the try, so the admission slot is
                // released.
                _themeService = themeService ?? throw new ArgumentNullException(nameof(themeService));

                // Publishes this window's session state through a static, so code without a
                // reference to this view model can consult it.
                ReadOnlySessionGuard.Current = _uiSessionStateService;

                // The prerequisite flag is copied once at startup and afterwards kept current
                // through the changed event.
                if (_uiSessionStateService != null)
                {
                    _uiSessionStateService.WsusPrerequisiteMissingChanged += OnWsusPrerequisiteMissingChanged;
                    IsWsusPrerequisiteMissing = _uiSessionStateService.IsWsusPrerequisiteMissing;
                }

                DetermineVisibility();

                // Acquisition starts without being awaited. Its task decides below whether startup
                // notifications run now or later.
                var sessionAcquisitionTask = AcquireSessionLockAsync();

                _UILogger?.LogInformation(VersionLogFormatter.Format("UI Opened", "UI", GetLocalUiVersion()));

                // Both calls run on the thread pool without being awaited, so a slow network does
                // not delay opening the window.
                Task.Run(() => ReportUiOpenedAsync());
                Task.Run(() => CheckNetworkReachabilityAsync(false));

                SubscribeToEvent<CoreSettingsSavedEvent>(OnCoreSettingsSaved);
                SubscribeToEvent<SettingsChangedEvent>(OnSettingsChanged);
                SubscribeToEvent<ValidationStateChangedEvent>(OnValidationStateChanged);
                SubscribeToEvent<RequestSettingsSaveEvent>(OnRequestSettingsSave);
                // The async handler catches every exception and logs it, so a sync failure does
                // not escape through the event aggregator. ConfigureAwait(true) returns to the
                // captured context after the sync.
                SubscribeToEvent<SyncNowEvent>(async e =>
                {
                    try
                    {
                        await SyncNowAsync().ConfigureAwait(true);
                    }
                    catch (Exception ex)
                    {
                        _UILogger?.LogException("Unhandled error handling SyncNowEvent: " + ex.Message, ex);
                    }
                });
                SubscribeToEvent<ThemeChangedEventArgs>(OnThemeChanged);
                SubscribeToEvent<UpdateTabVisibilityEvent>(OnTabVisibilityChanged);
                SubscribeToEvent<UiSessionReleasedEvent>(OnSessionReleased);
                SubscribeToEvent<UiSessionTakenOverEvent>(OnSessionTakenOver);
                SubscribeToEvent<UiSettingsAppliedEvent>(OnSettingsAppliedByOtherSession);
                SubscribeToEvent<FeaturesRefreshedEvent>(OnFeaturesRefreshed);
                SubscribeToEvent<NewVersionAvailableEvent>(OnNewVersionAvailable);
                SubscribeToEvent<ServiceUpdateStartingEvent>(OnServiceUpdateStarting);
                SubscribeToEvent<ServiceRestartStartingEvent>(OnServiceRestartStarting);
                SubscribeToEvent<ServiceReconnectedEvent>(OnServiceReconnected);
                SubscribeToEvent<PreviewBuildPreferenceChangedEvent>(OnPreviewBuildPreferenceChanged);

                // Child view models are created after all subscriptions are in place, so events
                // they publish while initializing are already handled.
                using (StartupTimer.Measure(startupLogger, "UI.MainVM.InitializeChildViewModels"))
                {
                    InitializeChildViewModels();
                }

                // Done after the children exist, so Apply's state can follow their change
                // tracking.
                RegisterChangeTrackingDependentCommands(ApplyCommand);

                using (StartupTimer.Measure(startupLogger, "UI.MainVM.StartupNotifications"))
                {
                    // When acquisition has already finished, notifications are shown
                    // synchronously. Otherwise they wait for it, and the stored task keeps that
                    // continuation reachable.
                    if (sessionAcquisitionTask.IsCompleted)
                    {
                        ShowStartupNotificationsIfNeeded();
                    }
                    else
                    {
                        _startupNotificationsTask = ShowStartupNotificationsAfterSessionAcquisitionAsync(sessionAcquisitionTask);
                    }
                }
            }
            catch
            {
                // Frees the single-window slot claimed by TryAdmitSettingsWindow. The original
                // exception is rethrown unchanged.
                ReleaseSettingsWindowAdmission();
                throw;
            }
        }

        private void OnThemeChanged(ThemeChangedEventArgs e)
        {
            // Names are passed as strings. Each theme-dependent property is raised, so bindings
            // re-read the theme name, tooltip and every IsXTheme flag.
            RaisePropertyChanged("CurrentThemeName");
            RaisePropertyChanged("ThemeTooltip");
            RaisePropertyChanged("IsLightTheme");
            RaisePropertyChanged("IsDarkTheme");
            RaisePropertyChanged("IsHighContrastTheme");
            RaisePropertyChanged("IsLightHATheme");
            RaisePropertyChanged("IsDarkHATheme");
        }

        private void OnTabVisibilityChanged(UpdateTabVisibilityEvent e)
        {
            // Tab values not listed are ignored, and no notification is raised for them.
            switch (e.Tab)
            {
                case MainFormTab.WsusUpdates:
                    WSUSTabVisible = e.IsVisible;
                    RaisePropertyChanged(nameof(WSUSTabVisible));
                    break;
                case MainFormTab.ConfigMgrApplications:
                    ConfigMgrTabVisible = e.IsVisible;
                    RaisePropertyChanged(nameof(ConfigMgrTabVisible));
                    break;
                // Both Intune tabs share one flag, so hiding either tab hides the pair. Tenant-tab
                // visibility is notified as well.
                case MainFormTab.IntuneApplications:
                case MainFormTab.IntuneUpdates:
                    IntuneTabVisible = e.IsVisible;
                    RaisePropertyChanged(nameof(IntuneTabVisible));
                    RaisePropertyChanged("IntuneTenantsTabVisible");
                    break;
            }
        }

        private void OnRequestSettingsSave(RequestSettingsSaveEvent @event)
        {
            // The save task is attached to the event, so the publisher can await whether the
            // pending settings were saved.
            @event.SetSaveTask(HandleSettingsSaveRequestAsync(@event));
        }

        private Task<bool> HandleSettingsSaveRequestAsync(RequestSettingsSaveEvent @event)
        {
            // The event's contents are not used. Every request simply saves whatever is pending.
            return SavePendingSettingsAsync();
        }

        private void OnCoreSettingsSaved(CoreSettingsSavedEvent @event)
        {
            _uiLogger?.LogDebug("[TenantOp] MainSettingsWindowVM.OnCoreSettingsSaved START");

            // Fire-and-forget. The called method catches and logs its own failures, so the
            // discarded task cannot fault silently.
            _ = LogVersionsOnSettingsSavedAsync();

            var settings = _coreSettingsService.GetCoreSettings();
            // True only on the transition from trial to non-trial. With the stored flag true and
            // the saved setting false, the cloud view model is refreshed. Two consecutive
            // non-trial saves do nothing.
            bool changedFromTrialToValid = _previousUseTrialCatalog && !settings.UseTrialCatalog;

            DetermineVisibility();

            if (changedFromTrialToValid)
            {
                _uiLogger?.LogDebug("[TenantOp] MainSettingsWindowVM: License changed from trial to valid - refreshing CloudViewModel");
                // Visibility has already been recomputed before this refresh.
                RefreshCloudViewModel();
            }

            _uiLogger?.LogDebug("[TenantOp] MainSettingsWindowVM.OnCoreSettingsSaved END");
        }

        private async Task LogVersionsOnSettingsSavedAsync()
        {
            try
            {
                var uiVersion = GetLocalUiVersion();
                string serviceVersion = null;

                try
                {
                    // ConfigureAwait(false) is fine here because only logging follows, and logging
                    // does not need the UI thread.
                    var status = await _selfUpdateClient.GetStatusAsync().ConfigureAwait(false);
                    serviceVersion = status?.ServiceVersion;
                }
                catch (Exception ex)
                {
                    _UILogger?.LogDebug("Unable to read service version for settings-saved log: " + ex.Message);
                }

                // Covers both a failed status call and a status without a service version.
                if (string.IsNullOrEmpty(serviceVersion))
                {
                    // With a UI version V, the service line is logged as "V (fallback: ui
                    // version)", so the log still shows which value was used.
                    serviceVersion = $"{uiVersion} (fallback: ui version)";
                }

                _UILogger?.LogInformation(VersionLogFormatter.Format("Settings Saved", "Service", serviceVersion));
                _UILogger?.LogInformation(VersionLogFormatter.Format("Settings Saved", "UI", uiVersion));
            }
            catch (Exception ex)
            {
                // Catches anything the outer logging throws, so the discarded task never ends
                // faulted.
                _UILogger?.LogException("while logging versions on settings saved", ex);
            }
        }

        private void ShowStartupNotificationsIfNeeded()
        {
            // The preview notice is shown before the version-upgrade notice.
            ShowPrivatePreviewNotificationIfNeeded();
            ShowVersionUpgradedNotificationIfNeeded();
        }

        private async Task ShowStartupNotificationsAfterSessionAcquisitionAsync(Task sessionAcquisitionTask)
        {
            try
            {
                // A failed or cancelled acquisition is swallowed. ConfigureAwait(true) returns to
                // the captured context so the notifications are shown from there.
                await sessionAcquisitionTask.ConfigureAwait(true);
            }
            catch
            {
                // Notifications are shown even when acquiring the session failed.
            }

            // Runs after acquisition whether it succeeded or not.
            ShowStartupNotificationsIfNeeded();
        }

        private void ShowPrivatePreviewNotificationIfNeeded()
        {
        }
    }
}
