/*
 * Part of the main settings window view model. It keeps child view models in a dictionary keyed by
 * instance identifier and records which children report validation errors, so the Apply command
 * can be re-evaluated. Selecting a tab can refresh a scan tab, sync an Intune tab to a tenant, or
 * warn about an unconfigured tenant. The constructor claims the single settings-window admission,
 * then builds commands, subscribes to aggregator events and creates the children, and gives the
 * admission back if any of that throws. Startup notifications wait for the session lock attempt,
 * and the welcome dialog is chosen by comparing installer and last-seen versions with the running
 * assembly version.
 */
using AlroRex.Services.Interfaces;
using CalteVan.UIResources;
using System;
using System.Threading.Tasks;
using CalteVan.DI;
using CalteVan.ViewModel.ConfigMgr;
using CalteVan.ViewModel.Intune;
using System.Collections.Generic;
using AlroRex.Events;
using Newtonsoft.Json;
using velveren.Logger;
using velveren.Logger.Extensions;
using System.Reflection;
using System.Threading;
using System.Windows;
using CalteVan.Services;
using CalteVan.Services.Interfaces;
using AlroRex.ConfigApi.Client.Interfaces;
using AlroRex.Diagnostics;
using AlroRex.UI.Services;
using PelbeFen;
using static PelbeFen.Enums;
using System.Linq;
using AlroRex.Factories;
using AlroRex.ConfigApi;
using System.ComponentModel;
using AlroRex.Utilities;
using AlroRex.ConfigApi.Client;
using AlroRex.ConfigApi.DTOs;
using AlroRex.Settings;
using TordeNia.Intune;



#nullable disable
namespace CalteVan.ViewModel.Settings
{
    /// <summary>
    /// ViewModel for the main Settings window.
    /// Manages visibility of all child view models and tab configuration.
    /// </summary>
    public partial class MainSettingsWindowViewModel : ViewModelBase
    {
        #region property Access Helpers

        /// <summary>
        /// Looked up among the registered children on every read, so it is null until a
        /// BaseInstallOptionsViewModel has been registered.
        /// </summary>
        public BaseInstallOptionsViewModel BaseInstallOptionsViewModel => GetViewModel<BaseInstallOptionsViewModel>();

        #endregion

        #region property changed handlers

        /// <summary>
        /// Exposes the backing field directly; nothing here creates or registers the view model
        /// behind it.
        /// </summary>
        public ConfigMgrBaseScanTabViewModel WsusScanTabViewModel => _wsusScanTabViewModel;

        // ConfigMgr Scan Tab ViewModels
        public ConfigMgrBaseScanTabViewModel ConfigMgrScanTabViewModel => _configMgrScanTabViewModel;

        /// <summary>
        /// Selecting the ConfigMgr scan tab refreshes it only when the stored flag actually changes
        /// and the new value is true; deselecting does nothing beyond storing the flag.
        /// </summary>
        public bool IsConfigMgrScanTabSelected
        {
            get => _isConfigMgrScanTabSelected;
            set
            {
                // Both conditions are needed: the SetProperty result avoids refreshing again when
                // the same value is set twice, and the value check skips the refresh when the tab
                // is deselected.
                if (SetProperty(ref _isConfigMgrScanTabSelected, value, "IsConfigMgrScanTabSelected") && value)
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
                // Same pattern as the ConfigMgr tab: a refresh runs only on a change to true.
                if (SetProperty(ref _isWsusScanTabSelected, value, "IsWsusScanTabSelected") && value)
                {
                    RefreshWsusScanTab();
                }
            }
        }

        // Intune Scan Tab ViewModels
        public IntuneScanTabViewModel IntuneAppsScanTabViewModel => _intuneAppsScanTabViewModel;
        public IntuneScanTabViewModel IntuneUpdatesScanTabViewModel => _intuneUpdatesScanTabViewModel;

        // Track which tab is currently visible for lazy initialization
        public bool IsIntuneAppsTabSelected
        {
            get => _isIntuneAppsTabSelected;
            set
            {
                // The sync below runs on every change of this flag to true, not only the first
                // time the tab is shown; a null tab view model is skipped.
                if (SetProperty(ref _isIntuneAppsTabSelected, value, "IsIntuneAppsTabSelected") && value)
                {
                    // Sync Apps tab to the active session's tenant when tab is first shown
                    IntuneAppsTabViewModel?.SyncToLastSelectedTenant();
                }
            }
        }

