using velveren.Logger.Extensions;
using AlroRex.ConfigApi.Client.Interfaces;
using AlroRex.Factories;
using AlroRex.UI.Services;
using CalteVan.UIResources;
using System;
using System.Collections.Generic;
using System.Threading.Tasks;
using System.Windows.Input;

namespace CalteVan.ViewModel.Certificates
{
    /// <summary>
    /// ViewModel for the certificate options dialog, allowing users to configure
    /// certificate generation parameters before creating a self-signed certificate.
    /// </summary>
    public class CertificateOptionsViewModel : ViewModelBase
    {
        #region Private Constants

        /// <summary>
        /// Shown for the exportable mode; DisablePrivateKeyExport and the Default command put this
        /// back in Subject when that mode is active.
        /// </summary>
        private const string DefaultSubject = "RallaTix Service";
        /// <summary>
        /// Used as the subject only in non-exportable mode, where Subject is read-only, so the user
        /// cannot change it from the dialog.
        /// </summary>
        private const string DefaultNonExportableSubject = "WSUS Publishers Self-signed";

        #endregion Private Constants

        #region Private Fields

        private readonly ICertificateClient _certificateClient;

        private bool _disablePrivateKeyExport;
        private string _subject = DefaultSubject;
        /// <summary>
        /// Starts at 5 so the command can run at once; CanGenerateCertificate rejects zero or
        /// negative years.
        /// </summary>
        private int _years = 5;
        /// <summary>
        /// Matches the first entry of KeyLengthOptions, so the picker starts with a listed value
        /// selected.
        /// </summary>
        private int _keyLength = 2048;

        #endregion Private Fields

        #region Constructor

        /// <summary>
        /// Initializes a new instance of the <see cref="CertificateOptionsViewModel"/> class.
        /// </summary>
        /// <param name="certificateClient">The certificate client for API operations.</param>
        /// <param name="messageDialogService">The message dialog service for UI feedback.</param>
        /// <param name="loggerFactory">Optional logger factory for logging.</param>
        public CertificateOptionsViewModel(
            ICertificateClient certificateClient,
            IMessageDialogService messageDialogService = null,
            ILoggerFactory loggerFactory = null)
            : base(loggerFactory)
        {
            // The client is the only required dependency; a null message dialog service is
            // accepted here and surfaces only when a result or error is shown.
            _certificateClient = certificateClient ?? throw new ArgumentNullException(nameof(certificateClient));

            MessageDialogService = messageDialogService;

            InitializeCommands();
            InitializeKeyLengthOptions();
            // Wired last, after the commands exist, because the handler casts
            // GenerateCertificateCommand and would fail if it were still null.
            WireUpPropertyChanged();
        }

        #endregion Constructor

        #region Public Properties

        /// <summary>
        /// Gets the feature usage key for analytics tracking.
        /// </summary>
        public override string FeatureUsageKey => "CertificateOptions";

        /// <summary>
        /// Gets or sets the certificate subject.
        /// </summary>
        public string Subject
        {
            get => _subject;
            set => SetProperty(ref _subject, value);
        }

        /// <summary>
        /// Gets a value indicating whether the subject field is read-only.
        /// Subject is read-only when DisablePrivateKeyExport is true.
        /// </summary>
        public bool IsSubjectReadOnly => DisablePrivateKeyExport;

        /// <summary>
        /// Gets or sets the number of years until the certificate expires.
        /// </summary>
        public int Years
        {
            get => _years;
            set => SetProperty(ref _years, value);
        }

        /// <summary>
        /// Gets or sets the RSA key length for the certificate.
        /// </summary>
        public int KeyLength
        {
            get => _keyLength;
            set => SetProperty(ref _keyLength, value);
        }

        /// <summary>
        /// Gets the collection of available key length options.
        /// </summary>
        public IEnumerable<int> KeyLengthOptions { get; private set; }

        /// <summary>
        /// Gets or sets a value indicating whether to disable private key export.
        /// When true, creates an authenticode signing certificate that cannot be exported.
        /// </summary>
        public bool DisablePrivateKeyExport
        {
            get => _disablePrivateKeyExport;
            set
            {
                // The subject is reset only on an actual change, so setting the same value again
                // leaves a user-edited subject alone.
                if (SetProperty(ref _disablePrivateKeyExport, value))
                {
                    // Update subject when toggling export mode
                    if (_disablePrivateKeyExport)
                    {
                        Subject = DefaultNonExportableSubject;
                    }
                    else
                    {
                        Subject = DefaultSubject;
                    }

                    // These two are computed from this flag and have no setter of their own, so
                    // the view learns of their change only through these raises.
                    RaisePropertyChanged(nameof(IsAdvancedOptionsEnabled));
                    RaisePropertyChanged(nameof(IsSubjectReadOnly));
                }
            }
        }

        /// <summary>
        /// Gets a value indicating whether the private key can be exported.
        /// This is the inverse of DisablePrivateKeyExport.
        /// </summary>
        public bool AllowKeyExport => !DisablePrivateKeyExport;

