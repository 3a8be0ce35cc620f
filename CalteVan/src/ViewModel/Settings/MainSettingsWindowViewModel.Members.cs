using AlroRex.ConfigApi;
using AlroRex.ConfigApi.Client;
using AlroRex.ConfigApi.Client.Interfaces;
using AlroRex.ConfigApi.DTOs;
using AlroRex.Events;
using AlroRex.Services.Interfaces;
using AlroRex.Settings;
using CalteVan.DI;
using CalteVan.Services;
using CalteVan.Services.Interfaces;
using CalteVan.ViewModel.Settings.Tabs;
using TallaLin.Interfaces;
using velveren.Logger.Extensions;
using velveren.Logger;
using System;
using System.Linq;
using System.Reflection;
using System.Threading.Tasks;
using System.Windows;
using System.Windows.Input;
using System.Windows.Threading;
using static PelbeFen.Enums;

namespace CalteVan.ViewModel.Settings
{
    /// <summary>
    /// The main window's state and the members its constructor, its save path and the window call:
    /// the services it was built with, the edit session (lock, read-only, takeover), the Save, Apply
    /// and Cancel commands, the theme and feedback commands, and the service events it follows.
    /// </summary>
    public partial class MainSettingsWindowViewModel
    {
        private static readonly Uri DefaultReleaseNotesUri = new Uri("https://vendor.example/ui-doc-release-history");

        /// <summary>The service lets a remote window take a session over once its holder is idle this long.</summary>
        private const int TakeoverIdleMinutes = 5;

        /// <summary>User activity renews the session lock at most this often.</summary>
        private static readonly TimeSpan ActivityRenewInterval = TimeSpan.FromMinutes(1);

        private readonly ISubFormFactory _subFormFactory;
        private readonly ICoreSettingsService _coreSettingsService;
        private readonly IServiceActionClient _serviceActionClient;
        private readonly IUiSessionClient _uiSessionClient;
        private readonly UiSessionSignalRClient _uiSessionSignalRClient;
        private readonly ISelfUpdateClient _selfUpdateClient;
        private readonly VelverenLogger _UILogger;
        private readonly IViewPreferenceService _viewPreferenceService;
        private readonly IFeatureManagerService _featureManagerService;
        private readonly IUiSessionStateService _uiSessionStateService;
        private readonly SettingsRevisionTracker _revisionTracker;
        private readonly string _sessionId = Guid.NewGuid().ToString();
        private IThemeService _themeService;
        private SmsSettingsSnapshot _smsSettingsBaseline;
        private Task _startupNotificationsTask;
        private TaskCompletionSource<bool> _saveInProgressGate;
        private bool _settingsDirtiedDuringPersist;
        private bool _reloadRequiredBeforeSave;
        private bool _previousUseTrialCatalog;
        private bool? _previewBuildsPreference;
        private Guid? _requestedIntuneOptionsTenantId;
        private bool _useSharedIntuneOptionsTenant;
        private bool _intuneUpdatesTenantIsActive;
        private bool _isConfigMgrScanTabSelected;
        private bool _isWsusScanTabSelected;
        private bool _isIntuneAppsTabSelected;
        private bool _isIntuneUpdatesTabSelected;
        private bool _isIntuneTenantsTabSelected;
        private bool _isIntuneAppsScanTabSelected;
        private bool _isIntuneUpdatesScanTabSelected;
        private bool _isReadOnly;
        private bool _isSaveInProgress;
        private bool _isWsusPrerequisiteMissing;
        private bool _showTenantOptionsDrillIn;
        private bool _tenantManagerEnabled;
        private bool _updateAvailable;
        private string _updateAvailableText;
        private string _intuneOptionsBanner;
        private UiSessionInfo _lockHolderInfo;
        private FrameworkElement _inlineProgressHost;

        /// <summary>Raised when the window should close; true after a save, false when the changes are discarded.</summary>
        public event EventHandler<bool> RequestClose;

