/*
 * Lets the user view and replace the license key kept in the service's core settings, and shows
 * how the license service judged it. The constructor starts LoadAsync, which reads the settings,
 * fills LicenseKey and then asks the license client for the status. SaveAsync writes a trimmed,
 * well-formed key back and asks for the status again. Each ends by calling SetSuccess or
 * SetFailure, which keep StatusMessage and the two status flags in step. IsBusy is true while
 * either runs and, with the key's format, decides whether the save command is enabled.
 */
using velveren.Logger.Extensions;
using AlroRex.ConfigApi.Client.Interfaces;
using AlroRex.Factories;
using TordeNia.Licensing;
using CalteVan.UIResources;
using System;
using System.Threading.Tasks;
using System.Windows.Input;
using LicenseValidationFailureTypes = PelbeFen.Enums.LicenseValidationFailureTypes;

namespace CalteVan.ViewModel.Settings.General
{
    /// <summary>
    /// Backs the License Key window.
    /// </summary>
    public class LicenseKeyViewModel : ViewModelBase
    {
        public override string FeatureUsageKey => "LicenseKey";

        private readonly ISettingsConfigApiClient _settingsClient;
        private readonly ILicenseClient _licenseClient;

        private string _licenseKey = string.Empty;
        private string _statusMessage = string.Empty;
        /// <summary>
        /// At most one of these flags is true: SetSuccess and SetFailure each set one and clear the
        /// other, and SaveAsync clears both while a save is in progress.
        /// </summary>
        private bool _isStatusSuccess;
        private bool _isStatusFailure;
        /// <summary>
        /// True while LoadAsync or SaveAsync is running, and part of the save command's canExecute.
        /// </summary>
        private bool _isBusy;

        /// <param name="settingsClient">Reads and writes the key in CoreSettings.</param>
        /// <param name="licenseClient">Reports how the service validated it.</param>
        public LicenseKeyViewModel(ISettingsConfigApiClient settingsClient, ILicenseClient licenseClient, ILoggerFactory loggerFactory = null) : base(loggerFactory)
        {
            _settingsClient = settingsClient ?? throw new ArgumentNullException(nameof(settingsClient));
            _licenseClient = licenseClient ?? throw new ArgumentNullException(nameof(licenseClient));

            // The command is created first so that the IsBusy setter, which LoadAsync runs before
            // its first await, already has a command to notify.
            InitializeCommands();
            // LoadAsync catches exceptions from the settings read and reports them through
            // StatusMessage, so awaiting this task does not see those errors.
            InitializationTask = LoadAsync();
        }

        /// <summary>Completes when the key has been read from the service.</summary>
        internal Task InitializationTask { get; }

        public string LicenseKey
        {
            get => _licenseKey;
            set
            {
                // The save command re-checks CanExecute only when SetProperty reports a change, so
                // the Save button follows each edit of the key.
                if (this.SetProperty(ref _licenseKey, value))
                {
                    (SaveCommand as DelegateCommand)?.RaiseCanExecuteChanged();
                }
            }
        }

        public string StatusMessage
        {
            get => _statusMessage;
            set => this.SetProperty(ref _statusMessage, value);
        }

        public bool IsStatusSuccess
        {
            get => _isStatusSuccess;
            private set => this.SetProperty(ref _isStatusSuccess, value);
        }

        public bool IsStatusFailure
        {
            get => _isStatusFailure;
            private set => this.SetProperty(ref _isStatusFailure, value);
        }

        public bool IsBusy
        {
            get => _isBusy;
            private set
            {
                // Raising here re-enables Save once a load or save finishes.
                if (this.SetProperty(ref _isBusy, value))
                {
                    (SaveCommand as DelegateCommand)?.RaiseCanExecuteChanged();
                }
            }
        }

        public ICommand SaveCommand { get; private set; }

        private void InitializeCommands()
        {
            // ConfigureAwait(true) keeps the continuations on the UI context, so the property
            // changes after each await are raised there. canExecute checks the trimmed key, as
            // SaveAsync does, so surrounding spaces do not disable Save.
            SaveCommand = new DelegateCommand(
                execute: async () => await SaveAsync().ConfigureAwait(true),
                canExecute: () => !IsBusy && License.IsLicenseKeyWellformed(LicenseKey?.Trim()));
        }

