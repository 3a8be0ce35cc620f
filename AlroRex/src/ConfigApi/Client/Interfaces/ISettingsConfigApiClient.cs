using System.Collections.Generic;
using AlroRex.ConfigApi.DTOs;
using AlroRex.Settings;
using System.Threading.Tasks;

namespace AlroRex.ConfigApi.Client.Interfaces;

/// <summary>
/// Reads and writes service settings and product flags through the config API.
/// </summary>
public interface ISettingsConfigApiClient
{
    /// <summary>
    /// Returns a bool, so callers can probe the service without handling exceptions.
    /// </summary>
    Task<bool> IsServiceRunningAsync();
    Task<CoreSettings> GetCoreSettingsAsync();

    /// <summary>
    /// Saves core settings to the ConfigAPI service.
    /// </summary>
    /// <param name="coreSettings">The core settings to save</param>
    /// <returns>The result of the save operation</returns>
    Task<SettingsSaveResult> SaveCoreSettingsAsync(CoreSettings coreSettings);
    
    /// <summary>
    /// allowSecretLoss defaults to false, so an import that would drop secrets needs explicit
    /// consent.
    /// </summary>
    Task<SettingsImportResult> ImportCoreSettingsAsync(CoreSettings coreSettings, bool allowSecretLoss = false);

    /// <summary>
    /// Tests webhook delivery using the specified settings.
    /// </summary>
    /// <param name="request">Webhook test request containing settings and event type.</param>
    /// <returns>Test result with delivery status and response details.</returns>
    Task<WebhookTestResultDto> TestWebhookAsync(WebhookTestRequestDto request);

    /// <summary>
    /// Tests email delivery using the specified settings.
    /// </summary>
    /// <param name="request">Email test request containing settings, event type, and recipients.</param>
    /// <returns>Test result with delivery status and response details.</returns>
    Task<EmailTestResultDto> TestEmailAsync(EmailTestRequestDto request);

    /// <summary>
    /// Saves notification localization XML to the ConfigAPI service.
    /// </summary>
    /// <param name="localizationXml">The localization XML content.</param>
    /// <param name="tenantId">The tenant that owns the notification localization XML.</param>
    /// <returns>True if successful, false otherwise.</returns>
    Task<bool> SaveNotificationLocalizationAsync(string localizationXml, string tenantId = null);

    /// <summary>
    /// Prepares notification preview data on the service.
    /// </summary>
    /// <param name="request">Preview request containing unsaved settings and localization.</param>
    Task<bool> PrepareNotificationPreviewAsync(NotificationPreviewRequestDto request);

    /// <summary>
    /// Tests OAuth permission for the current settings using the specified settings.
    /// </summary>
    /// <param name="request">Test request containing OAuth email settings.</param>
    /// <returns>Test result with permission status and response details.</returns>
    Task<OAuthPermissionTestResultDto> TestOAuthPermissionAsync(EmailTestRequestDto request);

    /// <summary>
    /// Returns false when the cloud config update is not accepted.
    /// </summary>
    Task<bool> UpdateCloudConfigAsync(CloudConfigDto cloudConfigDto);

    /// <summary>
    /// productId, tenantId and configId are nullable; tenantId and configId default to null and
    /// narrow the scope when given.
    /// </summary>
    Task<TordeNia.ProductFlags> GetProductFlags(PelbeFen.Enums.ProductType target,
        PelbeFen.Enums.PackageSource packageSource,
        System.Guid? productId,
        System.Guid? tenantId = null,
        System.Guid? configId = null);
    /// <summary>
    /// Returns the flags for every product in a single call.
    /// </summary>
    Task<List<TordeNia.ProductFlags>> GetAllProductsFlags();
    Task<bool> UpdatePauseFlagAsync(TordeNia.PauseFlag pauseFlag);
    /// <summary>
    /// The singular form takes one flag; UpdateRepublishFlagsAsync applies it per catalog and
    /// tenant.
    /// </summary>
    Task<bool> UpdateRepublishFlagAsync(TordeNia.RepublishFlag republishFlag);

    /// <summary>
    /// Updates republish flags for a specific catalog and tenant.
    /// </summary>
    /// <param name="republishFlag">Flag payload including catalog identifiers.</param>
    /// <returns>True when update succeeds; otherwise false.</returns>
    Task<bool> UpdateRepublishFlagsAsync(TordeNia.RepublishFlag republishFlag);
    Task<bool> UpdateRecreateDetectionFlagAsync(TordeNia.RecreateDetectionFlag recreateDetectionFlag);
    Task<bool> UpdateRecreateDetectionFlagsAsync(TordeNia.RecreateDetectionFlag recreateDetectionFlag);
    Task<bool> UpdatePublishNowFlagAsync(TordeNia.PublishNowFlag publishNowFlag);
    Task<bool> UpdatePublishNowFlagsAsync(TordeNia.PublishNowFlag publishNowFlag);
    /// <summary>
    /// ResetAllProductFlagsAsync resets every product, while ResetProductFlagsAsync is limited to
    /// the flag's target.
    /// </summary>
    Task<bool> ResetAllProductFlagsAsync(TordeNia.ResetFlag resetFlag);
    Task<bool> ResetProductFlagsAsync(TordeNia.ResetFlag resetFlag);
}
