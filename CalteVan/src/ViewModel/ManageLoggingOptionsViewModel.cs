/*
 * Edits logging options on a cloned copy through a wrapper, validating folder paths whenever
 * relevant properties or the wrapper's own errors change. The constructor supplies a
 * mode-dependent default folder when logging is off, creates the commands, then subscribes to the
 * wrapper, derives CopyFailedLogs and runs a first validation. Each validation pass adds or
 * removes entries in the base class's error list, raises notifications for the computed error
 * properties and refreshes OK. OK is enabled only when neither the view model's error list nor the
 * wrapper reports errors.
 */
using System.Linq;
using System.Windows.Input;
using AlroRex.UI.Services;
using static PelbeFen.Enums;
using TordeNia;
using CalteVan.UIResources;
using CalteVan.Wrapper;

namespace CalteVan.ViewModel
{
    /// <summary>
    ///     ViewModel for managing Logging options.
    /// </summary>
    public class ManageLoggingOptionsViewModel : ViewModelBase
    {
        #region Fields

        /// <summary>
        /// Selects which of the two default folder strings counts as the default for this instance,
        /// here and in ResetToDefault.
        /// </summary>
        private readonly bool _useProgramData;

        #endregion

        #region Constructors
        public override string FeatureUsageKey => "LoggingOptions";

        /// <summary>
        ///     Initializes a new instance of the <see cref="ManageLoggingOptionsViewModel" /> class.
        /// </summary>
        public ManageLoggingOptionsViewModel(LoggingOptions loggingOptions, bool useProgramData, IValidationService validationService = null) : base()
        {
            _useProgramData = useProgramData;
            ValidationService = validationService;
            // Edits go to the result of Clone rather than to the passed instance.
            ProductLoggingOptions = new LoggingOptionsWrapper(loggingOptions.Clone());

            // Set default logging folder if empty and logging is disabled
            if (!ProductLoggingOptions.EnableLogging)
            {
                var loggingFolder = ProductLoggingOptions.LoggingFolder;
                // The two strings swap with the flag: enabledDefaultFolder is this mode's default,
                // and defaultFolder is the other mode's.
                var enabledDefaultFolder = _useProgramData ? "%ProgramData%\\RallaTixInstallLogs" : "C:\\windows\\ccm\\logs\\RallaTixInstallLogs";
                var defaultFolder = _useProgramData ? "C:\\windows\\ccm\\logs\\RallaTixInstallLogs" : "%ProgramData%\\RallaTixInstallLogs";

                // Only set default if the current folder is empty or holds the other location's default
                if (string.IsNullOrWhiteSpace(loggingFolder) || loggingFolder.Equals(defaultFolder, System.StringComparison.OrdinalIgnoreCase))
                {
                    // For example, with useProgramData true and a folder of
                    // "c:\windows\ccm\logs\RallaTixInstallLogs" (any case), the folder becomes
                    // "%ProgramData%\RallaTixInstallLogs". A custom path is kept.
                    ProductLoggingOptions.LoggingFolder = enabledDefaultFolder;
                }
            }

            // Commands must exist before the subscriptions, because every validation pass ends
            // with UpdateCommandStates(OkCommand).
            InitializeCommands();

            // Subscribe to property changes for validation
            ProductLoggingOptions.PropertyChanged += Wrapper_PropertyChanged;
            // Setting CopyFailedLogs after subscribing may already run the handler, if the wrapper
            // raises PropertyChanged for it; the explicit validation afterwards covers the case
            // where it does not.
            ProductLoggingOptions.ErrorsChanged += Wrapper_ErrorsChanged;

            // Set initial CopyFailedLogs value based on FailedInstallationsLogsFolder content
            ProductLoggingOptions.CopyFailedLogs = !string.IsNullOrEmpty(ProductLoggingOptions.FailedInstallationsLogsFolder);

            // Perform initial validation
            ValidateLoggingSettings();
        }

        #endregion

        #region Commands

        public ICommand CancelCommand { get; private set; }

        public ICommand ResetToDefault { get; private set; }

        public new ICommand OkCommand { get; private set; }

        #endregion

        #region Properties

        public LoggingOptionsWrapper ProductLoggingOptions { get; set; }

        /// <summary>
        /// The category string must match the one passed in ValidateLoggingSettings, or this stays
        /// false.
        /// </summary>
        public bool HasLoggingValidationErrors => _validationErrors.Any(e => e.Category == "Logging Settings");

        public string LoggingValidationErrors => GetValidationErrorsByCategory("Logging Settings");

        public override string ValidationErrorSummary
        {
            get
            {
                // With no entries in the base error list, a fixed success message replaces the
                // built summary.
                if (_validationErrors.Count == 0)
                {
                    return "All settings are configured correctly";
                }

                return BuildValidationErrorSummary();
            }
        }

        #endregion

        #region Methods

