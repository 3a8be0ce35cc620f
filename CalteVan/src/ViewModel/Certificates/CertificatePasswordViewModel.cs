using velveren.Logger.Extensions;
using AlroRex.ConfigApi.Client.Interfaces;
using AlroRex.ConfigApi.DTOs;
using AlroRex.Factories;
using CalteVan.UIResources;
using System;
using System.ComponentModel.DataAnnotations;
using System.IO;
using System.Threading.Tasks;
using System.Windows.Input;

namespace CalteVan.ViewModel.Certificates
{
    /// <summary>
    /// ViewModel for the certificate password prompt dialog.
    /// Prompts for password when the selected certificate file is password-protected.
    /// </summary>
    public class CertificatePasswordViewModel : ViewModelBase
    {
        #region Private Fields

        private readonly ICertificateClient _certificateClient;

        private string _password;
        private string _certificateFilePath;
        private string _passwordError;

        #endregion Private Fields

        #region Constructor

        /// <summary>
        /// Initializes a new instance of the <see cref="CertificatePasswordViewModel"/> class.
        /// </summary>
        /// <param name="certificateFilePath">The path to the certificate file.</param>
        /// <param name="certificateClient">The certificate client for API operations.</param>
        /// <param name="loggerFactory">Optional logger factory for logging certificate operations.</param>
        public CertificatePasswordViewModel(
            string certificateFilePath,
            ICertificateClient certificateClient,
            ILoggerFactory loggerFactory = null)
            : base(loggerFactory)
        {
            // The file is checked at construction, so the dialog never opens for a missing path;
            // it is read again only when OK is pressed.
            if (string.IsNullOrWhiteSpace(certificateFilePath))
            {
                throw new ArgumentException("Certificate file path is required", nameof(certificateFilePath));
            }

            if (!File.Exists(certificateFilePath))
            {
                throw new ArgumentException("Certificate file does not exist", nameof(certificateFilePath));
            }

            _certificateClient = certificateClient ?? throw new ArgumentNullException(nameof(certificateClient));
            _certificateFilePath = certificateFilePath;

            OkCommand = new DelegateCommand(async () => await OnOkAsync(), CanOk);
            CancelCommand = new DelegateCommand(OnCancel);

            // Validation runs before the command re-query so PasswordError and IsPasswordValid are
            // current when CanOk is evaluated.
            PropertyChanged += (s, e) =>
            {
                if (e.PropertyName == nameof(Password))
                {
                    ValidatePassword();
                    ((DelegateCommand)OkCommand).RaiseCanExecuteChanged();
                }
            };

            // Sets the "required" error at once, because the initial null password never raises
            // PropertyChanged.
            ValidatePassword();
        }

        #endregion Constructor

        #region Public Properties

        /// <summary>
        /// Gets the feature usage key for analytics tracking.
        /// </summary>
        public override string FeatureUsageKey => "CertificatePassword";

        /// <summary>
        /// Gets or sets the password for the certificate.
        /// </summary>
        [Required(ErrorMessage = "Password is required.")]
        public string Password
        {
            get => _password;
            set => SetProperty(ref _password, value);
        }

        /// <summary>
        /// Gets the certificate file path.
        /// </summary>
        public string CertificateFilePath => _certificateFilePath;

        /// <summary>
        /// Gets the certificate file name (excluding path).
        /// </summary>
        public string CertificateFileName => Path.GetFileName(_certificateFilePath);

        /// <summary>
        /// Gets a value indicating whether there is a password error.
        /// </summary>
        public bool HasPasswordError => !string.IsNullOrWhiteSpace(PasswordError);

        /// <summary>
        /// Gets a value indicating whether the password is valid.
        /// </summary>
        public bool IsPasswordValid => !string.IsNullOrWhiteSpace(Password) && !HasPasswordError;

        /// <summary>
        /// Gets the password validation error message.
        /// </summary>
        public string PasswordError
        {
            get => _passwordError;
            private set
            {
                // The dependent flags are raised only when the message actually changes; both are
                // derived from PasswordError.
                if (SetProperty(ref _passwordError, value))
                {
                    RaisePropertyChanged(nameof(HasPasswordError));
                    RaisePropertyChanged(nameof(IsPasswordValid));
                }
            }
        }

        /// <summary>
        /// Gets the command to confirm the password and import the certificate.
        /// </summary>
        public ICommand OkCommand { get; }

        /// <summary>
        /// Gets the command to cancel the dialog.
        /// </summary>
        public ICommand CancelCommand { get; }

        #endregion Public Properties

        #region Private Methods

        /// <summary>
        /// Only emptiness is checked here; wrong passwords come back from the import as
        /// ValidationMessage or Message.
        /// </summary>
        private void ValidatePassword()
        {
            if (string.IsNullOrWhiteSpace(Password))
            {
                PasswordError = "Password is required.";
                return;
            }

            // Clear error - password will be validated by the backend during import
            PasswordError = null;
        }

        private bool CanOk()
        {
            return !string.IsNullOrWhiteSpace(Password) && !IsLoading;
        }

        private async Task OnOkAsync()
        {
            ValidatePassword();

            // OnOkAsync can be called while the password is blank, so this guard stops an import
            // with no password.
            if (HasPasswordError)
            {
                return;
            }

            try
            {
                IsLoading = true;
                UpdateCursor();

                _uiLogger?.LogInformation($"Importing certificate: {_certificateFilePath}");

                // Read the certificate file and convert to base64
                byte[] certificateBytes = File.ReadAllBytes(_certificateFilePath);
                // The file contents travel as base64 along with the password and the bare file
                // name, never the local path.
                string certificateBase64 = Convert.ToBase64String(certificateBytes);
                string fileName = Path.GetFileName(_certificateFilePath);

                CertificateImportResultDto result = await _certificateClient
                    .ImportCertificateIntoWsusAsync(certificateBase64, Password, fileName);

                if (result.Success)
                {
                    _uiLogger?.LogInformation("Certificate imported successfully");
                    MessageDialogService.Show(
                        result.Message,
                        "Certificate Imported Successfully");

                    DialogResult = true;
                }
                else
                {
                    _uiLogger?.LogWarning($"Certificate import failed: {result.Message}");

                    // Show the error message in the dialog if it's password-related
                    PasswordError = !string.IsNullOrWhiteSpace(result.ValidationMessage)
                        ? result.ValidationMessage
                        : result.Message;

                    // When a validation message exists it is already shown inline, so the popup
                    // carries only ErrorDetails; otherwise it shows Message and details together.
                    if (!string.IsNullOrWhiteSpace(result.ValidationMessage))
                    {
                        MessageDialogService.ShowError(
                            result.ErrorDetails,
                            "Certificate Import Failed");
                    }
                    else
                    {
                        MessageDialogService.ShowError(
                            $"{result.Message}\n\n{result.ErrorDetails}",
                            "Certificate Import Failed");
                    }
                }
            }
            catch (Exception ex)
            {
                _uiLogger?.LogException("Error during certificate import", ex, string.Empty);
                PasswordError = "Failed to import the certificate. Check the log for details.";
                MessageDialogService.ShowError(
                    $"Failed to import the certificate.\n\n{ex.Message}\n\nPlease check the RallaTix.log for more details.",
                    "Certificate Import Failed");
            }
            finally
            {
                // Runs on every path, including an early failure, so the cursor and the OK command
                // always come back.
                IsLoading = false;
                UpdateCursor();
            }
        }

        private void OnCancel()
        {
            // Clears the password on cancel so the typed value does not stay in the view model
            // after the dialog closes.
            Password = null;
            DialogResult = false;
        }

        #endregion Private Methods
    }
}