        public ICommand SaveCommand { get; }
        public ICommand CancelCommand { get; }
        public ICommand ApplyCommand { get; }
        public ICommand ToggleThemeCommand { get; }
        public ICommand SwitchToTenantsCommand { get; }
        public ICommand SetLightThemeCommand { get; }
        public ICommand SetDarkThemeCommand { get; }
        public ICommand SetHCThemeCommand { get; }
        public ICommand SetLightHAThemeCommand { get; }
        public ICommand SetDarkHAThemeCommand { get; }
        public ICommand CycleThemeCommand { get; }
        public ICommand LikeFeedbackCommand { get; }
        public ICommand DislikeFeedbackCommand { get; }
        public ICommand SuggestionFeedbackCommand { get; }
        public ICommand TakeoverSessionCommand { get; }
        public ICommand ShowSessionInfoCommand { get; }
        public ICommand ShowPermissionsCommand { get; }
        public ICommand ShowNetworkReachabilityCommand { get; }
        public ICommand NavigateToAboutTabCommand { get; }

        public AppTheme CurrentTheme => _themeService?.CurrentTheme ?? AppTheme.Light;

        public string CurrentThemeName => CurrentTheme.ToString();

        public string ThemeTooltip => "Theme: " + CurrentThemeName;

        public bool IsLightTheme => CurrentTheme == AppTheme.Light;

        public bool IsDarkTheme => CurrentTheme == AppTheme.Dark;

        public bool IsHighContrastTheme => CurrentTheme == AppTheme.HighContrast;

        public bool IsLightHATheme => CurrentTheme == AppTheme.LightHA;

        public bool IsDarkHATheme => CurrentTheme == AppTheme.DarkHA;

        public bool IntuneTenantsTabVisible => IntuneTabVisible && TenantManagerEnabled;

        public string ApplicationVersion => GetLocalUiVersion();

        public Uri ReleaseNotesLinkUrl => _releaseNotesLinkUrl;

        public string NetworkStatusTooltip
        {
            get => _networkStatusTooltip;
            private set => SetProperty(ref _networkStatusTooltip, value);
        }

        /// <summary>Another window holds the edit session: this one shows the settings without saving.</summary>
        public bool IsReadOnly
        {
            get => _isReadOnly;
            set
            {
                if (SetProperty(ref _isReadOnly, value))
                {
                    _uiSessionStateService?.SetReadOnly(value);
                    RaiseSaveCommandCanExecuteChanged();
                    UpdateCommandStates(TakeoverSessionCommand);
                }
            }
        }

        /// <summary>The session that holds the settings for editing while this window is read-only.</summary>
        public UiSessionInfo LockHolderInfo
        {
            get => _lockHolderInfo;
            private set => SetProperty(ref _lockHolderInfo, value);
        }

        public string LockHolderSummary => LockHolderInfo is null
            ? string.Empty
            : $"Read-only: {LockHolderInfo.UserName} on {LockHolderInfo.MachineName} is editing the settings.";

        /// <summary>The window talks to a service on another machine (a remote connection is configured).</summary>
        public bool IsRemoteUI
        {
            get
            {
                IRegistry registry = _subFormFactory.Retrieve<IRegistry>();
                return registry != null && RemoteConnectionSettings.HasConfiguration(registry);
            }
        }

        public bool IsSaveInProgress
        {
            get => _isSaveInProgress;
            private set => SetProperty(ref _isSaveInProgress, value);
        }

        public bool IsWsusPrerequisiteMissing
        {
            get => _isWsusPrerequisiteMissing;
            private set => SetProperty(ref _isWsusPrerequisiteMissing, value);
        }

        public bool ShowTenantOptionsDrillIn
        {
            get => _showTenantOptionsDrillIn;
            set => SetProperty(ref _showTenantOptionsDrillIn, value);
        }

        /// <summary>Whether Intune multitenancy is licensed; the window shows the tenants tab only then.</summary>
        public bool TenantManagerEnabled
        {
            get => _tenantManagerEnabled;
            private set
            {
                if (SetProperty(ref _tenantManagerEnabled, value))
                {
                    RaisePropertyChanged(nameof(IntuneTenantsTabVisible));
                }
            }
        }

        public bool UpdateAvailable
        {
            get => _updateAvailable;
            private set => SetProperty(ref _updateAvailable, value);
        }