        /// <summary>
        /// Gets a value indicating whether the advanced options (years and key length) are enabled.
        /// Disabled when DisablePrivateKeyExport is true.
        /// </summary>
        public bool IsAdvancedOptionsEnabled => !DisablePrivateKeyExport;

        /// <summary>
        /// Gets the command to generate the certificate.
        /// </summary>
        public ICommand GenerateCertificateCommand { get; private set; }

        /// <summary>
        /// Gets the command to cancel and close the dialog.
        /// </summary>
        public ICommand CancelCommand { get; private set; }

        /// <summary>
        /// Gets the command to reset the subject to its default value.
        /// </summary>
        public ICommand DefaultCommand { get; private set; }

        #endregion Public Properties

        #region Private Methods

        private void InitializeCommands()
        {
            GenerateCertificateCommand = new DelegateCommand(
                async () => await OnGenerateCertificateAsync(),
                CanGenerateCertificate);

            CancelCommand = new DelegateCommand(OnCancel);

            DefaultCommand = new DelegateCommand(OnSetDefault);
        }

        private void InitializeKeyLengthOptions()
        {
            KeyLengthOptions = new List<int> { 2048, 3072, 4096 };
        }

        private void WireUpPropertyChanged()
        {
            PropertyChanged += (s, e) =>
            {
                // Only the inputs read by CanGenerateCertificate trigger a re-query; KeyLength and
                // DisablePrivateKeyExport do not affect it.
                if (e.PropertyName == nameof(Subject) ||
                    e.PropertyName == nameof(IsLoading) ||
                    e.PropertyName == nameof(Years))
                {
                    ((DelegateCommand)GenerateCertificateCommand).RaiseCanExecuteChanged();
                }
            };
        }

        private bool CanGenerateCertificate()
        {
            // A whitespace-only subject counts as empty, and IsLoading blocks a second create
            // while one is in flight.
            return !string.IsNullOrWhiteSpace(Subject) && !IsLoading && Years > 0;
        }

        private async Task OnGenerateCertificateAsync()
        {
            try
            {
                IsLoading = true;

                // Repeats the CanExecute check because a command can still be invoked directly;
                // IsLoading is cleared before returning since nothing below will clear it.
                if (Years <= 0)
                {
                    IsLoading = false;
                    MessageDialogService.ShowError(
                        "The certificate lifetime must be greater than 0 years.",
                        "Invalid Certificate Options");
                    return;
                }

                _uiLogger?.LogInformation("Creating a certificate from the Certificate Options dialog");

                AlroRex.ConfigApi.DTOs.CertificateImportResultDto result;

                // Call WSUS endpoint to create the certificate
                if (AllowKeyExport)
                {
                    // Create self-signed certificate with private key (exportable)
                    result = await _certificateClient.CreateSelfSignedCertificateAsync(
                        Subject,
                        "RallaTix Publishing Service",
                        Years,
                        KeyLength);
                }
                else
                {
                    // Create default WSUS certificate (non-exportable)
                    result = await _certificateClient.CreateDefaultWsusCertificateAsync();
                }

                // Cleared before any dialog opens so the loading state does not stay on while the
                // modal message waits for the user.
                IsLoading = false;

                if (result.Success)
                {
                    _uiLogger?.LogInformation("Certificate created successfully");
                    MessageDialogService.Show(
                        result.Message,
                        "Certificate Created Successfully");

                    DialogResult = true;
                }
                else
                {
                    _uiLogger?.LogError($"Certificate creation failed: {result.Message}", null, string.Empty);
                    var errorMessage = result.Message;
                    // Details and validation text are appended only when present, giving e.g.
                    // "msg\n\ndetails\n\nValidation: v" when both are set.
                    if (!string.IsNullOrWhiteSpace(result.ErrorDetails))
                    {
                        errorMessage += $"\n\n{result.ErrorDetails}";
                    }
                    if (!string.IsNullOrWhiteSpace(result.ValidationMessage))
                    {
                        errorMessage += $"\n\nValidation: {result.ValidationMessage}";
                    }
                    MessageDialogService.ShowError(errorMessage, "Certificate Creation Failed");
                }
            }
            catch (Exception ex)
            {
                // There is no finally block, so each exit path clears IsLoading itself; without
                // this the command would stay disabled after an exception.
                IsLoading = false;
                _uiLogger?.LogException("Error during certificate creation", ex, string.Empty);
                MessageDialogService.ShowError(
                    $"Certificate creation failed:\n\n{ex.Message}",
                    "Certificate Creation Failed");
            }
        }

        private void OnCancel()
        {
            DialogResult = false;
        }

        private void OnSetDefault()
        {
            // Restores the default that belongs to the current export mode, the same choice the
            // DisablePrivateKeyExport setter makes.
            if (DisablePrivateKeyExport)
            {
                Subject = DefaultNonExportableSubject;
            }
            else
            {
                Subject = DefaultSubject;
            }
        }

        #endregion Private Methods
    }
}
