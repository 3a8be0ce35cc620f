using AlroRex.ConfigApi.Client.Interfaces;
using AlroRex.ConfigApi.DTOs;
using AlroRex.Events;
using AlroRex.Factories;
using AlroRex.Repositories;
using AlroRex.Services.Interfaces;
using AlroRex.UI.Services;
using CalteVan.ViewModel.ConfigMgr;
using CalteVan.ViewModel.Intune;
using CalteVan.ViewModel.Migration;
using CalteVan.ViewModel.Settings.Tabs;
using velveren.Logger.Extensions;
using System;
using System.Collections.Generic;
using System.Linq;
using System.Threading.Tasks;
using TordeNia;
using static PelbeFen.Enums;

namespace CalteVan.ViewModel.Settings
{
    /// <summary>
    /// The main window's child view models (the tabs), the run started from the window and the
    /// session commands of its title bar.
    /// </summary>
    public partial class MainSettingsWindowViewModel
    {
        private ConfigMgrBaseScanTabViewModel _wsusScanTabViewModel;
        private ConfigMgrBaseScanTabViewModel _configMgrScanTabViewModel;
        private IntuneScanTabViewModel _intuneAppsScanTabViewModel;
        private IntuneScanTabViewModel _intuneUpdatesScanTabViewModel;

        public GeneralTabViewModel GeneralTabViewModel => GetViewModel<GeneralTabViewModel>();

        public WsusUpdatesTabViewModel WsusUpdatesTabViewModel => GetViewModel<WsusUpdatesTabViewModel>();

        public ConfigMgrAppsTabViewModel ConfigMgrAppsTabViewModel => GetViewModel<ConfigMgrAppsTabViewModel>();

        public IntuneAppsTabViewModel IntuneAppsTabViewModel => GetViewModel<IntuneAppsTabViewModel>();

        public IntuneUpdatesTabViewModel IntuneUpdatesTabViewModel => GetViewModel<IntuneUpdatesTabViewModel>();

        public AboutTabViewModel AboutTabViewModel => GetViewModel<AboutTabViewModel>();

        public SyncScheduleTabViewModel SyncScheduleViewModel => GetViewModel<SyncScheduleTabViewModel>();

        public AdvancedTabViewModel AdvancedOptionsViewModel => GetViewModel<AdvancedTabViewModel>();

        public SmtpSettingsViewModel SmtpSettingsViewModel => GetViewModel<SmtpSettingsViewModel>();

        public WebhookListControlViewModel WebhookListControlViewModel => GetViewModel<WebhookListControlViewModel>();

        public CloudViewModel CloudViewModel => GetViewModel<CloudViewModel>();

        private IntuneOptionsViewModel _intuneOptionsViewModel;

        /// <summary>The options of the tenant that the Intune options pages show; null while there is none.</summary>
        public IntuneOptionsViewModel IntuneOptionsViewModel
        {
            get => _intuneOptionsViewModel;
            private set => SetProperty(ref _intuneOptionsViewModel, value);
        }

        /// <summary>
        /// Shows the tenant's options on the Intune options pages. Each tenant's options are created
        /// once and stay registered, so that Apply saves the edits of every tenant shown.
        /// </summary>
        private void ShowIntuneOptionsOf(TordeNia.Intune.Tenant tenant)
        {
            if (tenant is null)
            {
                return;
            }

            IntuneOptionsViewModel options = _viewModels.Values.OfType<IntuneOptionsViewModel>().FirstOrDefault(v => v.TenantId == tenant.Id);
            if (options is null)
            {
                options = _subFormFactory.CreateIntuneOptionsViewModel(_coreSettingsService.GetCoreSettings(), tenant);
                RegisterChild(options);
            }

            IntuneOptionsViewModel = options;
        }

