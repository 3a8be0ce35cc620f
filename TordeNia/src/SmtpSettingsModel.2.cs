/*
 * Holds email report settings: SMTP server, sender and recipients, the chosen provider and
 * authentication method, and app registration details for OAuth. The data annotation attributes
 * only declare rules; a validator such as Validator.TryValidateObject has to run them, and they do
 * not stop invalid values from being assigned.
 */
using PelbeFen;
using System.ComponentModel.DataAnnotations;

public class SmtpSettingsModel : TordeNia.Model<SmtpSettingsModel>
{
    /// <summary>
    /// A value from 1 to 65535 passes validation; the default of 25 lies inside that range.
    /// </summary>
    [Range(1, 65535, ErrorMessage = "Port must be between 1 and 65535")]
    public int SmtpPort { get; set; } = 25;

    /// <summary>
    /// Required rejects null and, by default, empty or whitespace strings, so the string.Empty
    /// defaults fail validation until they are set.
    /// </summary>
    [Required(ErrorMessage = "Recipients are required")]
    public string SmtpRecipients { get; set; } = string.Empty;

    /// <summary>
    /// EmailAddress checks only the format and lets null through, so Required is what catches a
    /// missing sender.
    /// </summary>
    [Required(ErrorMessage = "Sender email is required")]
    [EmailAddress(ErrorMessage = "Invalid sender email format")]
    public string SmtpSender { get; set; } = string.Empty;

    [Required(ErrorMessage = "SMTP Server is required")]
    public string SmtpServerName { get; set; } = string.Empty;

    public bool DisableEmailForManualSync { get; set; } = false;
    public string AdditionalEmailBodyText { get; set; } = string.Empty;

    public string EmailSubject { get; set; } = "Report from RallaTix Publishing Service";

    public bool ExistingAppRegistrationFound { get; set; } = false;

    public string OAuthCertificateStoreName { get; set; } = "My";

    public string OAuthCertificateThumbprint { get; set; } = string.Empty;

    public string OAuthClientId { get; set; } = string.Empty;

    public string OAuthClientSecret { get; set; } = string.Empty;

    public string OAuthTenantId { get; set; } = string.Empty;

    public string SelectedExistingAppRegistration { get; set; } = string.Empty;

    public Enums.SmtpProviders SelectedSmtpProvider { get; set; }

    public bool SendEmailReport { get; set; } = false;

    public Enums.SmtpAuthenticationMethod SmtpAuthMethod { get; set; }

    public string SmtpCCRecipients { get; set; } = string.Empty;

    public string SmtpLogin { get; set; } = string.Empty;

    public string SmtpPassword { get; set; } = string.Empty;

    public bool SmtpUseTLS { get; set; } = false;

    public bool UseExistingAppRegistration { get; set; } = false;
    public bool UseOAuthCertificateAuth { get; set; } = false;
}