        public string UpdateAvailableText
        {
            get => _updateAvailableText;
            private set => SetProperty(ref _updateAvailableText, value);
        }

        /// <summary>Tells the user that the tenant on the Intune options tab still needs its authentication set up.</summary>
        public string IntuneOptionsBanner
        {
            get => _intuneOptionsBanner;
            private set => SetProperty(ref _intuneOptionsBanner, value);
        }

        #region Admission, visibility, window hooks

        private bool TryAdmitSettingsWindow()
        {
            if (_uiSessionStateService is null)
            {
                return true;
            }

            SettingsWindowAdmission admission = _uiSessionStateService.TryAdmitSettingsWindow(out string diagnostic);
            if (!string.IsNullOrEmpty(diagnostic))
            {
                _UILogger?.LogWarning("Settings window admission: " + diagnostic);
            }

            return admission == SettingsWindowAdmission.Admitted;
        }

        private void ReleaseSettingsWindowAdmission()
        {
            _uiSessionStateService?.ReleaseSettingsWindow();
        }

        /// <summary>Reads the tabs' visibility from the saved settings and the licensed features.</summary>
        private void DetermineVisibility()
        {
            CoreSettings settings = _coreSettingsService.GetCoreSettings();
            _previousUseTrialCatalog = settings?.UseTrialCatalog ?? false;
            _ = DetermineFeatureVisibilityAsync();
        }

        private async Task DetermineFeatureVisibilityAsync()
        {
            try
            {
                TenantManagerEnabled = await _featureManagerService.GetFeatureEnablement(FeatureFlags.AllowIntuneMultitenancy).ConfigureAwait(true);
                CloudTabVisible = await _featureManagerService.GetFeatureEnablement(FeatureFlags.AllowCloudConnection).ConfigureAwait(true);
                RaisePropertyChanged(nameof(CloudTabVisible));

                // The publishing tabs follow their licensed features through the tab visibility
                // event, which this window and the tabs that offer these targets subscribe to.
                EventAggregator?.Publish(new UpdateTabVisibilityEvent(MainFormTab.WsusUpdates,
                    await _featureManagerService.GetFeatureEnablement(FeatureFlags.AllowWsusPublishing).ConfigureAwait(true)));
                EventAggregator?.Publish(new UpdateTabVisibilityEvent(MainFormTab.ConfigMgrApplications,
                    await _featureManagerService.GetFeatureEnablement(FeatureFlags.AllowSccmPublishing).ConfigureAwait(true)));
                EventAggregator?.Publish(new UpdateTabVisibilityEvent(MainFormTab.IntuneApplications,
                    await _featureManagerService.GetFeatureEnablement(FeatureFlags.AllowIntunePublishing).ConfigureAwait(true)));
            }
            catch (Exception ex)
            {
                _UILogger?.LogException("while reading the licensed features for the settings window", ex);
            }
        }

        public void MarkWsusPrerequisiteMissing()
        {
            _uiSessionStateService?.SetWsusPrerequisiteMissing(true);
            IsWsusPrerequisiteMissing = true;
        }

        private void OnWsusPrerequisiteMissingChanged(object sender, bool isMissing)
        {
            IsWsusPrerequisiteMissing = isMissing;
        }

        /// <summary>The element the inline progress overlay covers while a save or load runs.</summary>
        public void SetInlineProgressHost(FrameworkElement host)
        {
            _inlineProgressHost = host;
            if (Window.GetWindow(host) is Window owner)
            {
                ProgressService?.RegisterDefaultOwner(owner);
            }
        }

        public void InitializeSmtpSettings(FrameworkElement view)
        {
            InitializeView(view, _ => _subFormFactory.Retrieve<SmtpSettingsViewModel>());
        }

        public void InitializeWebhookList(View.WebhookListControl view)
        {
            InitializeView(view, v => ((SubFormFactory)_subFormFactory).CreateWebhookListControlViewModel(v));
        }

        /// <summary>Loads every tab once in the background, so switching tabs shows data at once.</summary>
        public async Task PreloadTabDataAsync()
        {
            foreach (ViewModelBase viewModel in _viewModels.Values.ToList())
            {
                try
                {
                    await viewModel.EnsureLoadedAsync(suppressErrorDialogs: true).ConfigureAwait(true);
                }
                catch (Exception ex)
                {
                    _UILogger?.LogException("while preloading " + viewModel.GetType().Name, ex);
                }
            }
        }

