using AlroRex.ConfigApi.Client.Interfaces;
using AlroRex.ConfigApi.DTOs;
using AlroRex.Events;
using AlroRex.Factories;
using AlroRex.Intune;
using AlroRex.Services.Interfaces;
using AlroRex.Settings;
using AlroRex.UI.Services;
using CalteVan.DI;
using CalteVan.UIResources;
using CalteVan.Wrapper.Intune;
using Microsoft.Win32;
using TordeNia.Intune;
using TordeNia.Licensing;
using velveren.Logger.Extensions;
using System;
using System.Collections.Generic;
using System.Linq;
using System.Threading.Tasks;
using System.Windows.Input;
using static PelbeFen.Enums;

namespace CalteVan.ViewModel.Intune
{
    /// <summary>
    /// The Intune options of one tenant: its app registration (authentication), its publishing
    /// options and its logo. The edits are made on copies and written into the settings by
    /// <see cref="SetSettings"/> when Apply saves.
    /// </summary>
    public class IntuneOptionsViewModel : ViewModelBase
    {
        private readonly ILicenseService _licenseService;
        private readonly IIntuneClient _intuneClient;
        private readonly ICertificateClient _certificateClient;
        private readonly ICoreSettingsService _coreSettingsService;
        private readonly ISubFormFactory _subFormFactory;
        private readonly ITenantIconClient _tenantIconClient;
        private readonly Guid _tenantId;
        private readonly Tenant _tenant;
        private IntuneOptionsWrapper _options;
        private string _companyLogoPath;
        private string _connectionStatus;

        public IntuneOptionsViewModel(
            CoreSettings settings,
            Tenant tenant,
            ILicenseService licenseService,
            IIntuneClient intuneClient,
            ICertificateClient certificateClient,
            ICoreSettingsService coreSettingsService,
            IEventAggregator eventAggregator,
            ISubFormFactory subFormFactory,
            IValidationService validationService,
            IMessageDialogService messageDialogService,
            ITenantIconClient tenantIconClient,
            ILoggerFactory loggerFactory = null)
            : base(loggerFactory)
        {
            if (tenant == null)
            {
                throw new ArgumentNullException(nameof(tenant));
            }

            _tenantId = tenant.Id;
            _tenant = tenant;
            _licenseService = licenseService;
            _intuneClient = intuneClient ?? throw new ArgumentNullException(nameof(intuneClient));
            _certificateClient = certificateClient;
            _coreSettingsService = coreSettingsService ?? throw new ArgumentNullException(nameof(coreSettingsService));
            _subFormFactory = subFormFactory ?? throw new ArgumentNullException(nameof(subFormFactory));
            _tenantIconClient = tenantIconClient;
            EventAggregator = eventAggregator;
            ValidationService = validationService;
            MessageDialogService = messageDialogService;

            TestConnectionCommand = new DelegateCommand(async () => await TestConnectionAsync(), () => TenantAuth?.IsProperlyConfigured() == true && !IsLoading);
            RestoreAuthenticationUrlCommand = new DelegateCommand(() => TenantAuth.AuthenticationUrl = TordeNia.Intune.TenantAuth.DEFAULT_AUTH_URL, () => TenantAuth != null);
            SelectCertificateCommand = new DelegateCommand(async () => await SelectCertificateAsync(), () => _certificateClient != null);
            BrowseCompanyLogoCommand = new DelegateCommand(async () => await UploadCompanyLogoAsync(), () => _tenantIconClient != null);

            Load(settings ?? _coreSettingsService.GetCoreSettings(), tenant);
        }

        public Guid TenantId => _tenantId;

        public TenantAuthWrapper TenantAuth => _options?.TenantAuth;

        public PublishingOptionsWrapper PublishingOptions => _options?.PublishingOptions;

        public string CompanyLogoPath
        {
            get => _companyLogoPath;
            private set => SetProperty(ref _companyLogoPath, value);
        }

        /// <summary>The result of the last connection test.</summary>
        public string ConnectionStatus
        {
            get => _connectionStatus;
            private set => SetProperty(ref _connectionStatus, value);
        }

        public ICommand TestConnectionCommand { get; }
        public ICommand RestoreAuthenticationUrlCommand { get; }
        public ICommand SelectCertificateCommand { get; }
        public ICommand BrowseCompanyLogoCommand { get; }

        /// <summary>
        /// Writes the tenant's edited authentication, publishing options and logo into the settings
        /// that Apply saves. A tenant that is not in those settings is added to them.
        /// </summary>
        public override void SetSettings(CoreSettings settings)
        {
            if (settings?.IntuneTenants == null || _options == null)
            {
                return;
            }

            Tenant target = settings.IntuneTenants.FirstOrDefault(t => t.Id == _tenantId);
            if (target == null)
            {
                // A tenant added in the tab stays only in its list until Apply saves it here.
                target = _tenant;
                settings.IntuneTenants.Add(target);
            }

            if (TenantAuth != null)
            {
                TenantAuth.InferFriendlyName();
                target.AuthenticationSettings = TenantAuth.Model;
            }

            if (PublishingOptions != null)
            {
                target.PublishingSettings = PublishingOptions.Model;
            }

            target.CompanyLogoPath = CompanyLogoPath;
        }

        public override Task ReloadFromSettingsAsync()
        {
            CoreSettings settings = _coreSettingsService.GetCoreSettings();
            Tenant tenant = settings?.IntuneTenants?.FirstOrDefault(t => t.Id == _tenantId);
            if (tenant != null)
            {
                Load(settings, tenant);
            }

            return Task.CompletedTask;
        }

