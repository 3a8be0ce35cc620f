using TordeNia;

namespace CalteVan.Wrapper
{
    /// <summary>
    /// A product's installation logging: whether and where installation logs are written, and
    /// whether logs of failed installations are copied to a second folder (CopyFailedLogs is the
    /// dialog's switch for that folder; it isn't stored).
    /// </summary>
    public class LoggingOptionsWrapper : ModelWrapper<LoggingOptions>
    {
        private bool _copyFailedLogs;

        public LoggingOptionsWrapper(LoggingOptions model) : base(model)
        {
        }

        public bool EnableLogging
        {
            get => GetValue<bool>();
            set => SetValue(value);
        }

        public string LoggingFolder
        {
            get => GetValue<string>();
            set => SetValue(value);
        }

        public string FailedInstallationsLogsFolder
        {
            get => GetValue<string>();
            set => SetValue(value);
        }

        public bool CopyFailedLogs
        {
            get => _copyFailedLogs;
            set => SetProperty(ref _copyFailedLogs, value);
        }
    }
}
