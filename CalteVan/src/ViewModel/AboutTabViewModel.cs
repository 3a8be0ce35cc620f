using AlroRex.ConfigApi.Client.Interfaces;
using AlroRex.ConfigApi.DTOs;
using AlroRex.Events;
using AlroRex.Factories;
using AlroRex.Services.Interfaces;
using AlroRex.Settings;
using AlroRex.UI.Services;
using CalteVan.UIResources;
using velveren.Logger.Extensions;
using System;
using System.Reflection;
using System.Security.Principal;
using System.Threading.Tasks;
using System.Windows.Input;
using static PelbeFen.Enums;

namespace CalteVan.ViewModel
{
    /// <summary>
    /// The About page: the UI and service versions, the service's self-update (upgrade now, switch it
    /// off, preview builds) and a restart of the service. The two self-update switches are settings
    /// that Apply saves.
    /// </summary>
    public class AboutTabViewModel : ViewModelBase
    {
        private readonly ICoreSettingsService _coreSettingsService;
        private readonly ISelfUpdateClient _selfUpdateClient;
        private readonly IServiceActionClient _serviceActionClient;
        private bool _loading;
        private bool _disableSelfUpdate;
        private bool _allowPreviewBuilds;
        private string _serviceVersion;
        private string _latestVersion;
        private bool _isUpdateAvailable;

        public AboutTabViewModel(
            ICoreSettingsService coreSettingsService,
            ISelfUpdateClient selfUpdateClient,
            IServiceActionClient serviceActionClient,
            IMessageDialogService messageDialogService,
            IEventAggregator eventAggregator,
            ILoggerFactory loggerFactory = null)
            : base(loggerFactory)
        {
            _coreSettingsService = coreSettingsService ?? throw new ArgumentNullException(nameof(coreSettingsService));
            _selfUpdateClient = selfUpdateClient ?? throw new ArgumentNullException(nameof(selfUpdateClient));
            _serviceActionClient = serviceActionClient ?? throw new ArgumentNullException(nameof(serviceActionClient));
            MessageDialogService = messageDialogService;
            EventAggregator = eventAggregator;

            CheckForUpdatesCommand = new DelegateCommand(async () => await RefreshStatusAsync(), () => !IsLoading);
            UpgradeNowCommand = new DelegateCommand(async () => await UpgradeNowAsync(), () => !IsLoading && !DisableSelfUpdate);
            RestartServiceCommand = new DelegateCommand(async () => await RestartServiceAsync(), () => !IsLoading);

            LoadFrom(_coreSettingsService.GetCoreSettings());
        }

        public string UiVersion => Assembly.GetExecutingAssembly().GetName().Version?.ToString();

        public string ServiceVersion
        {
            get => _serviceVersion;
            private set => SetProperty(ref _serviceVersion, value);
        }

        /// <summary>The newest version of the release channel the settings choose.</summary>
        public string LatestVersion
        {
            get => _latestVersion;
            private set => SetProperty(ref _latestVersion, value);
        }

        public bool IsUpdateAvailable
        {
            get => _isUpdateAvailable;
            private set => SetProperty(ref _isUpdateAvailable, value);
        }

        public bool DisableSelfUpdate
        {
            get => _disableSelfUpdate;
            set
            {
                if (SetProperty(ref _disableSelfUpdate, value))
                {
                    UpdateCommandStates(UpgradeNowCommand);
                    OnSettingEdited();
                }
            }
        }

        public bool AllowPreviewBuilds
        {
            get => _allowPreviewBuilds;
            set
            {
                if (SetProperty(ref _allowPreviewBuilds, value))
                {
                    EventAggregator?.Publish(new PreviewBuildPreferenceChangedEvent { AllowPreviewBuilds = value });
                    OnSettingEdited();
                }
            }
        }

        public ICommand CheckForUpdatesCommand { get; }
        public ICommand UpgradeNowCommand { get; }
        public ICommand RestartServiceCommand { get; }

