using AlroRex.ConfigApi.Client.Interfaces;
using AlroRex.ConfigApi.DTOs;
using AlroRex.Events;
using AlroRex.Factories;
using AlroRex.Notifications;
using AlroRex.Services.Interfaces;
using AlroRex.Settings;
using AlroRex.UI.Services;
using CalteVan.UIResources;
using CalteVan.Wrapper;
using TordeNia;
using System;
using System.ComponentModel;
using System.Threading.Tasks;
using System.Windows.Input;
using static PelbeFen.Enums;

namespace CalteVan.ViewModel
{
    /// <summary>
    /// Alerts › Email: the e-mail report's SMTP server, sender, recipients and sign-in. The values
    /// are written into the settings by <see cref="SetSettings"/> when Apply saves.
    /// </summary>
    public class SmtpSettingsViewModel : ViewModelBase
    {
        private readonly ICoreSettingsService _coreSettingsService;
        private readonly ISettingsConfigApiClient _settingsClient;
        private SmtpSettingsModelWrapper _settings;
        private bool _loading;

        public SmtpSettingsViewModel(
            ICoreSettingsService coreSettingsService,
            ISettingsConfigApiClient settingsClient,
            IEventAggregator eventAggregator,
            IMessageDialogService messageDialogService,
            IValidationService validationService = null,
            ILoggerFactory loggerFactory = null)
            : base(loggerFactory)
        {
            _coreSettingsService = coreSettingsService ?? throw new ArgumentNullException(nameof(coreSettingsService));
            _settingsClient = settingsClient;
            EventAggregator = eventAggregator;
            MessageDialogService = messageDialogService;
            ValidationService = validationService;

            SendTestEmailCommand = new DelegateCommand(async () => await SendTestEmailAsync(),
                () => _settingsClient != null && Settings?.SendEmailReport == true && !Settings.HasErrors && !IsLoading);

            Settings = new SmtpSettingsModelWrapper(new SmtpSettingsModel(), validationService);
            Settings.PropertyChanged += Settings_PropertyChanged;
            LoadFrom(_coreSettingsService.GetCoreSettings());
        }

        public SmtpSettingsModelWrapper Settings
        {
            get => _settings;
            private set => SetProperty(ref _settings, value);
        }

        public ICommand SendTestEmailCommand { get; }

        public override bool HasErrors => base.HasErrors || (Settings?.HasErrors ?? false);

        /// <summary>Writes the e-mail settings into the settings that Apply saves.</summary>
        public override void SetSettings(CoreSettings settings)
        {
            Settings?.ApplyTo(settings);
        }

        public override Task ReloadFromSettingsAsync()
        {
            LoadFrom(_coreSettingsService.GetCoreSettings());
            return Task.CompletedTask;
        }

        /// <summary>The settings' e-mail values as the wrapper's model (the reverse of its ApplyTo).</summary>
        public static SmtpSettingsModel ToSmtpSettingsModel(CoreSettings settings)
        {
            return new SmtpSettingsModel
            {
                AdditionalEmailBodyText = settings.AdditionalEmailBodyText ?? string.Empty,
                DisableEmailForManualSync = settings.NoEmailForManualSync,
                UseModernEmailReport = settings.UseModernEmailReport,
                EmailSubject = settings.EmailSubject ?? string.Empty,
                SmtpAuthMethod = settings.SmtpAuthMethod,
                SendEmailReport = settings.SendEmailReport,
                SmtpCCRecipients = settings.SmtpCCRecipients ?? string.Empty,
                SmtpLogin = settings.SmtpLogin ?? string.Empty,
                SmtpPassword = settings.SmtpPassword ?? string.Empty,
                SmtpPort = settings.SmtpPort,
                SmtpRecipients = settings.SmtpRecipients ?? string.Empty,
                SmtpSender = settings.SmtpSender ?? string.Empty,
                SmtpServerName = settings.SmtpServer ?? string.Empty,
                SmtpUseTLS = settings.SmtpUseTLS,
                UseExistingAppRegistration = settings.UseExistingAppRegistration,
                SelectedExistingAppRegistration = settings.SelectedExistingAppRegistration ?? string.Empty,
                OAuthClientId = settings.OAuthClientId ?? string.Empty,
                OAuthClientSecret = settings.OAuthClientSecret ?? string.Empty,
                OAuthTenantId = settings.OAuthTenantId ?? string.Empty,
                UseOAuthCertificateAuth = settings.UseOAuthCertificateAuth,
                OAuthCertificateThumbprint = settings.OAuthCertificateThumbprint ?? string.Empty,
                OAuthCertificateStoreName = settings.OAuthCertificateStoreName ?? "My"
            };
        }

        private void LoadFrom(CoreSettings settings)
        {
            if (settings == null)
            {
                return;
            }

            _loading = true;
            try
            {
                Settings.LoadFrom(ToSmtpSettingsModel(settings));
            }
            finally
            {
                _loading = false;
            }

            ResetChangeTracking();
            UpdateCommandStates(SendTestEmailCommand);
        }

        private void Settings_PropertyChanged(object sender, PropertyChangedEventArgs e)
        {
            UpdateCommandStates(SendTestEmailCommand);
            if (_loading)
            {
                return;
            }

            PublishSettingsChanged();
            EventAggregator?.Publish(new ValidationStateChangedEvent(InstanceIdentifier, HasErrors));
        }

        /// <summary>Has the service send a test e-mail with the values on the page.</summary>
        private async Task SendTestEmailAsync()
        {
            var mail = new MailSettings
            {
                AuthMethod = Settings.SmtpAuthMethod,
                SmtpServer = Settings.SmtpServerName,
                SmtpPort = Settings.SmtpPort,
                UseTls = Settings.SmtpUseTLS,
                Sender = Settings.SmtpSender,
                Recipients = Settings.SmtpRecipients,
                CcRecipients = Settings.SmtpCCRecipients,
                Username = Settings.SmtpLogin,
                Password = Settings.SmtpPassword,
                OAuthClientId = Settings.OAuthClientId,
                OAuthClientSecret = Settings.OAuthClientSecret,
                OAuthTenantId = Settings.OAuthTenantId,
                UseOAuthCertificateAuth = Settings.UseOAuthCertificateAuth,
                OAuthCertificateThumbprint = Settings.OAuthCertificateThumbprint,
                OAuthCertificateStoreName = Settings.OAuthCertificateStoreName ?? "My",
                Subject = Settings.EmailSubject,
                Body = "Test e-mail from the publishing settings."
            };

            IsLoading = true;
            UpdateCommandStates(SendTestEmailCommand);
            try
            {
                EmailTestResultDto result = await ExecuteConfigApiCallAsync(
                    () => _settingsClient.TestEmailAsync(new EmailTestRequestDto { MailSettings = mail }),
                    "sending the test e-mail", "Test E-mail").ConfigureAwait(true);
                if (result?.Success == true)
                {
                    MessageDialogService?.ShowInformation("The test e-mail was sent to " + Settings.SmtpRecipients + ".", "Test E-mail", MessageDialogButton.OK);
                }
                else if (result != null)
                {
                    MessageDialogService?.ShowError("The test e-mail could not be sent: " + result.ErrorMessage, "Test E-mail", MessageDialogButton.OK);
                }
            }
            finally
            {
                IsLoading = false;
                UpdateCommandStates(SendTestEmailCommand);
            }
        }
    }
}
