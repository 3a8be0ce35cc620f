using AlroRex.ConfigApi.Client.Interfaces;
using AlroRex.UI.Services;
using static PelbeFen.Enums;
using CalteVan.DI;
using CalteVan.UIResources;
using CalteVan.View.Certificates;
using CalteVan.Wrapper.Intune;
using System;
using System.Linq;
using System.Threading.Tasks;
using System.Windows;
using System.Windows.Input;

namespace CalteVan.ViewModel.Intune
{
    /// <summary>
    /// ViewModel for the IntuneAppOptionsControl.
    /// This control is shared between New App, New Update, and Edit flows,
    /// delegating all state to PublishingOptionsWrapper.
    /// </summary>
    public class IntuneAppOptionsControlViewModel : ViewModelBase
    {
        #region Fields

        private readonly ISubFormFactory _subFormFactory;
        private readonly ICertificateClient _certificateClient;
        private readonly ViewModelBase _parentViewModel;
        private bool _showCertificateSection = true;
        private bool _showAppSpecificOptions = true;
        private bool _showUpdateSpecificOptions = true;
        private Task<AlroRex.ConfigApi.DTOs.CertificateDto> _codeSigningCertificateLookup;
        private string _codeSigningCertificateLookupKey;

        #endregion

        #region Constructor

        /// <summary>
        /// The wrapper, certificate client and form factory are required; the parent view model and
        /// dialog service may be omitted.
        /// </summary>
        public IntuneAppOptionsControlViewModel(
            PublishingOptionsWrapper publishingOptionsWrapper,
            ICertificateClient certificateClient,
            ISubFormFactory subFormFactory,
            ViewModelBase parentViewModel = null,
            IMessageDialogService messageDialogService = null) : base()
        {
            if (publishingOptionsWrapper == null)
                throw new ArgumentNullException(nameof(publishingOptionsWrapper));
            if (subFormFactory == null)
                throw new ArgumentNullException(nameof(subFormFactory));
            if (certificateClient == null)
                throw new ArgumentNullException(nameof(certificateClient));

            Options = publishingOptionsWrapper;
            _subFormFactory = subFormFactory;
            _certificateClient = certificateClient;
            MessageDialogService = messageDialogService;
            _parentViewModel = parentViewModel;

            // Raise PropertyChanged for CodeSigningCertificateDisplayText when the thumbprint changes
            // so the read-only TextBox updates to show the friendly name.
            Options.PropertyChanged += (s, e) =>
            {
                if (e.PropertyName == nameof(PublishingOptionsWrapper.CodeSigningCertificateThumbprint) ||
                    e.PropertyName == nameof(PublishingOptionsWrapper.CodeSigningCertificateStoreName))
                {
                    // Notify CommandManager that conditions have changed so buttons re-evaluate their IsEnabled state.
                    ((DelegateCommand)DisplayCodeSigningCertCommand).RaiseCanExecuteChanged();
                    RaisePropertyChanged(nameof(CodeSigningCertificateDisplayText));
                }
            };

            BrowseCodeSigningCertCommand = new DelegateCommand(BrowseCodeSigningCertExecute);
            DisplayCodeSigningCertCommand = new DelegateCommand(DisplayCodeSigningCertExecute, CanDisplayCodeSigningCert);

            // Must follow command creation, because it may re-set the thumbprint and so run the
            // handler above.
            ValidateInitialState();
        }

        #endregion

        #region Properties

        /// <summary>
        /// The configured PublishingOptionsWrapper, containing all publishing options
        /// </summary>
        public PublishingOptionsWrapper Options { get; }

        /// <summary>
        /// Gets or sets whether to show certificate section
        /// </summary>
        public bool ShowCertificateSection
        {
            get => _showCertificateSection;
            set => SetProperty(ref _showCertificateSection, value);
        }

        /// <summary>
        /// Gets or sets whether to show app-specific options
        /// </summary>
        public bool ShowAppSpecificOptions
        {
            get => _showAppSpecificOptions;
            set => SetProperty(ref _showAppSpecificOptions, value);
        }

        /// <summary>
        /// Gets or sets whether to show update-specific options
        /// </summary>
        public bool ShowUpdateSpecificOptions
        {
            get => _showUpdateSpecificOptions;
            set => SetProperty(ref _showUpdateSpecificOptions, value);
        }

        /// <summary>
        /// Gets the display text for the certificate selection
        /// </summary>
        public string CodeSigningCertificateDisplayText
        {
            get
            {
                if (string.IsNullOrWhiteSpace(Options.CodeSigningCertificateThumbprint))
                    return string.Empty;

                try
                {
                    // The lookup doesn't block the reading (UI) thread: until it has finished the
                    // thumbprint shows. A failed lookup falls through to the thumbprint.
                    var lookup = CodeSigningCertificateLookup();
                    var resultCode = lookup.Status == TaskStatus.RanToCompletion ? lookup.Result : null;
                    if (resultCode != null && !string.IsNullOrWhiteSpace(resultCode.FriendlyName))
                    {
                        return resultCode.FriendlyName;
                    }
                }
                catch
                {
                    // Fallback if the lookup fails
                }

                // Shown when the certificate is missing, has no friendly name, or the lookup
                // throws.
                return Options.CodeSigningCertificateThumbprint;
            }
        }
        #endregion

        #region Commands

        public ICommand BrowseCodeSigningCertCommand { get; }
        public ICommand DisplayCodeSigningCertCommand { get; }

        #endregion

        #region Private Methods