        public override bool HasErrors => base.HasErrors || (TenantAuth?.HasErrors ?? false) || (PublishingOptions?.HasErrors ?? false);

        private void Load(CoreSettings settings, Tenant tenant)
        {
            if (TenantAuth != null)
            {
                TenantAuth.PropertyChanged -= Wrapper_PropertyChanged;
            }

            if (PublishingOptions != null)
            {
                PublishingOptions.PropertyChanged -= Wrapper_PropertyChanged;
            }

            // A tenant added in the UI is not in the settings yet: the wrapper reads it from a
            // settings copy that holds it.
            CoreSettings source = settings;
            if (settings?.IntuneTenants?.Any(t => t.Id == tenant.Id) != true)
            {
                source = new CoreSettings();
                source.IntuneTenants.Add(tenant);
            }

            _options = new IntuneOptionsWrapper(source, tenant.Id);
            CompanyLogoPath = tenant.CompanyLogoPath;
            if (TenantAuth != null)
            {
                TenantAuth.PropertyChanged += Wrapper_PropertyChanged;
            }

            if (PublishingOptions != null)
            {
                PublishingOptions.PropertyChanged += Wrapper_PropertyChanged;
            }

            RaisePropertyChanged(nameof(TenantAuth));
            RaisePropertyChanged(nameof(PublishingOptions));
            UpdateCommandStates(TestConnectionCommand, RestoreAuthenticationUrlCommand);
            ResetChangeTracking();
        }

        private void Wrapper_PropertyChanged(object sender, System.ComponentModel.PropertyChangedEventArgs e)
        {
            UpdateCommandStates(TestConnectionCommand);
            PublishSettingsChanged();
            EventAggregator?.Publish(new ValidationStateChangedEvent(InstanceIdentifier, HasErrors));
        }

        /// <summary>
        /// Signs in with the entered app registration, reads its Intune roles and shows which the
        /// subscription needs, has or does not need.
        /// </summary>
        private async Task TestConnectionAsync()
        {
            IsLoading = true;
            UpdateCommandStates(TestConnectionCommand);
            try
            {
                IEnumerable<string> roles = await ExecuteConfigApiCallAsync(
                    () => _intuneClient.GetRolesAsync(TenantAuth.Model),
                    "connecting to the Intune tenant", "Intune Connection").ConfigureAwait(true);
                if (roles == null)
                {
                    ConnectionStatus = "The connection failed.";
                    return;
                }

                FeatureLevel level = FeatureLevel.None;
                if (_licenseService != null)
                {
                    License license = await ExecuteConfigApiCallAsync(() => _licenseService.GetLicense(), "reading the license", "License").ConfigureAwait(true);
                    level = license?.SubscriptionLevel ?? FeatureLevel.None;
                }

                List<IntuneRoleState> states = IntuneRoleValidator.Validate(roles, level, true, _uiLogger).ToList();
                ConnectionStatus = states.All(s => s.IsPresent || s.IsUnneeded)
                    ? "Connected; the app registration has the required roles."
                    : "Connected; roles are missing.";
                _subFormFactory.CreateIntuneRoleValidationView(states, TenantAuth.ApplicationId).ShowDialog();
            }
            finally
            {
                IsLoading = false;
                UpdateCommandStates(TestConnectionCommand);
            }
        }

        /// <summary>Picks the certificate that the app registration signs in with.</summary>
        private async Task SelectCertificateAsync()
        {
            List<CertificateDto> certificates = await ExecuteConfigApiCallAsync(
                () => _certificateClient.GetAllCertificatesAsync(), "reading the certificates", "Certificates").ConfigureAwait(true);
            if (certificates == null)
            {
                return;
            }

            var models = certificates.Select(dto => new TordeNia.Certificate
            {
                Thumbprint = dto.Thumbprint,
                Subject = dto.Subject,
                Issuer = dto.Issuer,
                NotBefore = dto.NotBefore,
                NotAfter = dto.NotAfter,
                FriendlyName = dto.FriendlyName ?? string.Empty,
                StoreName = dto.StoreName
            }).ToList();
            var view = _subFormFactory.CreateCertificateSelectorView(models,
                TenantAuth.ApplicationCertificateThumbprint, TenantAuth.ApplicationCertificateStoreName);
            if (view.ShowDialog() == true && view.DataContext is Certificates.CertificateSelectorViewModel selector && selector.SelectedCertificate != null)
            {
                TenantAuth.ApplicationCertificateThumbprint = selector.SelectedCertificate.Thumbprint;
                TenantAuth.ApplicationCertificateStoreName = selector.SelectedCertificate.StoreName;
                TenantAuth.UseCertificateAuth = true;
            }
        }

        /// <summary>Uploads a logo for the tenant's end-user notifications to the service.</summary>
        private async Task UploadCompanyLogoAsync()
        {
            var dialog = new OpenFileDialog
            {
                CheckFileExists = true,
                Filter = "Images|*.png;*.jpg;*.jpeg;*.bmp;*.ico"
            };
            if (dialog.ShowDialog() != true)
            {
                return;
            }

            TenantIconUploadResponse response = await ExecuteConfigApiCallAsync(
                () => _tenantIconClient.UploadIconAsync(dialog.FileName, _tenantId.ToString()),
                "uploading the company logo", "Company Logo").ConfigureAwait(true);
            if (response == null)
            {
                return;
            }

            if (!response.Success)
            {
                MessageDialogService?.ShowError(response.Message ?? "The logo could not be uploaded.", "Company Logo", MessageDialogButton.OK);
                return;
            }

            CompanyLogoPath = response.RelativePath;
            PublishSettingsChanged();
        }
    }
}
