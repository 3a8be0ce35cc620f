using AlroRex.ConfigApi.Client.Interfaces;
using CalteVan.UIResources;
using CalteVan.Wrapper;
using System;
using System.Linq;
using System.Windows.Input;

namespace CalteVan.ViewModel.Certificates
{
    /// <summary>
    /// ViewModel for displaying certificate details including trust status.
    /// </summary>
    public class CertificateViewModel : ViewModelBase
    {
        #region Private Fields

        private CertificateWrapper _certificate;
        private readonly ICertificateClient _certificateClient;
        private readonly bool _canValidate;
        private readonly bool _isWsusCert;

        #endregion Private Fields

        public override string FeatureUsageKey => "CertificateDetails";

        #region Constructor

        /// <summary>
        /// Initializes a new instance of the <see cref="CertificateViewModel"/> class.
        /// </summary>
        /// <param name="certDto">The certificate data transfer object containing certificate details.</param>
        /// <param name="certificateClient">The certificate client for API operations.</param>
        /// <param name="canValidate">Indicates whether validation can be performed (false if WSUS is not running).</param>
        /// <param name="isWsusCert">Indicates whether this certificate is the WSUS certificate.</param>
        public CertificateViewModel(
            AlroRex.ConfigApi.DTOs.CertificateWithValidationDto certDto,
            ICertificateClient certificateClient,
            bool canValidate = true,
            bool isWsusCert = false)
            : base(null)
        {
            // Explicit null checks are used here, unlike the throw expressions elsewhere; both
            // arguments are required.
            if (certDto == null)
            {
                throw new ArgumentNullException(nameof(certDto));
            }

            if (certificateClient == null)
            {
                throw new ArgumentNullException(nameof(certificateClient));
            }

            _certificateClient = certificateClient;
            _canValidate = canValidate;
            _isWsusCert = isWsusCert;

            // Initialize commands
            CloseCommand = new DelegateCommand<object>(_ => OnClose());
            // CanExecute is fixed at construction from canValidate, so the button stays disabled
            // for the whole life of this view.
            ValidateTrustChainCommand = new DelegateCommand<object>(_ => ValidateTrustChain(), _ => _canValidate);

            // Initialize certificate wrapper from DTO
            TordeNia.Certificate model = new TordeNia.Certificate
            {
                Subject = certDto.Subject,
                Issuer = certDto.Issuer,
                Thumbprint = certDto.Thumbprint,
                NotBefore = certDto.NotBefore,
                NotAfter = certDto.NotAfter,
                FriendlyName = certDto.FriendlyName ?? string.Empty,
                StoreName = certDto.StoreName ?? string.Empty,
                Usage = certDto.Usage ?? string.Empty,
                PublicKeyInfo = certDto.PublicKeyInfo ?? string.Empty,
                IsSelfSigned = certDto.IsSelfSigned,
                IsInTrustedPublisher = certDto.IsInTrustedPublisher,
                IsInRootAuthority = certDto.IsInRootAuthority
            };
            Certificate = new CertificateWrapper(model);

            // Set validation message if there are errors
            if (!certDto.IsValid && certDto.ValidationErrors?.Any() == true)
            {
                ValidationMessage = "Certificate validation errors:\n" + string.Join("\n", certDto.ValidationErrors);
            }
            else if (certDto.IsExpiringSoon)
            {
                ValidationMessage = $"Warning: Certificate expires in {certDto.DaysUntilExpiration} days!";
            }
        }

        #endregion Constructor

        #region Public Properties

        /// <summary>
        /// Gets or sets the certificate being viewed.
        /// </summary>
        public CertificateWrapper Certificate
        {
            get => _certificate;
            set => SetProperty(ref _certificate, value);
        }

        /// <summary>
        /// Gets whether trust chain validation can be performed.
        /// </summary>
        public bool CanValidate => _canValidate;

        /// <summary>
        /// Gets whether this certificate is the WSUS certificate.
        /// </summary>
        public bool IsWsusCert => _isWsusCert;

        /// <summary>
        /// Gets whether the certificate is in the Trusted Publisher store.
        /// </summary>
        public bool IsInTrustedPublisher => Certificate?.Model?.IsInTrustedPublisher ?? false;

        /// <summary>
        /// Gets whether the certificate chains to a trusted root authority.
        /// </summary>
        public bool IsInRootAuthority => Certificate?.Model?.IsInRootAuthority ?? false;

        /// <summary>
        /// Gets whether the certificate is self-signed.
        /// </summary>
        public bool IsSelfSigned => Certificate?.Model?.IsSelfSigned ?? false;

        /// <summary>
        /// Gets additional validation message for the certificate.
        /// </summary>
        public string ValidationMessage { get; private set; }

        #endregion Public Properties

        #region Commands

        /// <summary>
        /// Gets the command to close the view.
        /// </summary>
        public ICommand CloseCommand { get; }

        /// <summary>
        /// Gets the command to validate the certificate trust chain.
        /// </summary>
        public ICommand ValidateTrustChainCommand { get; }

        #endregion Commands

        #region Methods

        private void OnClose()
        {
            DialogResult = false;
        }

        /// <summary>
        /// async void, so the try/catch below must catch every fault; an escaping exception could
        /// not be observed by any caller.
        /// </summary>
        private async void ValidateTrustChain()
        {
            // Repeats the CanExecute guard because the method can also be reached while the
            // certificate model is missing.
            if (!_canValidate || Certificate?.Model == null)
            {
                return;
            }

            try
            {
                IsLoading = true;
                var result = await _certificateClient.ValidateCertificateAsync(
                    Certificate.Model.Thumbprint,
                    Certificate.Model.StoreName);

                if (result.IsValid)
                {
                    // Cleared before the modal message in each branch; the finally block also
                    // clears it so an exception does not leave loading on.
                    IsLoading = false;
                    MessageDialogService.Show(
                        "Certificate chain validated successfully.",
                        "Validation Result");
                }
                else
                {
                    IsLoading = false;
                    string errorMessage = result.Errors?.Any() == true
                        ? string.Join("\n", result.Errors)
                        : "Certificate chain validation failed.";

                    MessageDialogService.ShowError(
                        errorMessage,
                        "Validation Result");
                }
            }
            catch (Exception ex)
            {
                MessageDialogService.ShowError(
                    $"An error occurred while validating the certificate: {ex.Message}",
                    "Validation Error");
            }
            finally
            {
                IsLoading = false;
            }
        }

        #endregion Methods
    }
}