        public override Task LoadAsync() => RefreshStatusAsync();

        public override void SetSettings(CoreSettings settings)
        {
            if (settings == null)
            {
                return;
            }

            settings.DisableSelfUpdate = DisableSelfUpdate;
            settings.AllowPreviewBuilds = AllowPreviewBuilds;
        }

        public override Task ReloadFromSettingsAsync()
        {
            LoadFrom(_coreSettingsService.GetCoreSettings());
            return RefreshStatusAsync();
        }

        private void LoadFrom(CoreSettings settings)
        {
            _loading = true;
            try
            {
                DisableSelfUpdate = settings?.DisableSelfUpdate ?? false;
                AllowPreviewBuilds = settings?.AllowPreviewBuilds ?? false;
            }
            finally
            {
                _loading = false;
            }

            ResetChangeTracking();
        }

        private void OnSettingEdited()
        {
            if (!_loading)
            {
                PublishSettingsChanged();
            }
        }

        /// <summary>Reads the service version and the newest version of the chosen channel.</summary>
        private async Task RefreshStatusAsync()
        {
            SelfUpdateStatusResponse status = await ExecuteConfigApiCallAsync(() => _selfUpdateClient.GetStatusAsync(),
                "reading the service's update status", "Update Status").ConfigureAwait(true);
            if (status == null)
            {
                return;
            }

            ServiceVersion = status.ServiceVersion;
            LatestVersion = AllowPreviewBuilds ? status.LatestPreviewVersion : status.LatestProductionVersion;
            IsUpdateAvailable = status.IsServiceUpdateAvailable;
        }

        /// <summary>Asks the service to upgrade itself to the newest version of the chosen channel.</summary>
        private async Task UpgradeNowAsync()
        {
            IsLoading = true;
            UpdateCommandStates(CheckForUpdatesCommand, UpgradeNowCommand, RestartServiceCommand);
            try
            {
                await RefreshStatusAsync().ConfigureAwait(true);
                if (!IsUpdateAvailable)
                {
                    MessageDialogService?.ShowInformation("The latest version is already installed.", "Upgrade", MessageDialogButton.OK);
                    return;
                }

                if (MessageDialogService?.ShowQuestion($"Upgrade to version {LatestVersion} now? The service restarts during the upgrade.", "Upgrade", MessageDialogButton.YesNo) != MessageDialogResult.Yes)
                {
                    return;
                }

                var request = new ServiceUpdateRequest
                {
                    ReleaseType = AllowPreviewBuilds ? ReleaseType.Preview : ReleaseType.Production,
                    RequestedBy = WindowsIdentity.GetCurrent()?.Name ?? Environment.UserName,
                    IsUserInitiated = true
                };
                ServiceUpdateResponse response = await ExecuteConfigApiCallAsync(() => _selfUpdateClient.RequestServiceUpdateAsync(request),
                    "requesting the upgrade", "Upgrade").ConfigureAwait(true);
                if (response?.Accepted == true)
                {
                    MessageDialogService?.ShowInformation("The upgrade was started.", "Upgrade", MessageDialogButton.OK);
                }
                else if (response != null)
                {
                    MessageDialogService?.ShowError(response.Message, "Upgrade", MessageDialogButton.OK);
                }
            }
            finally
            {
                IsLoading = false;
                UpdateCommandStates(CheckForUpdatesCommand, UpgradeNowCommand, RestartServiceCommand);
            }
        }

        private async Task RestartServiceAsync()
        {
            if (MessageDialogService?.ShowQuestion("Restart the publishing service now? A running synchronization is stopped.", "Restart Service", MessageDialogButton.YesNo) != MessageDialogResult.Yes)
            {
                return;
            }

            if (await ExecuteConfigApiCallAsync(() => _serviceActionClient.RestartServiceAsync(), "restarting the service", "Restart Service").ConfigureAwait(true))
            {
                _uiLogger?.LogInformation("Service restart requested from the About page.");
            }
        }
    }
}
