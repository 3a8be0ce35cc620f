using AlroRex.ConfigApi.Client.Interfaces;
using AlroRex.Factories;
using AlroRex.Services.Interfaces;
using CalteVan.UIResources;
using System;
using System.Threading.Tasks;
using System.Windows.Input;
using AlroRex.Settings;

namespace CalteVan.ViewModel.Migration
{
    /// <summary>
    /// The cloud tab's migration section: whether the ConfigMgr applications are migrated to the
    /// cloud (CoreSettings.MigrationEnabled, saved with the other settings) and how many the
    /// service has discovered for it.
    /// </summary>
    public class MigrationViewModel : ViewModelBase
    {
        private readonly ICoreSettingsService _coreSettingsService;
        private readonly ICloudConnectionApiClient _cloudConnectionApiClient;
        private bool _migrationEnabled;
        private int? _discoveredCount;

        public override string FeatureUsageKey => "CloudMigration";

        public MigrationViewModel(ICoreSettingsService coreSettingsService, ICloudConnectionApiClient cloudConnectionApiClient, ILoggerFactory loggerFactory = null)
            : base(loggerFactory)
        {
            _coreSettingsService = coreSettingsService ?? throw new ArgumentNullException(nameof(coreSettingsService));
            _cloudConnectionApiClient = cloudConnectionApiClient;
            Title = "Migration";
            RefreshDiscoveredCountCommand = new DelegateCommand(async () => await LoadAsync(), () => _cloudConnectionApiClient != null);
            _migrationEnabled = _coreSettingsService.GetCoreSettings()?.MigrationEnabled ?? false;
        }

        public ICommand RefreshDiscoveredCountCommand { get; }

        public bool MigrationEnabled
        {
            get => _migrationEnabled;
            set
            {
                if (SetProperty(ref _migrationEnabled, value))
                {
                    PublishSettingsChanged();
                }
            }
        }

        /// <summary>The applications the service has discovered for migration; null when it has no count.</summary>
        public int? DiscoveredCount
        {
            get => _discoveredCount;
            private set => SetProperty(ref _discoveredCount, value);
        }

        public override async Task LoadAsync()
        {
            if (_cloudConnectionApiClient is null)
            {
                return;
            }

            DiscoveredCount = await ExecuteConfigApiCallAsync(() => _cloudConnectionApiClient.GetMigrationDiscoveredCountAsync(),
                "reading the applications discovered for migration", "Migration").ConfigureAwait(true);
        }

        public override void SetSettings(CoreSettings settings)
        {
            if (settings != null)
            {
                settings.MigrationEnabled = MigrationEnabled;
            }
        }

        public override Task ReloadFromSettingsAsync()
        {
            _migrationEnabled = _coreSettingsService.GetCoreSettings()?.MigrationEnabled ?? false;
            RaisePropertyChanged(nameof(MigrationEnabled));
            return Task.CompletedTask;
        }
    }
}