        /// <summary>Chooses the tenant the Intune options tab shows: a given tenant, or the shared first configured tenant.</summary>
        public void SetRequestedIntuneOptionsTenant(Guid? tenantId, bool useSharedTenant)
        {
            _requestedIntuneOptionsTenantId = tenantId;
            _useSharedIntuneOptionsTenant = useSharedTenant;
            _intuneUpdatesTenantIsActive = IsIntuneUpdatesTabSelected || IsIntuneUpdatesScanTabSelected;
            RefreshIntuneOptionsBanner();
        }

        private void RefreshIntuneOptionsBanner()
        {
            var tenant = ResolveIntuneOptionsTenant(_coreSettingsService.GetCoreSettings());
            ShowIntuneOptionsOf(tenant);
            IntuneOptionsBanner = tenant != null && tenant.AuthenticationSettings?.IsProperlyConfigured() != true
                ? "The authentication of this tenant is not configured; publishing to it fails until it is."
                : null;
        }

        /// <summary>A selected scan tab lists the products of its product tab (for Intune, of its selected tenant).</summary>
        private void RefreshConfigMgrScanTab()
        {
            _configMgrScanTabViewModel?.SetItems(ConfigMgrAppsTabViewModel?.BuildManagedAppsForScanning());
            _ = _configMgrScanTabViewModel?.RefreshAsync();
        }

        private void RefreshWsusScanTab()
        {
            _wsusScanTabViewModel?.SetItems(WsusUpdatesTabViewModel?.BuildManagedAppsForScanning());
            _ = _wsusScanTabViewModel?.RefreshAsync();
        }

        private void RefreshIntuneAppsScanTab()
        {
            TordeNia.Intune.Tenant tenant = IntuneAppsTabViewModel?.SelectedTenant;
            _intuneAppsScanTabViewModel?.SetTenant(tenant, IntuneAppsTabViewModel == null ? null : IntuneAppsTabViewModel.GetManagedAppsForScan,
                SameTenantScanSettings(_intuneUpdatesScanTabViewModel, tenant));
            _ = _intuneAppsScanTabViewModel?.RefreshAsync();
        }

        private void RefreshIntuneUpdatesScanTab()
        {
            TordeNia.Intune.Tenant tenant = IntuneUpdatesTabViewModel?.SelectedTenant;
            _intuneUpdatesScanTabViewModel?.SetTenant(tenant, IntuneUpdatesTabViewModel == null ? null : IntuneUpdatesTabViewModel.BuildManagedAppsForScanning,
                SameTenantScanSettings(_intuneAppsScanTabViewModel, tenant));
            _ = _intuneUpdatesScanTabViewModel?.RefreshAsync();
        }

        /// <summary>The other Intune scan tab's settings when it shows the same tenant: both tabs then edit one copy, which Apply writes.</summary>
        private static Wrapper.IntuneScanSettingWrapper SameTenantScanSettings(Intune.IntuneScanTabViewModel other, TordeNia.Intune.Tenant tenant) =>
            tenant != null && other?.IntuneTenant?.Model.Id == tenant.Id ? other.IntuneTenant : null;

        private void RefreshCloudViewModel()
        {
            CloudViewModel cloud = CloudViewModel;
            if (cloud != null)
            {
                _ = cloud.ManageConnectionViewModel?.LoadAsync();
                _ = cloud.MigrationViewModel?.LoadAsync();
            }
        }

        private void OnNavigateToAboutTab()
        {
            EventAggregator?.Publish(new NavigateToSettingsTabEvent(NavigateToSettingsTabEvent.TargetTab.About));
        }

        #endregion

        #region Session