        /// <summary>
        ///     Initializes all commands.
        /// </summary>
        private void InitializeCommands()
        {
            ResetToDefault = new DelegateCommand(() => ResetToDefault_Execute());
            // CanOk is evaluated on each re-query, which ValidateLoggingSettings requests at the
            // end of every pass.
            OkCommand = new DelegateCommand(
                () => DialogResult = true,
                CanOk
            );
            CancelCommand = new DelegateCommand(() => DialogResult = false);
        }

        /// <summary>
        ///     Handles property changes on the logging options wrapper.
        /// </summary>
        private void Wrapper_PropertyChanged(object sender, System.ComponentModel.PropertyChangedEventArgs e)
        {
            // Properties not listed here trigger no validation.
            switch (e.PropertyName)
            {
                case nameof(LoggingOptionsWrapper.EnableLogging):
                case nameof(LoggingOptionsWrapper.LoggingFolder):
                    ValidateLoggingSettings();
                    break;
                case nameof(LoggingOptionsWrapper.CopyFailedLogs):
                    // Turning the option off clears the folder. That assignment can raise its own
                    // change and run validation a second time.
                    if (!ProductLoggingOptions.CopyFailedLogs)
                    {
                        ProductLoggingOptions.FailedInstallationsLogsFolder = string.Empty;
                    }

                    ValidateLoggingSettings();
                    break;
                case nameof(LoggingOptionsWrapper.FailedInstallationsLogsFolder):
                    ValidateLoggingSettings();
                    break;
            }
        }

        /// <summary>
        ///     Handles validation errors on the logging options wrapper.
        /// </summary>
        private void Wrapper_ErrorsChanged(object sender, System.ComponentModel.DataErrorsChangedEventArgs e)
        {
            // Errors reported by the wrapper itself also lead to a full re-check, so OK reflects
            // both error sources.
            ValidateLoggingSettings();
        }

        /// <summary>
        ///     Validates the logging settings.
        /// </summary>
        private void ValidateLoggingSettings()
        {
            // Folder checks run only while logging is enabled. The failed-logs folder is checked
            // only when copying is also on.
            if (ProductLoggingOptions.EnableLogging)
            {
                // Validate logging folder
                ValidateAndUpdateFolderPath(
                    "Logging Settings",
                    "Logging Folder",
                    nameof(LoggingOptionsWrapper.LoggingFolder),
                    "Logging Folder",
                    ProductLoggingOptions.LoggingFolder,
                    false,
                    false,
                    ValidationSeverity.Error
                );

                // Validate failed installations logs folder if enabled
                if (ProductLoggingOptions.CopyFailedLogs)
                {
                    ValidateAndUpdateFolderPath(
                        "Logging Settings",
                        "Failed Installations Logs Folder",
                        nameof(LoggingOptionsWrapper.FailedInstallationsLogsFolder),
                        "Failed Installations Logs Folder",
                        ProductLoggingOptions.FailedInstallationsLogsFolder,
                        false,
                        false,
                        ValidationSeverity.Error
                    );
                }
                else
                {
                    // Remove validation errors for failed installations logs folder if CopyFailedLogs is disabled
                    RemoveValidationError($"Logging Settings|Failed Installations Logs Folder|{nameof(LoggingOptionsWrapper.FailedInstallationsLogsFolder)}");
                }
            }
            else
            {
                // If logging is disabled, clear all validation errors for logging folders
                RemoveValidationError($"Logging Settings|Logging Folder|{nameof(LoggingOptionsWrapper.LoggingFolder)}");
                // The removal keys join category, display name and property name with '|', the
                // same three values passed first to ValidateAndUpdateFolderPath above.
                RemoveValidationError($"Logging Settings|Failed Installations Logs Folder|{nameof(LoggingOptionsWrapper.FailedInstallationsLogsFolder)}");
            }

            // These properties are computed from the error list, so each needs an explicit
            // notification after it changes.
            RaisePropertyChanged(nameof(HasLoggingValidationErrors));
            RaisePropertyChanged(nameof(LoggingValidationErrors));
            RaisePropertyChanged(nameof(HasAnyValidationErrors));
            RaisePropertyChanged(nameof(ValidationErrorSummary));

            // Refreshing OK last means it sees the error list as this pass left it.
            UpdateCommandStates(OkCommand);
        }

        private bool CanOk()
        {
            // Both sources must be clear: the base error list and the wrapper's own HasErrors.
            return !HasAnyValidationErrors && !ProductLoggingOptions.HasErrors;
        }

        /// <summary>
        ///     Sets properties to recommended Values.
        /// </summary>
        private void ResetToDefault_Execute()
        {
            // Only LoggingFolder is reset, to this mode's default. The change reaches
            // Wrapper_PropertyChanged and revalidates.
            ProductLoggingOptions.LoggingFolder = _useProgramData ? "%ProgramData%\\RallaTixInstallLogs" : "C:\\windows\\ccm\\logs\\RallaTixInstallLogs";
        }

        #endregion
    }
}