        /// <summary>
        /// Acts only when signing is on and a thumbprint is present. Any exception is swallowed so
        /// construction always completes.
        /// </summary>
        private void ValidateInitialState()
        {
            try
            {
                // If SignDetectionScripts is true and a certificate is set, re-validate it
                if (Options?.SignDetectionScripts == true && (Options != null && !string.IsNullOrWhiteSpace(Options.CodeSigningCertificateThumbprint)))
                {
                    // Trigger validation by re-setting the value
                    Options.CodeSigningCertificateThumbprint = Options.CodeSigningCertificateThumbprint;
                }
            }
            catch (Exception)
            {
                // Ignore validation errors on initial state
            }
        }

        /// <summary>
        /// async void, so every failure must be caught here. IsLoading is cleared before the modal
        /// opens, and cleared again in catch for failures before that point.
        /// </summary>
        private async void BrowseCodeSigningCertExecute()
        {
            try
            {
                IsLoading = true;

                // 1. Fetch DTOs from the service layer
                var dtos = await _certificateClient.GetCodeSigningCertificatesAsync();

                // 2. Convert DTOs to UI models
                var models = dtos.Select(dto => new TordeNia.Certificate
                {
                    Thumbprint = dto.Thumbprint,
                    Subject = dto.Subject,
                    Issuer = dto.Issuer,
                    NotBefore = dto.NotBefore,
                    NotAfter = dto.NotAfter,
                    FriendlyName = dto.FriendlyName ?? string.Empty,
                    StoreName = dto.StoreName
                }).ToList();

                // 3. Open the selector view
                var view = _subFormFactory.CreateCertificateSelectorView(
                    models,
                    Options.CodeSigningCertificateThumbprint,
                    Options.CodeSigningCertificateStoreName
                ).OwnedBy(this, _parentViewModel);

                IsLoading = false;

                // A true result is taken to mean the selector has a SelectedCertificate; both
                // thumbprint and store are copied from it.
                if (view.ShowDialog() == true)
                {
                    var vm = (CalteVan.ViewModel.Certificates.CertificateSelectorViewModel)view.DataContext;
                    Options.CodeSigningCertificateThumbprint = vm.SelectedCertificate.Thumbprint;
                    Options.CodeSigningCertificateStoreName = vm.SelectedCertificate.StoreName;

                    RaisePropertyChanged(nameof(CodeSigningCertificateDisplayText));
                }
            }
            catch (Exception ex)
            {
                IsLoading = false;
                MessageDialogService?.ShowError($"Failed to retrieve certificates from service: {ex.Message}", "Certificate Selection Error", MessageDialogButton.OK);
            }
        }

        /// <summary>
        /// The certificate lookup of the current thumbprint and store, started once for each pair
        /// without waiting for it; when it ends, the display text and the display command are
        /// raised again on the UI thread.
        /// </summary>
        private Task<AlroRex.ConfigApi.DTOs.CertificateDto> CodeSigningCertificateLookup()
        {
            var lookupKey = Options.CodeSigningCertificateThumbprint + "|" + Options.CodeSigningCertificateStoreName;
            if (_codeSigningCertificateLookup == null || _codeSigningCertificateLookupKey != lookupKey)
            {
                _codeSigningCertificateLookup = _certificateClient.GetCertificateAsync(Options.CodeSigningCertificateThumbprint, Options.CodeSigningCertificateStoreName);
                _codeSigningCertificateLookupKey = lookupKey;
                _codeSigningCertificateLookup.ContinueWith(_ => InvokeOnUIThread(() =>
                {
                    ((DelegateCommand)DisplayCodeSigningCertCommand).RaiseCanExecuteChanged();
                    RaisePropertyChanged(nameof(CodeSigningCertificateDisplayText));
                }));
            }
            return _codeSigningCertificateLookup;
        }

        /// <summary>
        /// Reads the lookup without waiting for it. It returns false for an empty thumbprint, a
        /// lookup still running, a missing certificate, or any exception.
        /// </summary>
        private bool CanDisplayCodeSigningCert()
        {
            if (string.IsNullOrEmpty(Options.CodeSigningCertificateThumbprint)) return false;
            try
            {
                var lookup = CodeSigningCertificateLookup();
                return lookup.Status == TaskStatus.RanToCompletion && lookup.Result != null;
            }
            catch
            {
                return false;
            }
        }

        private async void DisplayCodeSigningCertExecute()
        {
            try
            {
                if (!string.IsNullOrEmpty(Options.CodeSigningCertificateThumbprint))
                {
                    IsLoading = true;
                    // Uses the validating lookup, unlike the display text and CanExecute. A null
                    // result produces a not-found message naming both the thumbprint and the
                    // store.
                    var certDto = await _certificateClient.GetCertificateWithValidationAsync(Options.CodeSigningCertificateThumbprint, Options.CodeSigningCertificateStoreName);
                    IsLoading = false;

                    if (certDto != null)
                    {
                        var view = _subFormFactory.CreateCertificateView(certDto, true, false).OwnedBy(this, _parentViewModel);
                        view.ShowDialog();
                    }
                    else
                    {
                        MessageDialogService.ShowError($"The certificate with thumbprint '{Options.CodeSigningCertificateThumbprint}' was not found in the '{Options.CodeSigningCertificateStoreName}' store.", "Certificate Not Found", MessageDialogButton.OK);
                    }
                }
            }
            catch (Exception ex)
            {
                IsLoading = false;
                MessageDialogService?.ShowError($"An error occurred: {ex.Message}", "Error", MessageDialogButton.OK);
            }
        }

        #endregion
    }
}
