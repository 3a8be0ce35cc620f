using AlroRex.ConfigApi.Client.Interfaces;
using AlroRex.ConfigApi.DTOs;
using AlroRex.Events;
using AlroRex.Factories;
using AlroRex.Services.Interfaces;
using AlroRex.Settings;
using AlroRex.UI.Services;
using CalteVan.DI;
using CalteVan.UIResources;
using CalteVan.Wrapper.Wsus;
using TordeNia;
using TordeNia.ConfigMgr;
using TordeNia.Wsus;
using velveren.Logger.Extensions;
using System;
using System.Collections.Generic;
using System.Linq;
using System.Threading.Tasks;
using System.Windows.Input;
using static PelbeFen.Enums;

namespace CalteVan.ViewModel.Wsus
{
    /// <summary>
    /// The WSUS › Options page: how updates are shown in the WSUS console (SQL account), the automatic
    /// cleanup, the ConfigMgr software update point (sync, WCM component) and the WSUS tools (update
    /// manager wizard, unreferenced folders). The settings are saved with the window's Apply.
    /// </summary>
    public class WsusOptionsViewModel : ViewModelBase
    {
        private const string WcmComponentName = "SMS_WSUS_CONFIGURATION_MANAGER";

        private readonly ICoreSettingsService _coreSettingsService;
        private readonly IWsusService _wsusService;
        private readonly IConfigMgrClient _configMgrClient;
        private readonly ICertificateClient _certificateClient;
        private readonly ISubFormFactory _subFormFactory;
        private WsusOptionsWrapper _settings;
        private string _wcmComponentStatus;

        public WsusOptionsViewModel(
            ICoreSettingsService coreSettingsService,
            IWsusService wsusService,
            IConfigMgrClient configMgrClient,
            ICertificateClient certificateClient,
            ISubFormFactory subFormFactory,
            IEventAggregator eventAggregator,
            IMessageDialogService messageDialogService,
            ILoggerFactory loggerFactory = null)
            : base(loggerFactory)
        {
            _coreSettingsService = coreSettingsService ?? throw new ArgumentNullException(nameof(coreSettingsService));
            _wsusService = wsusService ?? throw new ArgumentNullException(nameof(wsusService));
            _configMgrClient = configMgrClient;
            _certificateClient = certificateClient;
            _subFormFactory = subFormFactory ?? throw new ArgumentNullException(nameof(subFormFactory));
            EventAggregator = eventAggregator;
            MessageDialogService = messageDialogService;

            RunWizardCommand = new DelegateCommand(async () => await RunWizardAsync());
            ShowUnreferencedFoldersCommand = new DelegateCommand(() => _subFormFactory.CreateUnreferencedFoldersView().ShowDialog());
            ConfigureSmsProviderCommand = new DelegateCommand(() => _subFormFactory.CreateSmsProviderConnectionView().ShowDialog());
            TestSqlCredentialsCommand = new DelegateCommand(async () => await TestSqlCredentialsAsync(), () => Settings?.IsProperlyConfigured() == true);
            SupDeltaSyncCommand = new DelegateCommand(async () => await TriggerSupSyncAsync(false), () => _configMgrClient != null);
            SupFullSyncCommand = new DelegateCommand(async () => await TriggerSupSyncAsync(true), () => _configMgrClient != null);
            QueryWcmCommand = new DelegateCommand(async () => await QueryWcmAsync(), () => _configMgrClient != null);
            RestartWcmCommand = new DelegateCommand(async () => await RestartWcmAsync(), () => _configMgrClient != null);

            SetSettings(_coreSettingsService.GetCoreSettings());
        }

        public WsusOptionsWrapper Settings
        {
            get => _settings;
            private set => SetProperty(ref _settings, value);
        }

        /// <summary>State of the WSUS configuration manager component, as last queried.</summary>
        public string WcmComponentStatus
        {
            get => _wcmComponentStatus;
            private set => SetProperty(ref _wcmComponentStatus, value);
        }

        public ICommand RunWizardCommand { get; }
        public ICommand ShowUnreferencedFoldersCommand { get; }
        public ICommand ConfigureSmsProviderCommand { get; }
        public ICommand TestSqlCredentialsCommand { get; }
        public ICommand SupDeltaSyncCommand { get; }
        public ICommand SupFullSyncCommand { get; }
        public ICommand QueryWcmCommand { get; }
        public ICommand RestartWcmCommand { get; }

        /// <summary>
        /// Wraps the given settings; the wrapper writes each edit into them, and Apply saves them.
        /// </summary>
        public override void SetSettings(CoreSettings settings)
        {
            if (Settings != null)
            {
                Settings.PropertyChanged -= Settings_PropertyChanged;
                // Settings read again for a save get this page's edits.
                if (settings != null && !ReferenceEquals(settings, Settings.Model))
                {
                    var target = new WsusOptionsWrapper(settings)
                    {
                        ShowUpdates = Settings.ShowUpdates,
                        UseSystemAccount = Settings.UseSystemAccount,
                        SqlLogin = Settings.SqlLogin,
                        SqlPassword = Settings.SqlPassword,
                        EnableAutomaticCleanup = Settings.EnableAutomaticCleanup,
                        DeleteOnlyVELVERENUpdates = Settings.DeleteOnlyVELVERENUpdates,
                        DeleteUnneededUpdateFiles = Settings.DeleteUnneededUpdateFiles,
                        DoNotAppendRepublishedUpdates = Settings.DoNotAppendRepublishedUpdates,
                        WsusPublishingConcurrency = Settings.WsusPublishingConcurrency
                    };
                }
            }

            Settings = settings == null ? null : new WsusOptionsWrapper(settings);
            if (Settings != null)
            {
                Settings.PropertyChanged += Settings_PropertyChanged;
            }
        }

