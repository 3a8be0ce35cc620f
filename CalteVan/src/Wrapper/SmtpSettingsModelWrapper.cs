#define TRACE
using CalteVan.ViewModel;
using AlroRex.UI.Services;
using PelbeFen;
using TordeNia;
using System.Collections.Generic;
using static PelbeFen.Enums;

namespace CalteVan.Wrapper
{
    /// <summary>
    /// Wraps SmtpSettingsModel for the e-mail report settings screen. Every value is stored through
    /// GetValue/SetValue. The computed Is…Enabled flags are not stored, so each setter they read
    /// from must raise their change notifications itself.
    /// </summary>
    public class SmtpSettingsModelWrapper : ModelWrapper<SmtpSettingsModel>
    {
        private IValidationService _validationService;
        private List<AppRegistrationDisplay> _existingAppRegistrations;

        /// <summary>
        /// Without a validation service, ValidateProperty yields nothing, so no field ever shows an
        /// error.
        /// </summary>
        public SmtpSettingsModelWrapper(SmtpSettingsModel model, IValidationService validationService = null) : base(model)
        {
            _validationService = validationService;
        }

        /// <summary>
        /// Gets or sets the Additional Email Body Text.
        /// </summary>
        public string AdditionalEmailBodyText
        {
            get { return GetValue<string>(); }
            set { SetValue(value); }
        }

        /// <summary>
        /// Gets or sets the Disable Email For Manual Sync field.
        /// </summary>
        public bool DisableEmailForManualSync
        {
            get { return GetValue<bool>(); }
            set { SetValue(value); }
        }

        /// <summary>
        /// Gets or sets the Use Modern Email Report field.
        /// </summary>
        public bool UseModernEmailReport
        {
            get { return GetValue<bool>(); }
            set { SetValue(value); }
        }

        /// <summary>
        /// Determines if the existing app registration option can be enabled based on current settings
        /// </summary>
        public bool ExistingAppRegistrationEnabled => SendEmailReport && ExistingAppRegistrationFound && SmtpAuthMethod == SmtpAuthenticationMethod.OAuth2;

        /// <summary>
        /// Determines if the existing app registration selection should be enabled
        /// </summary>
        public bool ExistingAppRegistrationSelectionEnabled => SendEmailReport && UseExistingAppRegistration;

        /// <summary>
        /// Gets or sets the Email Subject.
        /// </summary>
        public string EmailSubject
        {
            get { return GetValue<string>(); }
            set { SetValue(value); }
        }

        /// <summary>
        /// Flag that indicates if an existing app registration has been found
        /// </summary>
        public bool ExistingAppRegistrationFound
        {
            get { return GetValue<bool>(); }
            set
            {
                SetValue(value);
                // ExistingAppRegistrationEnabled is computed from this flag and has no setter of
                // its own, so the view only refreshes through this call.
                RaisePropertyChanged(nameof(ExistingAppRegistrationEnabled));
            }
        }

        /// <summary>
        /// Gets or sets the selected existing app registration
        /// </summary>
        public string SelectedExistingAppRegistration
        {
            get { return GetValue<string>(); }
            set { SetValue(value); }
        }

        /// <summary>
        /// Gets the list of existing app registrations
        /// </summary>
        public List<AppRegistrationDisplay> ExistingAppRegistrations
        {
            get { return _existingAppRegistrations; }
            // Replacing the list raises a notification, but changes inside the same list instance
            // do not.
            internal set
            {
                _existingAppRegistrations = value;
                RaisePropertyChanged(nameof(ExistingAppRegistrations));
            }
        }

        /// <summary>
        /// Determines if traditional (anonymous) authentication is selected
        /// </summary>
        public bool IsAnonymousAuth => SmtpAuthMethod == SmtpAuthenticationMethod.Anonymous;

        /// <summary>
        /// Determines if OAuth2 authentication is selected
        /// </summary>
        public bool IsOAuth2Auth => SmtpAuthMethod == SmtpAuthenticationMethod.OAuth2;

