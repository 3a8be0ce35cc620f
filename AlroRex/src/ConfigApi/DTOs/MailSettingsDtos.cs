/*
 * Request and result bodies for mail and OAuth permission tests, import secret-loss reports,
 * notification localization saves and notification previews.
 */
using AlroRex.Notifications;

namespace AlroRex.ConfigApi.DTOs;

public class EmailTestRequestDto
{
    public MailSettings MailSettings { get; set; }
}

/// <summary>
/// Reports secrets dropped during a settings import.
/// </summary>
public class ImportSecretLossDto
{
    /// <summary>
    /// Number of secret values not carried over by the import; Message holds text to show for it.
    /// </summary>
    public int DroppedSecretCount { get; set; }
    public string Message { get; set; }
}

public class EmailTestResultDto
{
    public bool Success { get; set; }
    public string ErrorMessage { get; set; }
}

/// <summary>
/// Result of the mail permission test.
/// </summary>
public class OAuthPermissionTestResultDto
{
    /// <summary>
    /// Kept apart from HasMailSendPermission so a successful sign-in without the send permission
    /// can be reported.
    /// </summary>
    public bool AuthenticationSucceeded { get; set; }

    /// <summary>
    /// True when the Mail.Send permission is present.
    /// </summary>
    public bool HasMailSendPermission { get; set; }

    public string ErrorMessage { get; set; }
}

public class NotificationLocalizationSaveRequestDto
{
    /// <summary>
    /// Localization content as one XML string, saved for the tenant in TenantId.
    /// </summary>
    public string LocalizationXml { get; set; }
    public string TenantId { get; set; }
}

public class NotificationPreviewRequestDto
{
    public int SessionId { get; set; }
    public string OrganizationName { get; set; }
    public string CompanyLogoPath { get; set; }
    public string TenantId { get; set; }
    public evlaDex.Shared.Enums.ScriptRunnerEnums.DeferPolicy DeferPolicy { get; set; }
    public int DeferCount { get; set; }
    public int DeferUntil { get; set; }
    public evlaDex.Shared.Enums.ScriptRunnerEnums.DeferPolicyDefaultAction DeferPolicyDefaultAction { get; set; }
}