        public bool IsIntuneUpdatesTabSelected
        {
            get => _isIntuneUpdatesTabSelected;
            set
            {
                if (SetProperty(ref _isIntuneUpdatesTabSelected, value, "IsIntuneUpdatesTabSelected") && value)
                {
                    // Sync Updates tab to the active session's tenant when tab is first shown
                    IntuneUpdatesTabViewModel?.SyncToLastSelectedTenant();
                }
            }
        }

        /// <summary>
        /// Plain flag with no side effect; SwitchToTenantsCommand sets it to true to move the
        /// operator onto the tenants tab.
        /// </summary>
        public bool IsIntuneTenantsTabSelected
        {
            get => _isIntuneTenantsTabSelected;
            set => SetProperty(ref _isIntuneTenantsTabSelected, value, "IsIntuneTenantsTabSelected");
        }

        public bool IsIntuneAppsScanTabSelected
        {
            get => _isIntuneAppsScanTabSelected;
            set
            {
                // On a change to true the tenant check runs first and the refresh always follows
                // it; the warning only shows a dialog and does not stop the refresh.
                if (SetProperty(ref _isIntuneAppsScanTabSelected, value, "IsIntuneAppsScanTabSelected") && value)
                {
                    WarnIfIntuneNotConfigured(ScanTabTarget.IntuneApps);
                    RefreshIntuneAppsScanTab();
                }
            }
        }

        public bool IsIntuneUpdatesScanTabSelected
        {
            get => _isIntuneUpdatesScanTabSelected;
            set
            {
                // Mirrors the Apps scan tab: the warning is shown for the Updates tenant, and the
                // tab is refreshed whether or not the warning appeared.
                if (SetProperty(ref _isIntuneUpdatesScanTabSelected, value, "IsIntuneUpdatesScanTabSelected") && value)
                {
                    WarnIfIntuneNotConfigured(ScanTabTarget.IntuneUpdates);
                    RefreshIntuneUpdatesScanTab();
                }
            }
        }

        /// <summary>
        /// Surfaces a "configuration required" message when the operator has navigated to an Intune scan tab
        /// whose selected tenant is missing or whose authentication settings are not properly configured
        /// per <see cref="TordeNia.Intune.TenantAuth.IsProperlyConfigured"/>.
        /// </summary>
        private void WarnIfIntuneNotConfigured(ScanTabTarget target)
        {
            // The target decides which tab view model supplies the tenant; any target other than
            // IntuneApps reads the Updates tab.
            var isApps = target == ScanTabTarget.IntuneApps;
            var tenant = isApps ? IntuneAppsTabViewModel?.SelectedTenant : IntuneUpdatesTabViewModel?.SelectedTenant;
            // Only a selected tenant whose authentication settings exist and report themselves
            // configured skips the dialog; every other case falls through to the warning.
            if (tenant is not null
                && tenant.AuthenticationSettings is not null
                && tenant.AuthenticationSettings.IsProperlyConfigured())
            {
                return;
            }

            // The label falls back step by step: friendly name, then the tenant Id as text, then
            // "(none selected)" when no tenant is selected. For example, a tenant with no
            // authentication settings is shown by its Id.
            var tenantDescriptor = tenant?.AuthenticationSettings?.FriendlyName
                                   ?? tenant?.Id.ToString()
                                   ?? "(none selected)";
            var tabLabel = isApps ? "Intune Apps" : "Intune Updates";
            _uiLogger?.LogDebug($"WarnIfIntuneNotConfigured: {tabLabel} scan tab opened with misconfigured tenant '{tenantDescriptor}'. Showing configuration-required dialog.");

            // A missing tenant and a misconfigured tenant get different messages; a null dialog
            // service means nothing is shown, though the debug line above is still logged.
            MessageDialogService?.ShowError(
                tenant is null
                    ? $"No Intune tenant is selected for {tabLabel}. Add and configure a tenant on the Intune Options tab before running a scan."
                    : $"The selected Intune tenant ('{tenantDescriptor}') is not properly configured. Please check your authentication settings on the {tabLabel} Options tab before running a scan.",
                "Intune Not Configured");
        }