        /// <summary>
        /// Determines if OAuth2 certificate fields should be enabled based on current settings
        /// </summary>
        public bool IsOAuth2CertificateFieldsEnabled => SendEmailReport
            && SmtpAuthMethod == SmtpAuthenticationMethod.OAuth2
            && UseOAuthCertificateAuth
            && !UseExistingAppRegistration;

        /// <summary>
        /// Determines if OAuth2 fields should be enabled based on current settings
        /// </summary>
        public bool IsOAuth2FieldsEnabled => SendEmailReport
            && SmtpAuthMethod == SmtpAuthenticationMethod.OAuth2
            && !UseExistingAppRegistration;

        /// <summary>
        /// Determines if OAuth2 secret field should be enabled based on current settings
        /// </summary>
        public bool IsOAuth2SecretFieldsEnabled => SendEmailReport
            && SmtpAuthMethod == SmtpAuthenticationMethod.OAuth2
            && !UseOAuthCertificateAuth
            && !UseExistingAppRegistration;

        /// <summary>
        /// Determines if system credentials authentication is selected
        /// </summary>
        public bool IsSystemAuth => SmtpAuthMethod == SmtpAuthenticationMethod.System;

        /// <summary>
        /// Determines if username/password authentication is selected
        /// </summary>
        public bool IsUserAuth => SmtpAuthMethod == SmtpAuthenticationMethod.UserCredentials;

        /// <summary>
        /// Determines if username/password authentication is enabled
        /// </summary>
        public bool IsUserCredentialsFieldsEnabled => SendEmailReport && IsUserAuth;

        /// <summary>
        /// Determines if OAuth certificate auth is configured (thumbprint present)
        /// </summary>
        public bool OAuthCertificateConfigured => !string.IsNullOrWhiteSpace(OAuthCertificateThumbprint) && SendEmailReport;

        /// <summary>
        /// Gets or sets the OAuth certificate store name
        /// </summary>
        public string OAuthCertificateStoreName
        {
            get { return GetValue<string>(); }
            set
            {
                SetValue(value);
                RaisePropertyChanged(nameof(OAuthCertificateConfigured));

                // Revalidate OAuthCertificateThumbprint when OAuthCertificateStoreName changes
                if (!string.IsNullOrWhiteSpace(OAuthCertificateThumbprint))
                {
                    RevalidateProperty(nameof(OAuthCertificateThumbprint));
                }
            }
        }

        /// <summary>
        /// Gets or sets the OAuth certificate thumbprint
        /// </summary>
        public string OAuthCertificateThumbprint
        {
            get { return GetValue<string>(); }
            set
            {
                SetValue(value);
                RaisePropertyChanged(nameof(OAuthCertificateConfigured));
            }
        }

        /// <summary>
        /// Gets or sets the OAuth client ID
        /// </summary>
        public string OAuthClientId
        {
            get { return GetValue<string>(); }
            set { SetValue(value); }
        }

        /// <summary>
        /// Gets or sets the OAuth client secret
        /// </summary>
        public string OAuthClientSecret
        {
            get { return GetValue<string>(); }
            set { SetValue(value); }
        }

        /// <summary>
        /// Gets or sets the OAuth tenant ID
        /// </summary>
        public string OAuthTenantId
        {
            get { return GetValue<string>(); }
            set { SetValue(value); }
        }

        /// <summary>
        /// Gets or sets the SMTP provider for configuration settings
        /// </summary>
        public SmtpProviders SelectedSmtpProvider
        {
            get { return GetValue<SmtpProviders>(); }
            set { SetValue(value); }
        }