        /// <summary>
        /// Asks the service for the edit session. Another holder leaves this window read-only and
        /// names the holder.
        /// </summary>
        private async Task AcquireSessionLockAsync()
        {
            try
            {
                var session = new UiSessionInfo
                {
                    SessionId = _sessionId,
                    UserName = System.Security.Principal.WindowsIdentity.GetCurrent()?.Name ?? Environment.UserName,
                    MachineName = Environment.MachineName,
                    SessionStartedUtc = DateTime.UtcNow,
                    LastHeartbeatUtc = DateTime.UtcNow
                };
                UiSessionLockResponse response = await _uiSessionClient.AcquireAsync(session).ConfigureAwait(true);
                _activeSessions = response?.ActiveSessions ?? _activeSessions;
                if (response?.IsLockHolder == true)
                {
                    IsReadOnly = false;
                    LockHolderInfo = null;
                    _uiSessionSignalRClient.RegisterSession(_sessionId);
                }
                else
                {
                    IsReadOnly = true;
                    LockHolderInfo = response?.ActiveSessions?.FirstOrDefault(s => s.SessionId != _sessionId);
                }

                RaisePropertyChanged(nameof(LockHolderSummary));
                _lastActivityRenewUtc = DateTime.UtcNow;
            }
            catch (Exception ex)
            {
                _UILogger?.LogException("while acquiring the settings session", ex);
            }
        }

        /// <summary>Renews the session lock on user activity, at most once a minute.</summary>
        public void NotifyUserActivity()
        {
            if (IsReadOnly || DateTime.UtcNow - _lastActivityRenewUtc < ActivityRenewInterval)
            {
                return;
            }

            _lastActivityRenewUtc = DateTime.UtcNow;
            _ = RenewSessionAsync();
        }

        private async Task RenewSessionAsync()
        {
            try
            {
                await _uiSessionClient.RenewAsync(_sessionId).ConfigureAwait(false);
            }
            catch (Exception ex)
            {
                _UILogger?.LogDebug("Renewing the settings session failed: " + ex.Message);
            }
        }

        private static int GetIdleTimeoutMinutes() => TakeoverIdleMinutes;

        private bool CanTakeoverSession() => IsReadOnly;

        private void OnSessionReleased(UiSessionReleasedEvent e)
        {
            // The holder left: a read-only window asks for the session again.
            if (IsReadOnly)
            {
                _ = AcquireSessionLockAsync();
            }
        }

        private void OnSessionTakenOver(UiSessionTakenOverEvent e)
        {
            if (e?.PreviousSession?.SessionId != _sessionId)
            {
                return;
            }

            // This window lost the session: it stays open read-only, its edits unsaved.
            IsReadOnly = true;
            LockHolderInfo = e.NewSession;
            RaisePropertyChanged(nameof(LockHolderSummary));
            MessageDialogService?.ShowWarning(
                $"{e.NewSession?.UserName ?? "Another user"} on {e.NewSession?.MachineName ?? "another machine"} took over the settings session. This window is now read-only and its unsaved changes will not be applied.",
                "Session Taken Over");
        }

        private void OnSettingsAppliedByOtherSession(UiSettingsAppliedEvent e)
        {
            if (!SettingsAppliedNotificationPolicy.ShouldNotify(e?.Settings, _sessionId))
            {
                return;
            }

            if (HasChanges)
            {
                _reloadRequiredBeforeSave = true;
                _ = PromptToReloadSettingsAsync("Another session saved the settings. Reload them now? Your unsaved changes will be replaced.",
                    "Settings Changed by Another User", showCancelButton: true);
            }
            else
            {
                _ = RefreshSettingsFromServiceAsync();
            }
        }

        #endregion

        #region Save, Apply, Cancel

        private bool CanExecuteOk() => !IsReadOnly && !IsSaveInProgress && _childrenWithErrors.Count == 0;

        private bool CanExecuteApply() => CanExecuteOk() && HasChanges;

        private void RaiseSaveCommandCanExecuteChanged() => UpdateCommandStates(SaveCommand, ApplyCommand);

        private async Task OnOkAsync()
        {
            if (!HasChanges || await SavePendingSettingsAsync().ConfigureAwait(true))
            {
                CloseWindow(true);
            }
        }

        private async Task OnApplyAsync()
        {
            await SavePendingSettingsAsync().ConfigureAwait(true);
        }