        #endregion

        #region method

        /// <summary>
        /// Returns the first registered child of the requested type, or null when none of that type
        /// is registered; it searches by type, not by identifier.
        /// </summary>
        private TViewModel GetViewModel<TViewModel>() where TViewModel : ViewModelBase
        {
            return _viewModels.Values.OfType<TViewModel>().FirstOrDefault();
        }

        // Registers a child view model and shares the dialog and progress services with it
        private void RegisterViewModel<TViewModel>(TViewModel viewModel) where TViewModel : ViewModelBase
        {
            // A null child is ignored, so callers can pass a factory result without checking it
            // first.
            if (viewModel == null) return;

            // Services are only filled in where the child has none of its own, so a child that
            // already has a dialog or progress service keeps it.
            if (viewModel.MessageDialogService == null && MessageDialogService != null)
            {
                viewModel.MessageDialogService = MessageDialogService;
            }

            if (viewModel.ProgressService == null && ProgressService != null)
            {
                viewModel.ProgressService = ProgressService;
            }


            var identifier = viewModel.InstanceIdentifier;
            // Registration is keyed by InstanceIdentifier, so registering another child with the
            // same identifier replaces the earlier entry rather than adding a second one.
            _viewModels[identifier] = viewModel;

            // Track which children currently report validation errors
            if (viewModel.HasErrors)
                _childrenWithErrors.Add(identifier);
            else
                _childrenWithErrors.Remove(identifier);
        }


        // Removes the view model and disposes it
        private void UnregisterViewModel<TViewModel>(TViewModel viewModel) where TViewModel : ViewModelBase
        {
            if (viewModel == null) return;

            var identifier = viewModel.InstanceIdentifier;
            // Both removals are guarded, so unregistering a child that was never registered only
            // disposes it.
            if (_viewModels.ContainsKey(identifier))
            {
                _viewModels.Remove(identifier);
            }

            // Forget any error contribution from the removed child
            if (_childrenWithErrors.Contains(identifier))
            {
                // Apply is re-evaluated only when the removed child was one of those counted as
                // having errors, because only then can the overall error state change.
                _childrenWithErrors.Remove(identifier);
                UpdateCommandStates(ApplyCommand);
            }

            (viewModel as ViewModelBase)?.Dispose();
        }


        // Reuses an existing view model of the same type when one is registered
        private void InitializeView<TView, TViewModel>(TView view, Func<TView, TViewModel> factory)
            where TView : FrameworkElement
            where TViewModel : ViewModelBase
        {
            // A child of the same view model type is reused across views, so the factory runs only
            // for the first view that needs that type.
            var existingViewModel = GetViewModel<TViewModel>();

            if (existingViewModel == null)
            {
                existingViewModel = factory(view);
                RegisterViewModel(existingViewModel);
            }

            // The view is bound to the reused or newly created child in both cases.
            view.DataContext = existingViewModel;
        }

        #endregion

        #region fields and tab visibility

        /// <summary>
        /// Starts at DateTime.MinValue, earlier than any real timestamp.
        /// </summary>
        private DateTime _lastActivityRenewUtc = DateTime.MinValue;
        /// <summary>
        /// Continuations are created to run asynchronously, so code awaiting this source does not
        /// run inline on the thread that completes it; the field is volatile because the instance
        /// can be swapped while others read it.
        /// </summary>
        private volatile TaskCompletionSource<bool> _connectionMonitorWake = new TaskCompletionSource<bool>(TaskCreationOptions.RunContinuationsAsynchronously);
        /// <summary>
        /// Children keyed by InstanceIdentifier; filled by RegisterViewModel and emptied by
        /// UnregisterViewModel.
        /// </summary>
        private readonly Dictionary<string, ViewModelBase> _viewModels = new Dictionary<string, ViewModelBase>();
        /// <summary>
        /// Identifiers of children that reported HasErrors when they were registered.
        /// </summary>
        private readonly HashSet<string> _childrenWithErrors = new HashSet<string>();
        /// <summary>
        /// Initial and maximum count of one, so at most one caller holds it at a time.
        /// </summary>
        private readonly SemaphoreSlim _saveSemaphore = new SemaphoreSlim(1, 1);
        /// <summary>
        /// Starts as a completed task with the result true, so awaiting it before any save has run
        /// yields true at once.
        /// </summary>
        private Task<bool> _currentSaveTask = Task.FromResult(true);