        /// <summary>
        /// Gets or sets the Send Email Report flag.
        /// </summary>
        public bool SendEmailReport
        {
            get { return GetValue<bool>(); }
            set
            {
                SetValue(value);

                // Notify all computed properties that depend on SendEmailReport
                RaisePropertyChanged(nameof(IsUserCredentialsFieldsEnabled));
                RaisePropertyChanged(nameof(IsOAuth2CertificateFieldsEnabled));
                RaisePropertyChanged(nameof(IsOAuth2FieldsEnabled));
                RaisePropertyChanged(nameof(IsOAuth2SecretFieldsEnabled));
                RaisePropertyChanged(nameof(OAuthCertificateConfigured));
                RaisePropertyChanged(nameof(ExistingAppRegistrationEnabled));
                RaisePropertyChanged(nameof(ExistingAppRegistrationSelectionEnabled));

                // Revalidate all properties whose validation depends on SendEmailReport changes
                RevalidateProperty(nameof(SmtpSender));
                RevalidateProperty(nameof(SmtpRecipients));
                RevalidateProperty(nameof(SmtpCCRecipients));
                RevalidateProperty(nameof(SmtpServerName));
                RevalidateProperty(nameof(SmtpLogin));
                RevalidateProperty(nameof(SmtpPassword));
                RevalidateProperty(nameof(OAuthClientId));
                RevalidateProperty(nameof(OAuthClientSecret));
                RevalidateProperty(nameof(OAuthTenantId));
                RevalidateProperty(nameof(OAuthCertificateThumbprint));
                RevalidateProperty(nameof(OAuthCertificateStoreName));
            }
        }

        /// <summary>
        /// Gets or sets the SMTP authentication method
        /// </summary>
        public SmtpAuthenticationMethod SmtpAuthMethod
        {
            get { return GetValue<SmtpAuthenticationMethod>(); }
            set
            {
                SetValue(value);

                // Notify authentication method boolean properties
                RaisePropertyChanged(nameof(IsAnonymousAuth));
                RaisePropertyChanged(nameof(IsSystemAuth));
                RaisePropertyChanged(nameof(IsUserAuth));
                RaisePropertyChanged(nameof(IsOAuth2Auth));

                // Notify computed properties that depend on SmtpAuthMethod
                RaisePropertyChanged(nameof(IsUserCredentialsFieldsEnabled));
                RaisePropertyChanged(nameof(IsOAuth2FieldsEnabled));
                RaisePropertyChanged(nameof(IsOAuth2SecretFieldsEnabled));
                RaisePropertyChanged(nameof(IsOAuth2CertificateFieldsEnabled));
                RaisePropertyChanged(nameof(ExistingAppRegistrationEnabled));

                // Revalidate properties that are affected by SmtpAuthenticationMethod changes
                RevalidateProperty(nameof(SmtpServerName));
                RevalidateProperty(nameof(SmtpLogin));
                RevalidateProperty(nameof(SmtpPassword));
                RevalidateProperty(nameof(OAuthClientId));
                RevalidateProperty(nameof(OAuthClientSecret));
                RevalidateProperty(nameof(OAuthTenantId));
                RevalidateProperty(nameof(OAuthCertificateThumbprint));
                RevalidateProperty(nameof(OAuthCertificateStoreName));
            }
        }

        /// <summary>
        /// Gets or sets the SMTP CC recipients.
        /// </summary>
        public string SmtpCCRecipients
        {
            get { return GetValue<string>(); }
            set { SetValue(value); }
        }

        /// <summary>
        /// Gets or sets the SMTP login.
        /// </summary>
        public string SmtpLogin
        {
            get { return GetValue<string>(); }
            set { SetValue(value); }
        }

        /// <summary>
        /// Gets or sets the SMTP password.
        /// </summary>
        public string SmtpPassword
        {
            get { return GetValue<string>(); }
            set { SetValue(value); }
        }

        /// <summary>
        /// Gets or sets the SMTP Server port.
        /// </summary>
        public int SmtpPort
        {
            get { return GetValue<int>(); }
            set { SetValue(value); }
        }

        /// <summary>
        /// Gets or sets the SMTP recipients.
        /// </summary>
        public string SmtpRecipients
        {
            get { return GetValue<string>(); }
            set { SetValue(value); }
        }

