using AlroRex.ConfigApi.Client.Interfaces;
using AlroRex.ConfigApi.DTOs;
using AlroRex.Factories;
using CalteVan.DI;
using CalteVan.UIResources;
using Microsoft.Win32;
using PelbeFen;
using System;
using System.Collections.ObjectModel;
using System.IO;
using System.Linq;
using System.Security.Cryptography.X509Certificates;
using System.Threading.Tasks;
using System.Windows.Input;
using TallaLin.Interfaces;

namespace CalteVan.ViewModel.Settings.Advanced
{
    /// <summary>
    /// External access to the Config API: the service answers other machines only over HTTPS with a
    /// bound certificate (registry value ConfigApiCertThumbprint). Enabling binds a certificate of
    /// the machine store and restarts the service; the certificate is exported (public part) for
    /// the remote settings programs to trust.
    /// </summary>
    public class ConfigApiExternalAccessViewModel : ViewModelBase
    {
        internal const string CertThumbprintValueName = "ConfigApiCertThumbprint";

        private readonly IRegistry _registry;
        private readonly ISubFormFactory _subFormFactory;
        private readonly ICertificateClient _certificateClient;
        private readonly IServiceActionClient _serviceActionClient;
        private CertificateDto _selectedCertificate;
        private string _boundThumbprint;

        public override string FeatureUsageKey => "ConfigApiExternalAccess";

        public ConfigApiExternalAccessViewModel(IRegistry registry, ISubFormFactory subFormFactory, ICertificateClient certificateClient,
            IServiceActionClient serviceActionClient, ILoggerFactory loggerFactory = null)
            : base(loggerFactory)
        {
            _registry = registry;
            _subFormFactory = subFormFactory;
            _certificateClient = certificateClient ?? throw new ArgumentNullException(nameof(certificateClient));
            _serviceActionClient = serviceActionClient ?? throw new ArgumentNullException(nameof(serviceActionClient));
            Title = "Config API External Access";
            _boundThumbprint = _registry?.GetRegistryValue(CertThumbprintValueName, Enums.RegistryBaseKey.LocalMachine) ?? string.Empty;

            EnableCommand = new DelegateCommand(async () => await SetBoundThumbprintAsync(SelectedCertificate.Thumbprint),
                () => SelectedCertificate?.HasPrivateKey == true && !IsLoading);
            DisableCommand = new DelegateCommand(async () => await SetBoundThumbprintAsync(null), () => IsExternalAccessEnabled && !IsLoading);
            ExportCommand = new DelegateCommand(async () => await ExportAsync(), () => IsExternalAccessEnabled && !IsLoading);
            CloseCommand = new DelegateCommand(() => DialogResult = true);
        }

        public ObservableCollection<CertificateDto> Certificates { get; } = new ObservableCollection<CertificateDto>();

        public CertificateDto SelectedCertificate
        {
            get => _selectedCertificate;
            set
            {
                SetProperty(ref _selectedCertificate, value);
                UpdateCommandStates(EnableCommand);
            }
        }

        public string BoundThumbprint
        {
            get => _boundThumbprint;
            private set
            {
                if (SetProperty(ref _boundThumbprint, value ?? string.Empty))
                {
                    RaisePropertyChanged(nameof(IsExternalAccessEnabled));
                    UpdateCommandStates(DisableCommand, ExportCommand);
                }
            }
        }

        public bool IsExternalAccessEnabled => !string.IsNullOrWhiteSpace(BoundThumbprint);

        public ICommand EnableCommand { get; }
        public ICommand DisableCommand { get; }
        public ICommand ExportCommand { get; }
        public ICommand CloseCommand { get; }

        /// <summary>Lists the machine's certificates with a private key; the bound one is selected.</summary>
        public override async Task LoadAsync()
        {
            var certificates = await ExecuteConfigApiCallAsync(() => _certificateClient.GetAllCertificatesAsync(),
                "reading the machine's certificates", Title).ConfigureAwait(true);
            Certificates.Clear();
            foreach (CertificateDto certificate in certificates?.Where(c => c.HasPrivateKey) ?? Enumerable.Empty<CertificateDto>())
            {
                Certificates.Add(certificate);
            }

            SelectedCertificate = Certificates.FirstOrDefault(c => string.Equals(c.Thumbprint, BoundThumbprint, StringComparison.OrdinalIgnoreCase))
                ?? Certificates.FirstOrDefault();
        }

        /// <summary>Binds (or with null, unbinds) the certificate and restarts the service, which reads it at start.</summary>
        private async Task SetBoundThumbprintAsync(string thumbprint)
        {
            IsLoading = true;
            try
            {
                bool done = await ExecuteConfigApiCallAsync(async () =>
                {
                    if (string.IsNullOrWhiteSpace(thumbprint))
                    {
                        await _serviceActionClient.DeleteRegistryValueAsync(CertThumbprintValueName).ConfigureAwait(true);
                    }
                    else
                    {
                        await _serviceActionClient.SetRegistryValueAsync(CertThumbprintValueName, thumbprint).ConfigureAwait(true);
                    }

                    await _serviceActionClient.RestartServiceAsync().ConfigureAwait(true);
                }, "changing the Config API's external access", Title).ConfigureAwait(true);
                if (done)
                {
                    BoundThumbprint = thumbprint;
                }
            }
            finally
            {
                IsLoading = false;
            }
        }

        /// <summary>Saves the bound certificate's public part (.cer) for the remote settings programs.</summary>
        private async Task ExportAsync()
        {
            CertificateExportResultDto result = await ExecuteConfigApiCallAsync(() => _certificateClient.ExportCertificateAsync(
                new CertificateExportRequestDto { Thumbprint = BoundThumbprint, ContentType = X509ContentType.Cert }),
                "exporting the Config API certificate", Title).ConfigureAwait(true);
            if (result is null)
            {
                return;
            }

            if (!result.Success)
            {
                MessageDialogService?.ShowError(result.ErrorMessage ?? "The certificate could not be exported.", Title);
                return;
            }

            var dialog = new SaveFileDialog { FileName = result.FileName ?? "ConfigApi.cer", Filter = "Certificate (*.cer)|*.cer" };
            if (dialog.ShowDialog() == true)
            {
                File.WriteAllBytes(dialog.FileName, Convert.FromBase64String(result.CertificateData));
            }
        }
    }
}