        /// <summary>
        /// Auto-properties with no change notification; code that changes them, such as
        /// OnTabVisibilityChanged, raises PropertyChanged itself.
        /// </summary>
        public bool WSUSTabVisible { get; set; } = true;
        public bool ConfigMgrTabVisible { get; set; } = true;
        public bool IntuneTabVisible { get; set; } = true;
        public bool CloudTabVisible { get; set; } = true;

        private List<UiSessionInfo> _activeSessions = new List<UiSessionInfo>();
        private string _networkStatusTooltip = "Check network endpoint reachability";
        private Uri _releaseNotesLinkUrl = DefaultReleaseNotesUri;

        #endregion

        #region construction

        /// <summary>
        /// Every dependency except the event aggregator and logger factory is checked for null
        /// before admission is attempted.
        /// </summary>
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
            IMessageDialogService messageDialogService,
            ILoggerFactory loggerFactory,
            ISelfUpdateClient selfUpdateClient,
            IViewPreferenceService viewPreferenceService,
            IFeatureManagerService featureManagerService) : base(loggerFactory)
        {
            _subFormFactory = subFormFactory ?? throw new ArgumentNullException(nameof(subFormFactory));
            _coreSettingsService = coreSettingsService ?? throw new ArgumentNullException(nameof(coreSettingsService));
            ProgressService = progressService ?? throw new ArgumentNullException(nameof(progressService));
            EventAggregator = eventAggregator;
            _serviceActionClient = serviceActionClient ?? throw new ArgumentNullException(nameof(serviceActionClient));
            _uiSessionClient = uiSessionClient ?? throw new ArgumentNullException(nameof(uiSessionClient));
            _uiSessionSignalRClient = uiSessionSignalRClient ?? throw new ArgumentNullException(nameof(uiSessionSignalRClient));
            UiUsageClient = uiUsageClient ?? throw new ArgumentNullException(nameof(uiUsageClient));
            _selfUpdateClient = selfUpdateClient ?? throw new ArgumentNullException(nameof(selfUpdateClient));
            _UILogger = loggerFactory?.CreateInstance("RallaTix-UI");
            _viewPreferenceService = viewPreferenceService ?? throw new ArgumentNullException(nameof(viewPreferenceService));
            _featureManagerService = featureManagerService ?? throw new ArgumentNullException(nameof(featureManagerService));
            MessageDialogService = messageDialogService ?? throw new ArgumentNullException(nameof(messageDialogService));
            // Both of these are resolved from the sub-form factory, not injected directly.
            _uiSessionStateService = _subFormFactory.Retrieve<IUiSessionStateService>();
            _revisionTracker = _subFormFactory.Retrieve<SettingsRevisionTracker>();

            var startupLogger = StartupTimer.TryCreateLogger(loggerFactory);
            bool admitted;
            // Admission is timed separately from the rest of startup.
            using (StartupTimer.Measure(startupLogger, "UI.MainVM.Admission"))
            {
                admitted = TryAdmitSettingsWindow();
            }

            // Admission is tried before the try block, so a refused admission throws without
            // releasing a slot it never held.
            if (!admitted)
            {
                throw new SettingsWindowAlreadyOpenException("Another instance of the settings window is already open.");
            }

            // From here on, any exception releases the admission before it is rethrown, so a
            // failed construction does not block the next settings window.
            try
            {
                SaveCommand = new DelegateCommand(async () => await OnOkAsync(), CanExecuteOk);
                CancelCommand = new DelegateCommand(OnCancel);
                ApplyCommand = new DelegateCommand(async () => await OnApplyAsync(), CanExecuteApply);
                ToggleThemeCommand = new DelegateCommand(ToggleTheme);
                // Leaving the tenant options drill-in and selecting the tenants tab happen in that
                // order within one command.
                SwitchToTenantsCommand = new DelegateCommand(() =>
                {
                    ShowTenantOptionsDrillIn = false;
                    IsIntuneTenantsTabSelected = true;
                });
                // These theme commands read _themeService only when they run, so assigning the
                // field a few lines later is enough.
                SetLightThemeCommand = new DelegateCommand(() => _themeService.SetTheme(AppTheme.Light));
                SetDarkThemeCommand = new DelegateCommand(() => _themeService.SetTheme(AppTheme.Dark));
                SetHCThemeCommand = new DelegateCommand(() => _themeService.SetTheme(AppTheme.HighContrast));
                CycleThemeCommand = new DelegateCommand(CycleTheme);
                LikeFeedbackCommand = new DelegateCommand(() => OpenFeedback("Like"));
                DislikeFeedbackCommand = new DelegateCommand(() => OpenFeedback("Dislike"));
                SuggestionFeedbackCommand = new DelegateCommand(() => OpenFeedback("Suggestion"));
                TakeoverSessionCommand = new DelegateCommand(() => OnTakeoverSession(false), CanTakeoverSession);
                ShowSessionInfoCommand = new DelegateCommand(OnShowSessionInfo);
                ShowPermissionsCommand = new DelegateCommand(OnShowPermissions);
                ShowNetworkReachabilityCommand = new DelegateCommand(OnShowNetworkReachability);
                NavigateToAboutTabCommand = new DelegateCommand(OnNavigateToAboutTab);

                _themeService = themeService ?? throw new ArgumentNullException(nameof(themeService));
                // Publishes the session state service through a static, so it is shared beyond
                // this instance.
                ReadOnlySessionGuard.Current = _uiSessionStateService;

                DetermineVisibility();

                // The session lock attempt is started here but not awaited; its task decides how
                // startup notifications are scheduled below.
                var sessionAcquisitionTask = AcquireSessionLockAsync();

                _UILogger?.LogInformation(VersionLogFormatter.Format("UI Opened", "UI", GetLocalUiVersion()));

                // Both run on the thread pool and are not awaited, so the constructor does not
                // wait for them.
                Task.Run(() => ReportUiOpenedAsync());
                Task.Run(() => CheckNetworkReachabilityAsync(false));

                SubscribeToEvent<CoreSettingsSavedEvent>(OnCoreSettingsSaved);
                SubscribeToEvent<SettingsChangedEvent>(OnSettingsChanged);
                SubscribeToEvent<ValidationStateChangedEvent>(OnValidationStateChanged);
                SubscribeToEvent<RequestSettingsSaveEvent>(OnRequestSettingsSave);
                // Any exception from SyncNowAsync is logged inside the handler rather than
                // escaping it; ConfigureAwait(true) resumes on the captured context after the
                // sync.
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

                // Events are subscribed before the children are created, so events raised while
                // they initialise are already routed here.
                using (StartupTimer.Measure(startupLogger, "UI.MainVM.InitializeChildViewModels"))
                {
                    InitializeChildViewModels();
                }

                // Apply is registered against change tracking only after the children exist.
                RegisterChangeTrackingDependentCommands(ApplyCommand);

                using (StartupTimer.Measure(startupLogger, "UI.MainVM.StartupNotifications"))
                {
                    // If the session attempt finished synchronously the notifications show at
                    // once; otherwise a continuation stored in _startupNotificationsTask shows
                    // them once it finishes.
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
                ReleaseSettingsWindowAdmission();
                throw;
            }
        }

        #endregion

        #region event handlers

        private void OnThemeChanged(ThemeChangedEventArgs e)
        {
            // A theme change can alter every theme-derived property, so all five are raised.
            RaisePropertyChanged("CurrentThemeName");
            RaisePropertyChanged("ThemeTooltip");
            RaisePropertyChanged("IsLightTheme");
            RaisePropertyChanged("IsDarkTheme");
            RaisePropertyChanged("IsHighContrastTheme");
        }

        private void OnTabVisibilityChanged(UpdateTabVisibilityEvent e)
        {
            // The two Intune tabs share one visibility flag, and the tenants tab visibility is
            // raised along with it; a tab value with no case here changes nothing.
            switch (e.Tab)
            {
                case MainFormTab.Wsus:
                    WSUSTabVisible = e.IsVisible;
                    RaisePropertyChanged("WSUSTabVisible");
                    break;
                case MainFormTab.ConfigMgr:
                    ConfigMgrTabVisible = e.IsVisible;
                    RaisePropertyChanged("ConfigMgrTabVisible");
                    break;
                case MainFormTab.IntuneApps:
                case MainFormTab.IntuneUpdates:
                    IntuneTabVisible = e.IsVisible;
                    RaisePropertyChanged("IntuneTabVisible");
                    RaisePropertyChanged("IntuneTenantsTabVisible");
                    break;
            }
        }

        private void OnRequestSettingsSave(RequestSettingsSaveEvent @event)
        {
            // The event receives the save task, so whoever published it can await whether the
            // pending settings were saved.
            @event.SetSaveTask(HandleSettingsSaveRequestAsync(@event));
        }

        private Task<bool> HandleSettingsSaveRequestAsync(RequestSettingsSaveEvent @event)
        {
            return SavePendingSettingsAsync();
        }

        private void OnCoreSettingsSaved(CoreSettingsSavedEvent @event)
        {
            _uiLogger?.LogDebug("[TenantOp] MainSettingsWindowVM.OnCoreSettingsSaved START");

            // Started without being awaited; it catches its own exceptions, so a logging failure
            // cannot disturb this handler.
            LogVersionsOnSettingsSavedAsync();

            var coreSettings = _coreSettingsService.GetCoreSettings();
            // A switch from trial is detected only when the previous flag was true and the new
            // settings have it false. For example, previous true and current false gives true and
            // refreshes the cloud view model; previous false gives false whatever the current
            // value.
            bool switchedFromTrial = _previousUseTrialCatalog && !coreSettings.UseTrialCatalog;

            DetermineVisibility();

            if (switchedFromTrial)
            {
                _uiLogger?.LogDebug("[TenantOp] MainSettingsWindowVM: License changed from trial to valid - refreshing CloudViewModel");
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
                    // ConfigureAwait(false) lets the rest of this method run off the UI thread; it
                    // only logs.
                    var status = await _selfUpdateClient.GetStatusAsync().ConfigureAwait(false);
                    serviceVersion = status?.ServiceVersion;
                }
                catch (Exception ex)
                {
                    _UILogger?.LogDebug("Unable to read service version for settings-saved log: " + ex.Message);
                }

                // When the service version cannot be read or is empty, the UI version is logged in
                // its place with a marker. For example, a UI version of 3.1.0 gives "3.1.0
                // (fallback: ui version)".
                if (string.IsNullOrEmpty(serviceVersion))
                {
                    serviceVersion = $"{uiVersion} (fallback: ui version)";
                }

                _UILogger?.LogInformation(VersionLogFormatter.Format("Settings Saved", "Service", serviceVersion));
                _UILogger?.LogInformation(VersionLogFormatter.Format("Settings Saved", "UI", uiVersion));
            }
            catch (Exception ex)
            {
                _UILogger?.LogException("while logging versions on settings saved", ex);
            }
        }