        /// <summary>
        /// Gets or sets the sender of SMTP emails.
        /// </summary>
        public string SmtpSender
        {
            get { return GetValue<string>(); }
            set { SetValue(value); }
        }

        /// <summary>
        /// Gets or sets the SMTP server name or IP address.
        /// </summary>
        public string SmtpServerName
        {
            get { return GetValue<string>(); }
            set { SetValue(value); }
        }

        /// <summary>
        /// Gets or sets the SMTP usage of TLS.
        /// </summary>
        public bool SmtpUseTLS
        {
            get { return GetValue<bool>(); }
            set { SetValue(value); }
        }

        /// <summary>
        /// Gets or sets whether to use existing app registration
        /// </summary>
        public bool UseExistingAppRegistration
        {
            get { return GetValue<bool>(); }
            set
            {
                SetValue(value);

                // Clear validation errors when switching to existing app registration, as OAuth credentials may be auto-populated
                if (value)
                {
                    ClearErrors(nameof(OAuthClientId));
                    ClearErrors(nameof(OAuthClientSecret));
                    ClearErrors(nameof(OAuthTenantId));
                    ClearErrors(nameof(OAuthCertificateThumbprint));
                    ClearErrors(nameof(OAuthCertificateStoreName));
                }
                else
                {
                    RevalidateProperty(nameof(OAuthClientId));
                    RevalidateProperty(nameof(OAuthClientSecret));
                    RevalidateProperty(nameof(OAuthTenantId));
                    RevalidateProperty(nameof(OAuthCertificateThumbprint));
                    RevalidateProperty(nameof(OAuthCertificateStoreName));
                }

                // Notify all OAuth field enablement properties
                RaisePropertyChanged(nameof(IsOAuth2FieldsEnabled));
                RaisePropertyChanged(nameof(IsOAuth2SecretFieldsEnabled));
                RaisePropertyChanged(nameof(IsOAuth2CertificateFieldsEnabled));
                RaisePropertyChanged(nameof(ExistingAppRegistrationSelectionEnabled));
            }
        }

        /// <summary>
        /// Gets or sets whether to use OAuth certificate authentication instead of client secret
        /// </summary>
        public bool UseOAuthCertificateAuth
        {
            get { return GetValue<bool>(); }
            set
            {
                SetValue(value);

                // Clear validation errors when switching between authentication methods
                if (value)
                {
                    // When switching to certificate auth, clear client secret errors
                    ClearErrors(nameof(OAuthClientSecret));
                }
                else
                {
                    // When switching to client secret auth, clear certificate errors
                    ClearErrors(nameof(OAuthCertificateThumbprint));
                    ClearErrors(nameof(OAuthCertificateStoreName));
                }

                // Notify all OAuth field enablement properties
                RaisePropertyChanged(nameof(IsOAuth2SecretFieldsEnabled));
                RaisePropertyChanged(nameof(IsOAuth2CertificateFieldsEnabled));
                RaisePropertyChanged(nameof(OAuthCertificateConfigured));

                // Ensure the primary fields that are auto-populated are refreshed
                RaisePropertyChanged(nameof(IsOAuth2FieldsEnabled));
                RaisePropertyChanged(nameof(OAuthClientSecret));
                RaisePropertyChanged(nameof(OAuthTenantId));

                // Trigger validation of the relevant properties based on current authentication mode
                RevalidateProperty(nameof(OAuthClientSecret));
                RevalidateProperty(nameof(OAuthCertificateThumbprint));
                RevalidateProperty(nameof(OAuthCertificateStoreName));
            }
        }