        /// <summary>
        /// Creates the tabs that the window owns and registers them, so that Apply saves what each
        /// changed and reloads them after a save. The tabs that have a view of their own are handed
        /// in by the factory through <see cref="SetChildViewModels"/>.
        /// </summary>
        private void InitializeChildViewModels()
        {
            RegisterChild(_subFormFactory.Retrieve<GeneralTabViewModel>());
            RegisterChild(_subFormFactory.Retrieve<WsusUpdatesTabViewModel>());
            RegisterChild(_subFormFactory.Retrieve<Wsus.WsusOptionsViewModel>());
            RegisterChild(_subFormFactory.Retrieve<ConfigMgrAppsTabViewModel>());
            RegisterChild(_subFormFactory.Retrieve<BaseInstallOptionsViewModel>());
            RegisterChild(_subFormFactory.Retrieve<IntuneAppsTabViewModel>());
            RegisterChild(_subFormFactory.Retrieve<IntuneUpdatesTabViewModel>());
            RegisterChild(_subFormFactory.Retrieve<AboutTabViewModel>());

            // The WSUS and ConfigMgr scan tabs read the same database scan settings.
            IEventAggregator eventAggregator = EventAggregator;
            IValidationService validationService = _subFormFactory.Retrieve<IValidationService>();
            IConfigMgrService configMgrService = _subFormFactory.Retrieve<IConfigMgrService>();
            ConfigMgrSqlDbRepository sqlDbRepository = _subFormFactory.Retrieve<ConfigMgrSqlDbRepository>();
            _configMgrScanTabViewModel = new ConfigMgrBaseScanTabViewModel(ScanTabTarget.ConfigMgr, _coreSettingsService,
                configMgrService, sqlDbRepository, _subFormFactory, eventAggregator, validationService, MessageDialogService,
                loggerFactory: _loggerFactory);
            _wsusScanTabViewModel = new ConfigMgrBaseScanTabViewModel(ScanTabTarget.Wsus, _coreSettingsService,
                configMgrService, sqlDbRepository, _subFormFactory, eventAggregator, validationService, MessageDialogService,
                _configMgrScanTabViewModel.Settings, _loggerFactory);
            RegisterChild(_configMgrScanTabViewModel);
            RegisterChild(_wsusScanTabViewModel);

            IIntuneClient intuneClient = _subFormFactory.Retrieve<IIntuneClient>();
            _intuneAppsScanTabViewModel = new IntuneScanTabViewModel(intuneClient, _subFormFactory, eventAggregator,
                ScanTabTarget.IntuneApps, _loggerFactory, _coreSettingsService);
            _intuneUpdatesScanTabViewModel = new IntuneScanTabViewModel(intuneClient, _subFormFactory, eventAggregator,
                ScanTabTarget.IntuneUpdates, _loggerFactory, _coreSettingsService);
            RegisterChild(_intuneAppsScanTabViewModel);
            RegisterChild(_intuneUpdatesScanTabViewModel);
        }

        /// <summary>
        /// Takes the child view models that the factory created together with their views.
        /// </summary>
        public void SetChildViewModels(SyncScheduleTabViewModel syncScheduleTabViewModel, AdvancedTabViewModel advancedTabViewModel,
            SmtpSettingsViewModel smtpSettingsViewModel, WebhookListControlViewModel webhookListControlViewModel,
            MigrationViewModel migrationViewModel, SaaS.ManageConnectionViewModel manageConnectionViewModel, CloudViewModel cloudViewModel)
        {
            RegisterChild(syncScheduleTabViewModel);
            RegisterChild(advancedTabViewModel);
            RegisterChild(smtpSettingsViewModel);
            RegisterChild(webhookListControlViewModel);
            RegisterChild(migrationViewModel);
            RegisterChild(manageConnectionViewModel);
            RegisterChild(cloudViewModel);
        }

        private void RegisterChild(ViewModelBase viewModel)
        {
            if (viewModel is null)
            {
                return;
            }

            // The children publish their changes and validation state to the window's aggregator.
            if (viewModel.EventAggregator is null)
            {
                viewModel.EventAggregator = EventAggregator;
            }

            RegisterViewModel(viewModel);
        }