        /// <summary>
        /// Saves once at a time: a save requested while another runs waits for it. A reload the
        /// service asked for (another session saved) must come first.
        /// </summary>
        private async Task<bool> SavePendingSettingsAsync()
        {
            if (_reloadRequiredBeforeSave)
            {
                await PromptToReloadSettingsAsync("The settings were changed by another session. They must be reloaded before this window can save.",
                    "Reload Required", showCancelButton: true).ConfigureAwait(true);
                return false;
            }

            await _saveSemaphore.WaitAsync().ConfigureAwait(true);
            try
            {
                IsSaveInProgress = true;
                IsLoading = true;
                _saveInProgressGate = new TaskCompletionSource<bool>();
                RaiseSaveCommandCanExecuteChanged();
                _currentSaveTask = SaveSettingsAsync();
                return await _currentSaveTask.ConfigureAwait(true);
            }
            finally
            {
                _saveSemaphore.Release();
            }
        }

        /// <summary>
        /// Each child writes its values into the settings that are saved. The tenants' options go
        /// first: they put a tenant added in the window into the settings, where the Intune tabs
        /// look for it to store its ticked products.
        /// </summary>
        private void ApplyViewModelsToSettings(CoreSettings settings)
        {
            foreach (ViewModelBase viewModel in _viewModels.Values.OrderBy(v => v is Intune.IntuneOptionsViewModel ? 0 : 1))
            {
                viewModel.SetSettings(settings);
            }
        }

        private async Task NotifyServiceToReloadSettingsAsync()
        {
            try
            {
                await _serviceActionClient.ReloadSettings().ConfigureAwait(true);
            }
            catch (Exception ex)
            {
                _UILogger?.LogException("while asking the service to reload the settings", ex);
            }
        }

        /// <summary>Reads the saved settings from the service and reloads every child from them.</summary>
        private async Task RefreshSettingsFromServiceAsync()
        {
            try
            {
                await Task.Run(() => _coreSettingsService.ReloadCoreSettings()).ConfigureAwait(true);
                foreach (ViewModelBase viewModel in _viewModels.Values.ToList())
                {
                    await viewModel.ReloadFromSettingsAsync().ConfigureAwait(true);
                    viewModel.ResetChangeTracking();
                }

                HasChanges = false;
                _reloadRequiredBeforeSave = false;
                _smsSettingsBaseline = SmsSettingsSnapshot.Capture(_coreSettingsService.GetCoreSettings());
                DetermineVisibility();
                RaiseSaveCommandCanExecuteChanged();
            }
            catch (Exception ex)
            {
                _UILogger?.LogException("while reloading the settings from the service", ex);
                MessageDialogService?.ShowError("The settings could not be reloaded: " + ex.Message, "Reload Settings");
            }
        }

        private async Task PromptToReloadSettingsAsync(string message, string caption, bool showCancelButton)
        {
            MessageDialogResult answer = showCancelButton
                ? MessageDialogService.ShowQuestion(message, caption, MessageDialogButton.YesNo)
                : MessageDialogService.Show(message, caption, MessageDialogButton.OK);
            if (answer == MessageDialogResult.Yes || answer == MessageDialogResult.OK)
            {
                await RefreshSettingsFromServiceAsync().ConfigureAwait(true);
            }
        }

        private void BeginDiscardAndClose()
        {
            if (ConfirmWindowClosing())
            {
                HasChanges = false;
                CloseWindow(false);
            }
        }

        /// <summary>Asks before unsaved changes are dropped; true lets the window close.</summary>
        public bool ConfirmWindowClosing()
        {
            if (!HasChanges || IsReadOnly)
            {
                return true;
            }

            return MessageDialogService.ShowQuestion("The settings have unsaved changes. Close the window and discard them?",
                "Unsaved Changes", MessageDialogButton.YesNo) == MessageDialogResult.Yes;
        }

        private void CloseWindow(bool saved)
        {
            ReleaseSettingsWindowAdmission();
            if (!IsReadOnly)
            {
                _ = _uiSessionClient.ReleaseAsync(_sessionId);
            }

            RequestClose?.Invoke(this, saved);
        }