        /// <summary>
        /// Copies every stored field through the property setters, so change notifications and
        /// revalidation fire as each value lands. ExistingAppRegistrations is not part of the model
        /// and is left as it is.
        /// </summary>
        public override void LoadFrom(SmtpSettingsModel sourceModel)
        {
            // A null source leaves every current value and error unchanged.
            if (sourceModel == null)
                return;
            AdditionalEmailBodyText = sourceModel.AdditionalEmailBodyText;
            DisableEmailForManualSync = sourceModel.DisableEmailForManualSync;
            UseModernEmailReport = sourceModel.UseModernEmailReport;
            EmailSubject = sourceModel.EmailSubject;
            ExistingAppRegistrationFound = sourceModel.ExistingAppRegistrationFound;
            SelectedExistingAppRegistration = sourceModel.SelectedExistingAppRegistration;
            // The store name comes before the thumbprint, so its setter revalidates the thumbprint
            // only if one is already present from an earlier load.
            OAuthCertificateStoreName = sourceModel.OAuthCertificateStoreName;
            OAuthCertificateThumbprint = sourceModel.OAuthCertificateThumbprint;
            OAuthClientId = sourceModel.OAuthClientId;
            OAuthClientSecret = sourceModel.OAuthClientSecret;
            OAuthTenantId = sourceModel.OAuthTenantId;
            SelectedSmtpProvider = sourceModel.SelectedSmtpProvider;
            SmtpCCRecipients = sourceModel.SmtpCCRecipients;
            SmtpLogin = sourceModel.SmtpLogin;
            SmtpPassword = sourceModel.SmtpPassword;
            SmtpPort = sourceModel.SmtpPort;
            SmtpRecipients = sourceModel.SmtpRecipients;
            SmtpSender = sourceModel.SmtpSender;
            SmtpServerName = sourceModel.SmtpServerName;
            SmtpUseTLS = sourceModel.SmtpUseTLS;
            // Setting this to true clears client ID, secret, tenant, thumbprint and store name errors. Those
            // are not rebuilt until SmtpAuthMethod and SendEmailReport revalidate below.
            UseExistingAppRegistration = sourceModel.UseExistingAppRegistration;
            UseOAuthCertificateAuth = sourceModel.UseOAuthCertificateAuth;
            // Assigned after the OAuth flags and just before SendEmailReport, so each setter's
            // revalidation sees the final flag values. Moving the auth method earlier would run
            // its checks against the previous source's OAuth flags.
            SmtpAuthMethod = sourceModel.SmtpAuthMethod;
            // Must stay last: this setter revalidates every sender, recipient, server and OAuth
            // field, so only the final assignment leaves the errors matching the fully loaded
            // state. Loading a model with SendEmailReport false leaves no required-field errors,
            // because every case in ValidateProperty stops early then.
            SendEmailReport = sourceModel.SendEmailReport;
        }