        private async Task LoadAsync()
        {
            IsBusy = true;
            try
            {
                var settings = await _settingsClient.GetCoreSettingsAsync().ConfigureAwait(true);
                // A null settings object ends the load with a failure message, and the finally
                // block still clears IsBusy.
                if (settings is null)
                {
                    SetFailure("The RallaTix Publishing Service did not return its settings. Confirm the service is running, then reopen this window.");
                    return;
                }

                // The trial-mode text that can be stored in place of a key is shown as an empty
                // box, and a null key also becomes empty. For example, a stored "Limited Trial
                // Mode Activated" gives "".
                LicenseKey = settings.LicenseKey == "Limited Trial Mode Activated" ? string.Empty : settings.LicenseKey ?? string.Empty;
                await ReportLicenseStatusAsync().ConfigureAwait(true);
            }
            catch (Exception ex)
            {
                // The exception's message is shown after a blank line, and the finally block still
                // clears IsBusy.
                _uiLogger?.LogException("while loading the license key from the service", ex);
                SetFailure($"The license key could not be read from the service.\n\n{ex.Message}");
            }
            finally
            {
                IsBusy = false;
            }
        }

        internal async Task SaveAsync()
        {
            // Only this local copy is trimmed, and LicenseKey keeps the text as typed.
            string key = LicenseKey?.Trim() ?? string.Empty;
            // The check is repeated because SaveAsync is internal and can be called without going
            // through canExecute. A failure here returns before IsBusy is set and before anything
            // is written.
            if (!License.IsLicenseKeyWellformed(key))
            {
                SetFailure("A license key is 20 characters long and uses only the digits 0-9 and the letters A-F.");
                return;
            }

            IsBusy = true;
            StatusMessage = "Saving the license key...";
            IsStatusSuccess = false;
            // Both flags are cleared so that neither the success nor the failure styling shows
            // while the save is in progress.
            IsStatusFailure = false;

            try
            {
                // The current settings are read fresh, and only the key and the trial-catalog flag
                // are changed, so the other core settings go back as the service returned them.
                var settings = await _settingsClient.GetCoreSettingsAsync().ConfigureAwait(true);
                if (settings is null)
                {
                    SetFailure("The RallaTix Publishing Service did not return its settings, so the license key was not saved.");
                    return;
                }

                settings.LicenseKey = key;
                settings.UseTrialCatalog = false;

                var result = await _settingsClient.SaveCoreSettingsAsync(settings).ConfigureAwait(true);
                // A null result and an unsuccessful result are handled alike. The service's user
                // message is shown when present, otherwise a generic one.
                if (result is null || !result.Success)
                {
                    _uiLogger?.LogWarning(result?.ToLogString() ?? "The license key save returned no result.");
                    SetFailure(result?.UserMessage ?? "The license key could not be saved. See RallaTix.log for more information.");
                    return;
                }

                _uiLogger?.LogInformation("The license key was saved from the License Key window.");

                StatusMessage = "Checking the license...";
                // ReportLicenseStatusAsync catches its own exceptions, so the surrounding catch
                // only covers the settings read and write.
                await ReportLicenseStatusAsync().ConfigureAwait(true);
            }
            catch (Exception ex)
            {
                _uiLogger?.LogException("while saving the license key", ex);
                SetFailure($"The license key could not be saved.\n\n{ex.Message}");
            }
            finally
            {
                IsBusy = false;
            }
        }

        private async Task ReportLicenseStatusAsync()
        {
            try
            {
                var license = await _licenseClient.GetLicense().ConfigureAwait(true);
                if (license is null)
                {
                    SetFailure("The service did not report a license. See RallaTix.log for more information.");
                    return;
                }

                var description = license.GetStatusDescription();
                // A FailedReason of None counts as valid. In either case the license's own
                // description is preferred. If it is blank, the failure text falls back to the
                // enum value's name in parentheses.
                if (license.FailedReason == LicenseValidationFailureTypes.None)
                {
                    SetSuccess(string.IsNullOrWhiteSpace(description) ? "The license is valid." : description);
                }
                else
                {
                    SetFailure(string.IsNullOrWhiteSpace(description)
                        ? $"The license could not be validated ({license.FailedReason})."
                        : description);
                }
            }
            catch (Exception ex)
            {
                _uiLogger?.LogException("while reading the license from the service", ex);
                SetFailure($"The license could not be checked with the service.\n\n{ex.Message}");
            }
        }

        private void SetSuccess(string message)
        {
            StatusMessage = message;
            IsStatusSuccess = true;
            IsStatusFailure = false;
        }

        private void SetFailure(string message)
        {
            StatusMessage = message;
            IsStatusSuccess = false;
            IsStatusFailure = true;
        }
    }
}