        #endregion

        #region startup notifications

        private void ShowStartupNotificationsIfNeeded()
        {
            // The private preview check runs before the version upgrade check.
            ShowPrivatePreviewNotificationIfNeeded();
            ShowVersionUpgradedNotificationIfNeeded();
        }

        private async Task ShowStartupNotificationsAfterSessionAcquisitionAsync(Task sessionAcquisitionTask)
        {
            try
            {
                // Any failure of the session attempt is swallowed here, so the notifications are
                // still shown; ConfigureAwait(true) resumes on the captured context so they show
                // from there.
                await sessionAcquisitionTask.ConfigureAwait(true);
            }
            catch
            {
            }

            ShowStartupNotificationsIfNeeded();
        }

        private void ShowPrivatePreviewNotificationIfNeeded()
        {
        }

        private void ShowVersionUpgradedNotificationIfNeeded()
        {
            _uiLogger?.LogDebug("ShowVersionUpgradedNotificationIfNeeded: evaluating whether to show the post-upgrade notification.");

            // Without either service no dialog can be shown or recorded, so the check stops before
            // reading any preference.
            if (_viewPreferenceService == null || MessageDialogService == null)
            {
                _uiLogger?.LogDebug($"Upgrade notification skipped: required service is null (viewPreferenceService null={_viewPreferenceService == null}, messageDialogService null={MessageDialogService == null}).");
                return;
            }

            // Versions are compared as Version values, not as text: a stored "2.4" parses with
            // undefined build and revision parts and does not compare equal to a running 2.4.0.0.
            var runningVersion = Assembly.GetExecutingAssembly().GetName().Version;
            if (runningVersion == null)
            {
                _uiLogger?.LogDebug("Upgrade notification skipped: numeric running version could not be determined.");
                return;
            }

            var runningVersionText = runningVersion.ToString();
            var pendingVersionText = _viewPreferenceService.WelcomeNotificationPendingVersion;
            var lastSeenVersionText = _viewPreferenceService.LastSeenVersion;

            _uiLogger?.LogDebug($"Upgrade detection state - running='{runningVersionText}', display='{ApplicationVersion}', installerPending='{pendingVersionText}', lastSeen='{lastSeenVersionText}'.");

            // The installer asked for the welcome notification for exactly this version
            if (Version.TryParse(pendingVersionText, out var pendingVersion) && runningVersion.CompareTo(pendingVersion) == 0)
            {
                var shownVersionText = _viewPreferenceService.WelcomeNotificationShownVersion;
                // The shown-version record stops the installer-requested welcome from appearing
                // again for the same version.
                if (Version.TryParse(shownVersionText, out var shownVersion) && runningVersion.CompareTo(shownVersion) == 0)
                {
                    _uiLogger?.LogDebug($"Installer pending version '{pendingVersionText}' matches running version, but this user was already shown the welcome for {shownVersionText} - skipping.");
                    return;
                }

                _uiLogger?.LogInformation($"Installer requested the welcome notification for version {runningVersionText} - showing it and recording it as shown for this user.");
                // The installer path passes true here, while every history-based path below passes
                // false.
                ShowWelcomeAndMarkNotificationSeen(runningVersionText, true);
                return;
            }

            // A pending version that is present but does not match is logged and then ignored in
            // favour of the last-seen history.
            if (!string.IsNullOrWhiteSpace(pendingVersionText))
            {
                _uiLogger?.LogDebug($"Installer pending version '{pendingVersionText}' does not match running version '{runningVersionText}'; evaluating legacy version history.");
            }

            // No recorded last-seen version counts as a first run, and the welcome is shown.
            if (string.IsNullOrWhiteSpace(lastSeenVersionText))
            {
                _uiLogger?.LogInformation($"No previously seen version recorded (clean install / first run) - showing welcome notification for version {runningVersionText}.");
                ShowWelcomeAndMarkNotificationSeen(runningVersionText, false);
                return;
            }

            // Text that cannot be parsed as a version is treated like a missing history, and the
            // welcome is shown.
            if (!Version.TryParse(lastSeenVersionText, out var lastSeenVersion))
            {
                _uiLogger?.LogInformation($"Previously seen version '{lastSeenVersionText}' is invalid - showing welcome notification for version {runningVersionText}.");
                ShowWelcomeAndMarkNotificationSeen(runningVersionText, false);
                return;
            }

            int comparison = runningVersion.CompareTo(lastSeenVersion);
            if (comparison == 0)
            {
                _uiLogger?.LogDebug("Upgrade notification skipped: numeric running version matches the last seen version.");
                return;
            }

            if (comparison < 0)
            {
                // After a rollback the lower running version becomes the last seen one, so moving
                // forward again later counts as an upgrade.
                _viewPreferenceService.LastSeenVersion = runningVersionText;
                _uiLogger?.LogDebug($"Upgrade notification skipped: running version {runningVersionText} is older than last seen {lastSeenVersionText} (rollback) - last seen version updated.");
                return;
            }

            _uiLogger?.LogInformation($"Publisher upgraded from {lastSeenVersionText} to {runningVersionText} - showing welcome notification.");
            ShowWelcomeAndMarkNotificationSeen(runningVersionText, false);
        }

        #endregion
    }
}