        /// <summary>
        /// Writes the screen values back to the core configuration. DisableEmailForManualSync maps
        /// onto NoEmailForManualSync. ExistingAppRegistrationFound and SelectedSmtpProvider are not
        /// written.
        /// </summary>
        public void ApplyTo(AlroRex.Settings.CoreSettings coreSettings)
        {
            // A null target is ignored; nothing is written.
            if (coreSettings == null)
                return;
            
            // Null strings become empty strings, so CoreSettings never receives null from the text
            // fields.
            coreSettings.AdditionalEmailBodyText = AdditionalEmailBodyText ?? string.Empty;
            coreSettings.NoEmailForManualSync = DisableEmailForManualSync;
            coreSettings.UseModernEmailReport = UseModernEmailReport;
            coreSettings.EmailSubject = EmailSubject ?? string.Empty;
            coreSettings.SmtpAuthMethod = SmtpAuthMethod;
            coreSettings.SendEmailReport = SendEmailReport;
            coreSettings.SmtpCCRecipients = SmtpCCRecipients ?? string.Empty;
            coreSettings.SmtpLogin = SmtpLogin ?? string.Empty;
            coreSettings.SmtpPassword = SmtpPassword ?? string.Empty;
            coreSettings.SmtpPort = SmtpPort;
            coreSettings.SmtpRecipients = SmtpRecipients ?? string.Empty;
            coreSettings.SmtpSender = SmtpSender ?? string.Empty;
            coreSettings.SmtpServer = SmtpServerName ?? string.Empty;
            coreSettings.SmtpUseTLS = SmtpUseTLS;
            coreSettings.UseExistingAppRegistration = UseExistingAppRegistration;
            // The selected registration is kept only while UseExistingAppRegistration is on and
            // the name is not blank. In every other case it is reset to empty, so a stale
            // selection is never saved.
            if (UseExistingAppRegistration && !string.IsNullOrWhiteSpace(SelectedExistingAppRegistration))
            {
                coreSettings.SelectedExistingAppRegistration = SelectedExistingAppRegistration;
            }
            else
            {
                coreSettings.SelectedExistingAppRegistration = string.Empty;
            }
            // With an existing app registration, the OAuth client, tenant, secret and certificate
            // values in coreSettings are left untouched rather than overwritten or cleared.
            if (!UseExistingAppRegistration)
            {
                coreSettings.OAuthClientId = OAuthClientId ?? string.Empty;
                coreSettings.OAuthClientSecret = OAuthClientSecret ?? string.Empty;
                coreSettings.OAuthTenantId = OAuthTenantId ?? string.Empty;
                coreSettings.UseOAuthCertificateAuth = UseOAuthCertificateAuth;
                coreSettings.OAuthCertificateThumbprint = OAuthCertificateThumbprint ?? string.Empty;
                // A null store name is written as "My", but an empty or whitespace name is passed
                // through as it is.
                coreSettings.OAuthCertificateStoreName = OAuthCertificateStoreName ?? "My";
            }
        }

        /// <summary>
        /// Revalidates a property by clearing its errors and re-running validation
        /// </summary>
        private void RevalidateProperty(string propertyName)
        {
            // The existing errors are cleared first, so a value that is now valid, or no longer
            // required, ends up with no errors.
            ClearErrors(propertyName);
            var errors = ValidateProperty(propertyName);
            // The iterator returned by ValidateProperty is never null. The check only guards
            // overrides.
            if (errors != null)
            {
                foreach (var error in errors)
                {
                    AddError(propertyName, error);
                }
            }
        }