        private void OnSettingsChanged(SettingsChangedEvent e)
        {
            if (e is null)
            {
                return;
            }

            if (e.HasChanges)
            {
                HasChanges = true;
                if (IsSaveInProgress)
                {
                    _settingsDirtiedDuringPersist = true;
                }
            }
            else
            {
                HasChanges = _viewModels.Values.Any(v => v.HasChanges);
            }

            RaiseSaveCommandCanExecuteChanged();
        }

        private void OnValidationStateChanged(ValidationStateChangedEvent e)
        {
            if (e is null)
            {
                return;
            }

            string identifier = _viewModels.FirstOrDefault(p => p.Value.GetType().Name == e.Source).Key ?? e.Source;
            if (e.HasErrors)
            {
                _childrenWithErrors.Add(identifier);
            }
            else
            {
                _childrenWithErrors.Remove(identifier);
            }

            RaiseSaveCommandCanExecuteChanged();
        }

        #endregion

        #region Theme, feedback, versions, service events

        private void ToggleTheme() => _themeService.ToggleTheme();

        /// <summary>Steps through the light, dark and high-contrast themes in turn.</summary>
        private void CycleTheme()
        {
            AppTheme[] cycle = { AppTheme.Light, AppTheme.Dark, AppTheme.HighContrast, AppTheme.LightHA, AppTheme.DarkHA };
            int index = Array.IndexOf(cycle, CurrentTheme);
            _themeService.SetTheme(cycle[(index + 1) % cycle.Length]);
        }

        private void OpenFeedback(string feedbackType)
        {
            _subFormFactory.CreateFeedbackView(feedbackType).ShowDialog();
        }

        private static string GetLocalUiVersion() => Helpers.UiVersionHelper.GetRunningUiVersion()?.ToString();

        /// <summary>
        /// An update is offered when the service knows a newer version than this window's, on the
        /// channel the preview preference chooses.
        /// </summary>
        private bool TryGetUpdateAvailableText(SelfUpdateStatusResponse status, out string text)
        {
            text = null;
            bool preview = _previewBuildsPreference ?? status.IsPreviewEnabled;
            string latest = preview && !string.IsNullOrEmpty(status.LatestPreviewVersion) ? status.LatestPreviewVersion : status.LatestProductionVersion;
            if (!Version.TryParse(latest, out Version latestVersion) || !Version.TryParse(GetLocalUiVersion(), out Version running)
                || latestVersion.CompareTo(running) <= 0)
            {
                return false;
            }

            text = $"Version {latest} is available";
            return true;
        }

        private async Task ReportUiOpenedAsync()
        {
            try
            {
                await UiUsageClient.ReportOpenedAsync(new UiUsageOpenedRequest
                {
                    CorrelationId = UsageCorrelationId,
                    UserName = Environment.UserName,
                    MachineName = Environment.MachineName
                }).ConfigureAwait(false);
            }
            catch (Exception ex)
            {
                _UILogger?.LogDebug("Reporting the opened settings window failed: " + ex.Message);
            }
        }

        /// <summary>Reads the service's last reachability report; with <paramref name="runNow"/> it runs the checks first.</summary>
        private async Task CheckNetworkReachabilityAsync(bool runNow)
        {
            try
            {
                INetworkReachabilityClient client = _subFormFactory.Retrieve<INetworkReachabilityClient>();
                EndpointReachabilityReport report = runNow
                    ? await client.RunAsync().ConfigureAwait(false)
                    : await client.GetLastReportAsync().ConfigureAwait(false);
                string tooltip = report is null ? "Check network endpoint reachability" : "Network endpoints: " + report.Summary;
                if (_uiDispatcher != null)
                {
                    _uiDispatcher.Invoke(() => NetworkStatusTooltip = tooltip);
                }
                else
                {
                    NetworkStatusTooltip = tooltip;
                }
            }
            catch (Exception ex)
            {
                _UILogger?.LogDebug("Reading the network reachability failed: " + ex.Message);
            }
        }

        private void OnFeaturesRefreshed(FeaturesRefreshedEvent e) => DetermineVisibility();

        private void OnNewVersionAvailable(NewVersionAvailableEvent e) => _ = RefreshUpdateAvailableLinkAsync();

