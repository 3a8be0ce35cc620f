using AlroRex.ConfigApi.Client.Interfaces;
using AlroRex.Factories;
using AlroRex.Services.Interfaces;
using AlroRex.Settings;
using CalteVan.UIResources;
using velveren.Logger.Extensions;
using System;
using System.Collections.Generic;
using System.Diagnostics;
using System.IO;
using System.Linq;
using System.Threading.Tasks;
using System.Windows.Input;
using Severity = VellaRix.Logger.Severity;

namespace CalteVan.ViewModel
{
    /// <summary>
    /// General › Logging: the service log's level, size and count (written into the settings by
    /// <see cref="SetSettings"/>), and the buttons that open the service's logs and this program's own.
    /// </summary>
    public class LoggingViewModel : ViewModelBase
    {
        private readonly ICoreSettingsService _coreSettingsService;
        private readonly IServiceActionClient _serviceActionClient;
        private Severity _minimumSeverity;
        private int _logMaxSize;
        private int _logMaxCount;

        public LoggingViewModel(ICoreSettingsService coreSettingsService, IServiceActionClient serviceActionClient, ILoggerFactory loggerFactory = null)
            : base(loggerFactory)
        {
            _coreSettingsService = coreSettingsService ?? throw new ArgumentNullException(nameof(coreSettingsService));
            _serviceActionClient = serviceActionClient;
            OpenServiceLogCommand = new DelegateCommand(async () => await OpenServiceLogAsync(null), () => _serviceActionClient != null);
            // The service splits its log by category: the sync engine writes RallaTix-Sync.log beside the others.
            OpenSyncLogCommand = new DelegateCommand(async () => await OpenServiceLogAsync("RallaTix-" + LogCategory.Sync.ToLogName() + ".log"), () => _serviceActionClient != null);
            OpenConsoleLogCommand = new DelegateCommand(() => OpenLog(_uiLogger.FullPath, "Console Log"), () => _uiLogger != null);
            LoadFrom(_coreSettingsService.GetCoreSettings());
        }

        public IReadOnlyList<Severity> Severities { get; } = Enum.GetValues(typeof(Severity)).Cast<Severity>().ToList();

        public Severity MinimumSeverity { get => _minimumSeverity; set => SetProperty(ref _minimumSeverity, value); }

        /// <summary>The log's size in MB before it rolls over (the settings keep it within the registry's limit).</summary>
        public int LogMaxSize { get => _logMaxSize; set => SetProperty(ref _logMaxSize, value); }

        /// <summary>How many rolled-over logs are kept.</summary>
        public int LogMaxCount { get => _logMaxCount; set => SetProperty(ref _logMaxCount, value); }

        public int LogMaxSizeLimit { get; private set; }

        public int LogMaxCountLimit { get; private set; }

        public ICommand OpenServiceLogCommand { get; }

        public ICommand OpenSyncLogCommand { get; }

        /// <summary>Opens this settings program's own log.</summary>
        public ICommand OpenConsoleLogCommand { get; }

        public override void SetSettings(CoreSettings settings)
        {
            if (settings == null)
            {
                return;
            }

            settings.MinimumSeverity = MinimumSeverity;
            settings.LogMaxSize = LogMaxSize;
            settings.LogMaxCount = LogMaxCount;
        }

        public override Task ReloadFromSettingsAsync()
        {
            LoadFrom(_coreSettingsService.GetCoreSettings());
            return Task.CompletedTask;
        }

        private void LoadFrom(CoreSettings settings)
        {
            if (settings == null)
            {
                return;
            }

            LogMaxSizeLimit = settings.LogMaxSizeLimit;
            LogMaxCountLimit = settings.LogMaxCountLimit;
            MinimumSeverity = settings.MinimumSeverity;
            LogMaxSize = settings.LogMaxSize;
            LogMaxCount = settings.LogMaxCount;
            RaisePropertyChanged(nameof(LogMaxSizeLimit));
            RaisePropertyChanged(nameof(LogMaxCountLimit));
        }

        /// <summary>Opens the service's log folder, or the named log in it.</summary>
        private async Task OpenServiceLogAsync(string fileName)
        {
            string path = await ExecuteConfigApiCallAsync(() => _serviceActionClient.GetServiceLogPathAsync(),
                "reading the service log's path", "Service Log").ConfigureAwait(true);
            if (string.IsNullOrEmpty(path))
            {
                return;
            }

            OpenLog(fileName == null ? path : Path.Combine(path, fileName), "Service Log");
        }

        private void OpenLog(string path, string title)
        {
            try
            {
                Process.Start(new ProcessStartInfo(path) { UseShellExecute = true });
            }
            catch (Exception ex)
            {
                _uiLogger?.LogWarning("Could not open " + path + ": " + ex.Message);
                MessageDialogService?.ShowError(path + " could not be opened: " + ex.Message, title);
            }
        }
    }
}