        /// <summary>
        /// Each case yields at most one message. A field that is not listed, including SmtpPort, is
        /// never validated.
        /// </summary>
        protected override IEnumerable<string> ValidateProperty(string propertyName)
        {
            if (_validationService is null)
                yield break;

            switch (propertyName)
            {
                case nameof(SmtpSender):
                    // Sender is required only when SendEmailReport is enabled
                    // Multiple email addresses are not supported for sender
                    if (!SendEmailReport)
                        yield break;

                    var senderError = _validationService.ValidateRequiredEmailAddresses(SmtpSender, "Sender", allowMultiple: false);
                    if (senderError != null)
                        yield return senderError;
                    break;

                case nameof(SmtpRecipients):
                    // Recipients are required only when SendEmailReport is enabled
                    // Multiple email addresses are supported for recipients
                    if (!SendEmailReport)
                        yield break;

                    var recipientsError = _validationService.ValidateRequiredEmailAddresses(SmtpRecipients, "Recipients", allowMultiple: true);
                    if (recipientsError != null)
                        yield return recipientsError;
                    break;

                case nameof(SmtpCCRecipients):
                    // CC Recipients are optional, but must contain valid email addresses if provided
                    // Multiple email addresses are supported for CC recipients
                    if (!SendEmailReport)
                        yield break;

                    var ccError = _validationService.ValidateOptionalEmailAddresses(SmtpCCRecipients, "CC Recipients");
                    if (ccError != null)
                        yield return ccError;
                    break;

                case nameof(SmtpServerName):
                    // Required when SendEmailReport is enabled and using Anonymous, User, or System authentication
                    if (!SendEmailReport || (SmtpAuthMethod != SmtpAuthenticationMethod.Anonymous &&
                        SmtpAuthMethod != SmtpAuthenticationMethod.System && SmtpAuthMethod != SmtpAuthenticationMethod.UserCredentials))
                        yield break;

                    var serverNameError = _validationService.ValidateRequired(SmtpServerName, "SMTP Server");
                    if (serverNameError != null)
                        yield return serverNameError;
                    break;

                case nameof(SmtpLogin):
                    // Required when SendEmailReport is enabled and using User authentication
                    if (!SendEmailReport || SmtpAuthMethod != SmtpAuthenticationMethod.UserCredentials)
                        yield break;

                    var loginError = _validationService.ValidateRequired(SmtpLogin, "SMTP Login");
                    if (loginError != null)
                        yield return loginError;
                    break;

                case nameof(SmtpPassword):
                    // Required when SendEmailReport is enabled and using User authentication
                    if (!SendEmailReport || SmtpAuthMethod != SmtpAuthenticationMethod.UserCredentials)
                        yield break;

                    var passwordError = _validationService.ValidateRequired(SmtpPassword, "SMTP Password");
                    if (passwordError != null)
                        yield return passwordError;
                    break;

                case nameof(OAuthClientId):
                    // Required when SendEmailReport is enabled and using OAuth2
                    if (!SendEmailReport || SmtpAuthMethod != SmtpAuthenticationMethod.OAuth2 || UseExistingAppRegistration)
                        yield break;

                    var clientIdError = _validationService.ValidateRequired(OAuthClientId, "Client ID");
                    if (clientIdError != null)
                    {
                        yield return clientIdError;
                        // This yields at most one error. A missing ID reports the required message
                        // instead of the GUID one as well.
                        yield break; // Skip GUID validation if required validation fails
                    }

                    var guidError = _validationService.ValidateGuidFormat(OAuthClientId);
                    if (guidError != null)
                        yield return "Client ID must be a valid GUID format";
                    break;

                case nameof(OAuthClientSecret):
                    // Required only when SendEmailReport is enabled, using OAuth2, and NOT using certificate auth or existing app registration
                    if (!SendEmailReport || SmtpAuthMethod != SmtpAuthenticationMethod.OAuth2 || UseOAuthCertificateAuth || UseExistingAppRegistration)
                        yield break;

                    var secretError = _validationService.ValidateRequired(OAuthClientSecret, "Client Secret");
                    if (secretError != null)
                        yield return secretError;
                    break;

                case nameof(OAuthCertificateThumbprint):
                    // Required when SendEmailReport is enabled, using OAuth2, and using certificate auth
                    if (!SendEmailReport || SmtpAuthMethod != SmtpAuthenticationMethod.OAuth2 || !UseOAuthCertificateAuth || UseExistingAppRegistration)
                        yield break;

                    var thumbprintError = _validationService.ValidateRequired(OAuthCertificateThumbprint, "Certificate");
                    if (thumbprintError != null)
                        yield return thumbprintError;
                    break;

                case nameof(OAuthCertificateStoreName):
                    // Required when SendEmailReport is enabled, using OAuth2, and using certificate auth
                    if (!SendEmailReport || SmtpAuthMethod != SmtpAuthenticationMethod.OAuth2 || !UseOAuthCertificateAuth || UseExistingAppRegistration)
                        yield break;

                    var storeNameError = _validationService.ValidateRequired(OAuthCertificateStoreName, "Certificate Store Name");
                    if (storeNameError != null)
                        yield return storeNameError;
                    break;

                case nameof(OAuthTenantId):
                    // Required when SendEmailReport is enabled and using OAuth2
                    if (!SendEmailReport || SmtpAuthMethod != SmtpAuthenticationMethod.OAuth2 || UseExistingAppRegistration)
                        yield break;

                    var tenantIdError = _validationService.ValidateRequired(OAuthTenantId, "Tenant ID");
                    if (tenantIdError != null)
                        yield return tenantIdError;
                    break;
            }
        }
    }
}