        private void OnPreviewBuildPreferenceChanged(PreviewBuildPreferenceChangedEvent e)
        {
            _previewBuildsPreference = e?.AllowPreviewBuilds;
            _ = RefreshUpdateAvailableLinkAsync();
        }

        private void OnServiceUpdateStarting(ServiceUpdateStartingEvent e)
        {
            MessageDialogService?.Show(
                $"The service is being updated to version {e?.TargetVersion}. Unsaved changes should be applied once it is back.",
                "Service Update");
        }

        private void OnServiceRestartStarting(ServiceRestartStartingEvent e)
        {
            _UILogger?.LogInformation("The service is restarting; the settings window waits for it to reconnect.");
        }

        private void OnServiceReconnected(ServiceReconnectedEvent e)
        {
            _connectionMonitorWake.TrySetResult(true);
            _connectionMonitorWake = new TaskCompletionSource<bool>(TaskCreationOptions.RunContinuationsAsynchronously);
            _ = AcquireSessionLockAsync();
            _ = RefreshUpdateAvailableLinkAsync();
        }

        private void ShowVersionUpgradedNotificationIfNeeded()
        {
            _uiLogger?.LogDebug("ShowVersionUpgradedNotificationIfNeeded: evaluating whether to show the post-upgrade notification.");

            if (_viewPreferenceService == null || MessageDialogService == null)
            {
                _uiLogger?.LogDebug($"Upgrade notification skipped: required service is null (viewPreferenceService null={_viewPreferenceService == null}, messageDialogService null={MessageDialogService == null}).");
                return;
            }

            // Upgrade checks compare the assembly version numerically; the display version is only
            // logged.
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
                if (Version.TryParse(shownVersionText, out var shownVersion) && runningVersion.CompareTo(shownVersion) == 0)
                {
                    _uiLogger?.LogDebug($"Installer pending version '{pendingVersionText}' matches running version, but this user was already shown the welcome for {shownVersionText} - skipping.");
                    return;
                }

                _uiLogger?.LogInformation($"Installer requested the welcome notification for version {runningVersionText} - showing it and recording it as shown for this user.");
                ShowWelcomeAndMarkNotificationSeen(runningVersionText, true);
                return;
            }

            if (!string.IsNullOrWhiteSpace(pendingVersionText))
            {
                _uiLogger?.LogDebug($"Installer pending version '{pendingVersionText}' does not match running version '{runningVersionText}'; evaluating legacy version history.");
            }

            // A missing last-seen value is treated as a first run, and an unparsable one as
            // unknown; both show the welcome.
            if (string.IsNullOrWhiteSpace(lastSeenVersionText))
            {
                _uiLogger?.LogInformation($"No previously seen version recorded (clean install / first run) - showing welcome notification for version {runningVersionText}.");
                ShowWelcomeAndMarkNotificationSeen(runningVersionText, false);
                return;
            }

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

            // On rollback no notification is shown, but the last-seen value is lowered to the
            // running version, so upgrading again later shows the welcome.
            if (comparison < 0)
            {
                _viewPreferenceService.LastSeenVersion = runningVersionText;
                _uiLogger?.LogDebug($"Upgrade notification skipped: running version {runningVersionText} is older than last seen {lastSeenVersionText} (rollback) - last seen version updated.");
                return;
            }

            _uiLogger?.LogInformation($"Publisher upgraded from {lastSeenVersionText} to {runningVersionText} - showing welcome notification.");
            ShowWelcomeAndMarkNotificationSeen(runningVersionText, false);
        }

        /// <summary>Shows the welcome to this version and records it, so it shows once per user and version.</summary>
        private void ShowWelcomeAndMarkNotificationSeen(string runningVersionText, bool requestedByInstaller)
        {
            MessageDialogService.Show($"Welcome to version {ApplicationVersion}. The release notes list what is new: {_releaseNotesLinkUrl}",
                "What's New", MessageDialogButton.OK);
            _viewPreferenceService.LastSeenVersion = runningVersionText;
            if (requestedByInstaller)
            {
                _viewPreferenceService.WelcomeNotificationShownVersion = runningVersionText;
            }
        }

        #endregion
    }
}
