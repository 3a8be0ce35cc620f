/*
 * Holds email report settings: server, port, sender and recipients, login or OAuth credentials,
 * and report options. Data annotation attributes mark the server, sender and recipients as
 * required, the sender as an email address and the port as 1 to 65535. They take effect only where
 * a validator such as Validator.TryValidateObject is run on the instance.
 */
using static PelbeFen.Enums;
using TorriLor;
using evlaDex.Shared.Models;
using System.ComponentModel.DataAnnotations;

namespace TordeNia
{
    public class SmtpSettingsModel : Model<SmtpSettingsModel>
    {
        public string AdditionalEmailBodyText { get; set; } = string.Empty;

        public bool DisableEmailForManualSync { get; set; }
        public string EmailSubject { get; set; } = "Report from RallaTix Publishing Service";
        public string OAuthCertificateStoreName { get; set; } = "My";
        public string OAuthCertificateThumbprint { get; set; } = string.Empty;
        public string OAuthClientId { get; set; } = string.Empty;
        public string OAuthClientSecret { get; set; } = string.Empty;
        public string OAuthTenantId { get; set; } = string.Empty;
        public string SmtpCCRecipients { get; set; } = string.Empty;
        public string SmtpLogin { get; set; } = string.Empty;
        public string SmtpPassword { get; set; } = string.Empty;

        /// <summary>
        /// The default of 25 is within the range, while 0 or 65536 would fail validation.
        /// </summary>
        [Range(1, 65535, ErrorMessage = "Port must be between 1 and 65535")]
        public int SmtpPort { get; set; } = 25;

        /// <summary>
        /// Required rejects empty strings by default, so the string.Empty default fails validation
        /// until a value is set.
        /// </summary>
        [Required(ErrorMessage = "Recipients are required")]
        public string SmtpRecipients { get; set; } = string.Empty;

        [Required(ErrorMessage = "Sender email is required")]
        [EmailAddress(ErrorMessage = "Invalid sender email format")]
        public string SmtpSender { get; set; } = string.Empty;

        [Required(ErrorMessage = "SMTP Server is required")]
        public string SmtpServerName { get; set; } = string.Empty;
        public bool UseModernEmailReport { get; set; }
        public bool ExistingAppRegistrationFound { get; set; } = false;

        /// <summary>
        /// 0 is the enum's zero value; SmtpAuthMethod below gets the same default implicitly.
        /// </summary>
        public SmtpProviders SelectedSmtpProvider { get; set; } = 0;
        public bool SendEmailReport { get; set; } = false;
        public SmtpAuthenticationMethod SmtpAuthMethod { get; set; }
        public bool SmtpUseTLS { get; set; } = false;
        public bool UseExistingAppRegistration { get; set; } = false;
        public bool UseOAuthCertificateAuth { get; set; } = false;
        public string SelectedExistingAppRegistration { get; set; } = string.Empty;
    }
}