        public override Task ReloadFromSettingsAsync()
        {
            SetSettings(_coreSettingsService.GetCoreSettings());
            ResetChangeTracking();
            return Task.CompletedTask;
        }

        public override bool HasErrors => base.HasErrors || (Settings?.HasErrors ?? false);

        private void Settings_PropertyChanged(object sender, System.ComponentModel.PropertyChangedEventArgs e)
        {
            UpdateCommandStates(TestSqlCredentialsCommand);
            PublishSettingsChanged();
            EventAggregator?.Publish(new ValidationStateChangedEvent(InstanceIdentifier, HasErrors));
        }

        /// <summary>
        /// Opens the wizard that modifies published updates (revise, expire, re-sign, delete) for the
        /// products enabled for WSUS. Re-signing is offered when WSUS has a code-signing certificate.
        /// </summary>
        private async Task RunWizardAsync()
        {
            CoreSettings settings = _coreSettingsService.GetCoreSettings();
            List<SearchPattern> enabledProducts = (settings.UpdatableApplications ?? new List<SearchPattern>())
                .Concat(settings.CustomUpdatableApplications ?? new List<SearchPattern>())
                .ToList();

            bool enableResign = false;
            if (_certificateClient != null)
            {
                enableResign = await ExecuteConfigApiCallAsync(
                    async () => await _certificateClient.GetWsusCodeSigningCertificateAsync().ConfigureAwait(true) != null,
                    "reading the WSUS code-signing certificate", "WSUS Certificate").ConfigureAwait(true);
            }

            _subFormFactory.CreateUpdatesModificationWizardView(enabledProducts, enableResign).ShowDialog();
        }

        /// <summary>Tests the WSUS database credentials (or the system account) on the service.</summary>
        private async Task TestSqlCredentialsAsync()
        {
            var request = new WsusSqlConnectionTestRequestDto(Settings.UseSystemAccount, Settings.SqlLogin, Settings.SqlPassword);
            bool? connected = await ExecuteConfigApiCallAsync<bool?>(
                async () => await _wsusService.TestSqlConnection(request).ConfigureAwait(true),
                "testing the WSUS database connection", "SQL Connection").ConfigureAwait(true);
            if (connected == true)
            {
                MessageDialogService?.Show("The connection to the WSUS database succeeded.", "SQL Connection", MessageDialogButton.OK);
            }
            else if (connected == false)
            {
                MessageDialogService?.ShowError("The connection to the WSUS database failed. Check the login and password.", "SQL Connection", MessageDialogButton.OK);
            }
        }

        /// <summary>Asks the site's software update point for a delta or a full synchronization.</summary>
        private async Task TriggerSupSyncAsync(bool fullSync)
        {
            bool started = await ExecuteConfigApiCallAsync(
                async () => { await _configMgrClient.TriggerSupSyncNow(fullSync).ConfigureAwait(true); },
                "starting the software update point synchronization", "Software Update Point").ConfigureAwait(true);
            if (started)
            {
                MessageDialogService?.Show("The software update point synchronization was started. Its progress is logged in wsyncmgr.log on the site server.",
                    "Software Update Point", MessageDialogButton.OK);
            }
        }

        private async Task<SmsComponent> FindWcmComponentAsync()
        {
            List<SmsComponent> components = await _configMgrClient.GetComponentsAsync().ConfigureAwait(true);
            return components?.FirstOrDefault(c => c.ComponentName == WcmComponentName);
        }

        /// <summary>Reads the state of the WSUS configuration manager component.</summary>
        private async Task QueryWcmAsync()
        {
            await ExecuteConfigApiCallAsync(async () =>
            {
                SmsComponent component = await FindWcmComponentAsync().ConfigureAwait(true);
                // Without the component the status stays as it was.
                if (component != null)
                {
                    SmsComponentState state = await _configMgrClient.QueryComponent(component).ConfigureAwait(true);
                    WcmComponentStatus = state.ToString();
                }
            }, "querying the status of the WCM component", "Component Query Failure").ConfigureAwait(true);
        }

        /// <summary>Restarts the WSUS configuration manager component, then reads its state again.</summary>
        private async Task RestartWcmAsync()
        {
            bool restarted = await ExecuteConfigApiCallAsync(async () =>
            {
                SmsComponent component = await FindWcmComponentAsync().ConfigureAwait(true);
                if (component != null)
                {
                    await _configMgrClient.RestartComponent(component).ConfigureAwait(true);
                }
            }, "restarting the WCM component", "Error").ConfigureAwait(true);

            if (restarted)
            {
                await QueryWcmAsync().ConfigureAwait(true);
            }
        }
    }
}
