using AlroRex.ConfigApi.Client.Interfaces;
using AlroRex.Events;
using AlroRex.Factories;
using AlroRex.Licensing;
using AlroRex.Services.Interfaces;
using AlroRex.UI.Services;
using CalteVan.UIResources;
using CalteVan.Wrapper.SaaS;
using System;
using System.Threading;
using System.Threading.Tasks;
using System.Windows.Input;
using TallaLin.Interfaces;
using TordeNia;

namespace CalteVan.ViewModel.SaaS
{
    /// <summary>
    /// The cloud tab's connection section: the publisher's connection to the cloud (name, customer,
    /// keys, state), read from the service; Connect runs <see cref="CloudConnectionHelper.Connect"/>
    /// and Test asks the service whether the connection answers.
    /// </summary>
    public class ManageConnectionViewModel : ViewModelBase
    {
        private readonly ICloudConnectionApiClient _cloudConnectionApiClient;
        private readonly ICoreSettingsService _coreSettingsService;
        private readonly IConfigMgrService _configMgrService;
        private readonly IVelverenGeoService _geoService;
        private readonly IVelverenUserAuthSettingsService _userAuthSettingsService;
        private readonly IVelverenUserAuthUsersService _userAuthUsersService;
        private readonly ILicenseService _licenseService;
        private readonly IRegistry _registry;
        private bool _isCloudAvailable = true;
        private bool _isConnecting;

        public override string FeatureUsageKey => "CloudConnection";

        public ManageConnectionViewModel(ICloudConnectionApiClient cloudConnectionApiClient, ICoreSettingsService coreSettingsService,
            IConfigMgrService configMgrService, IVelverenGeoService geoService, IVelverenUserAuthSettingsService userAuthSettingsService,
            IVelverenUserAuthUsersService userAuthUsersService, ILicenseService licenseService, IRegistry registry,
            IEventAggregator eventAggregator, IMessageDialogService messageDialogService, ILoggerFactory loggerFactory = null)
            : base(loggerFactory)
        {
            _cloudConnectionApiClient = cloudConnectionApiClient ?? throw new ArgumentNullException(nameof(cloudConnectionApiClient));
            _coreSettingsService = coreSettingsService;
            _configMgrService = configMgrService;
            _geoService = geoService;
            _userAuthSettingsService = userAuthSettingsService;
            _userAuthUsersService = userAuthUsersService;
            _licenseService = licenseService;
            _registry = registry;
            EventAggregator = eventAggregator;
            MessageDialogService = messageDialogService;
            Title = "Cloud Connection";

            PublisherCloudConfig = new PublisherConnectionWrapper(new PublisherConnection());
            ConnectCommand = new DelegateCommand(async () => await ConnectAsync(), CanConnect);
            TestConnectionCommand = new DelegateCommand(async () => await TestConnectionAsync(), () => PublisherCloudConfig.Connected && !_isConnecting);
            PublisherCloudConfig.PropertyChanged += (_, _) => UpdateCommandStates(ConnectCommand, TestConnectionCommand);
        }

        public PublisherConnectionWrapper PublisherCloudConfig { get; }

        public ICommand ConnectCommand { get; }

        public ICommand TestConnectionCommand { get; }

        /// <summary>Whether the Feature Manager allows the cloud sync; without it nothing can be connected.</summary>
        public bool IsCloudAvailable
        {
            get => _isCloudAvailable;
            private set => SetProperty(ref _isCloudAvailable, value);
        }

        /// <summary>Applies the Feature Manager's cloud sync flag (the factory reads it when it creates the view).</summary>
        public void ApplyCloudFeatureState(bool syncAllowed)
        {
            IsCloudAvailable = syncAllowed;
            PublisherCloudConfig.IsCloudEnabled = syncAllowed;
            UpdateCommandStates(ConnectCommand);
        }

        /// <summary>Reads the publisher's connection from the service; no connection leaves it empty.</summary>
        public override async Task LoadAsync()
        {
            PublisherConnection connection = await ExecuteConfigApiCallAsync(() => _cloudConnectionApiClient.TryGetConnectionAsync(),
                "reading the cloud connection", "Cloud Connection").ConfigureAwait(true);
            if (connection != null)
            {
                PublisherCloudConfig.UpdateConnection(connection);
            }
        }

        private bool CanConnect()
        {
            return IsCloudAvailable && !_isConnecting && !PublisherCloudConfig.Connected
                && !string.IsNullOrWhiteSpace(PublisherCloudConfig.CloudConnectionName) && !PublisherCloudConfig.HasErrors;
        }

        private async Task ConnectAsync()
        {
            _isConnecting = true;
            UpdateCommandStates(ConnectCommand, TestConnectionCommand);
            try
            {
                // The migration request depends on the customer's licence, as the service's own
                // feature manager decides it.
                var featureManager = new FeatureManager(await _licenseService.GetLicense().ConfigureAwait(true), _registry);
                using var cancellationTokenSource = new CancellationTokenSource();
                await CloudConnectionHelper.Connect(MessageDialogService, PublisherCloudConfig, cancellationTokenSource, _configMgrService,
                    _coreSettingsService, _geoService, featureManager, _userAuthSettingsService, _userAuthUsersService,
                    _cloudConnectionApiClient, EventAggregator).ConfigureAwait(true);
            }
            catch (Exception ex)
            {
                ShowErrorDialog("The cloud connection could not be created: " + ex.Message, "Cloud Connection");
            }
            finally
            {
                _isConnecting = false;
                UpdateCommandStates(ConnectCommand, TestConnectionCommand);
            }
        }

        private async Task TestConnectionAsync()
        {
            bool answered = await ExecuteConfigApiCallAsync(() => _cloudConnectionApiClient.TestConnectionAsync(),
                "testing the cloud connection", "Cloud Connection").ConfigureAwait(true);
            MessageDialogService?.Show(answered ? "The cloud connection answers." : "The cloud connection does not answer.", "Cloud Connection");
        }
    }
}