        /// <summary>
        /// Starts a run on the service: unsaved changes are saved first (the run reads the saved
        /// settings), then the run picker offers a full, a selective or a scheduled run.
        /// </summary>
        public async Task SyncNowAsync()
        {
            if (HasChanges)
            {
                MessageDialogResult answer = MessageDialogService.ShowQuestion(
                    "The settings have unsaved changes. The run uses the saved settings.\n\nSave the changes before starting the run?",
                    "Run Synchronization", MessageDialogButton.YesNoCancel);
                if (answer == MessageDialogResult.Cancel)
                {
                    return;
                }

                if (answer == MessageDialogResult.Yes && !await SaveSettingsAsync().ConfigureAwait(true))
                {
                    return;
                }
            }

            try
            {
                SyncRunOptionsDto options = await _subFormFactory.Retrieve<ISyncStatusClient>().GetRunOptionsAsync().ConfigureAwait(true);
                List<SelectiveSyncDisplay> flaggedProducts = _coreSettingsService.GetSelectiveSyncProducts() ?? new List<SelectiveSyncDisplay>();
                RunSyncPickerOptionViewModel choice = _subFormFactory.ShowRunSyncPicker(options, flaggedProducts);
                if (choice is null)
                {
                    return;
                }

                switch (choice.Kind)
                {
                    case RunSyncPickerKind.Schedule when choice.ScheduleId.HasValue:
                        _UILogger?.LogInformation($"Run of schedule {choice.ScheduleId.Value} requested from the settings window.");
                        await _serviceActionClient.RunScheduleAsync(choice.ScheduleId.Value).ConfigureAwait(true);
                        break;
                    case RunSyncPickerKind.Selective:
                        _UILogger?.LogInformation("Selective run requested from the settings window.");
                        await _serviceActionClient.RunAsync(true).ConfigureAwait(true);
                        break;
                    case RunSyncPickerKind.Full:
                        _UILogger?.LogInformation("Full run requested from the settings window.");
                        await _serviceActionClient.RunAsync(false).ConfigureAwait(true);
                        break;
                }
            }
            catch (Exception ex)
            {
                _UILogger?.LogException("Error starting a synchronization run: " + ex.Message, ex);
                MessageDialogService.ShowError("The synchronization could not be started: " + ex.Message, "Run Synchronization", MessageDialogButton.OK);
            }
        }

        /// <summary>Takes the edit session over from its holder (title bar, read-only mode).</summary>
        private void OnTakeoverSession(bool skipConfirm)
        {
            TakeOverSessionAndCloseAsync(skipConfirm);
        }

        /// <summary>Shows who holds the edit session and the other open sessions.</summary>
        private async void OnShowSessionInfo()
        {
            try
            {
                UiSessionLockResponse status = await _uiSessionClient.GetStatusAsync().ConfigureAwait(true);
                var lines = new List<string>();
                IEnumerable<UiSessionInfo> editing = status?.ActiveSessions ?? _activeSessions;
                foreach (UiSessionInfo session in editing)
                {
                    string idle = session.IdleDuration.HasValue ? $" (idle {session.IdleDuration.Value.TotalMinutes:F0} min)" : string.Empty;
                    lines.Add($"Editing: {session.UserName} on {session.MachineName}{idle}");
                }

                foreach (UiSessionInfo session in status?.ObserverSessions ?? new List<UiSessionInfo>())
                {
                    lines.Add($"Viewing: {session.UserName} on {session.MachineName}");
                }

                if (lines.Count == 0)
                {
                    lines.Add("No other session is open.");
                }

                lines.Add(IsReadOnly ? "This window is read-only." : "This window holds the settings for editing.");
                MessageDialogService.Show(string.Join(Environment.NewLine, lines), "Settings Sessions", MessageDialogButton.OK);
            }
            catch (Exception ex)
            {
                _UILogger?.LogException("Error reading the settings sessions: " + ex.Message, ex);
                MessageDialogService.ShowError("The session information could not be read: " + ex.Message, "Settings Sessions", MessageDialogButton.OK);
            }
        }

        /// <summary>Shows the current user's permissions on the service.</summary>
        private async void OnShowPermissions()
        {
            try
            {
                PermissionsResponse permissions = await _subFormFactory.Retrieve<IPermissionsClient>().GetPermissionsAsync().ConfigureAwait(true);
                _subFormFactory.CreatePermissionsDialogView(permissions).ShowDialog();
            }
            catch (Exception ex)
            {
                _UILogger?.LogException("Error reading the permissions: " + ex.Message, ex);
                MessageDialogService.ShowError("The permissions could not be read: " + ex.Message, "Permissions", MessageDialogButton.OK);
            }
        }

        /// <summary>Tests the reachability of the service's network endpoints and shows the result.</summary>
        private void OnShowNetworkReachability()
        {
            var viewModel = new NetworkReachabilityDialogViewModel(_subFormFactory.Retrieve<INetworkReachabilityClient>(), _loggerFactory);
            _subFormFactory.CreateNetworkReachabilityDialogView(viewModel).ShowDialog();
            _ = CheckNetworkReachabilityAsync(false);
        }
    }
}
