using AlroRex.ConfigApi.Client.Interfaces;
using AlroRex.ConfigApi.DTOs;
using AlroRex.Factories;
using AlroRex.Settings;
using Newtonsoft.Json;
using System;
using System.Collections.Generic;
using System.Net.Http;
using System.Threading.Tasks;
using TallaLin.Interfaces;
using TordeNia;
using velveren.Logger.Extensions;
using static PelbeFen.Enums;

namespace AlroRex.ConfigApi.Client
{
    /// <summary>
    /// The settings programs' access to the service's settings (CoreSettingsController at
    /// api/coresettings). A save or import that the service refuses, or that can't reach it,
    /// comes back as a failed result rather than an exception.
    /// </summary>
    public class SettingsConfigApiClient : BaseApiClient, ISettingsConfigApiClient
    {
        private sealed class ImportAnswer
        {
            public bool RequiresSecretLossConfirmation { get; set; }
            public int DroppedSecretCount { get; set; }
            public List<string> Warnings { get; set; }
        }

        public SettingsConfigApiClient(HttpClient httpClient, IRegistry registry, ILoggerFactory loggerFactory)
            : base(httpClient, "api/coresettings", registry, loggerFactory)
        {
        }

        public Task<bool> IsServiceRunningAsync()
        {
            return ExecuteRequestForSuccess((uri, ct) => _httpClient.GetAsync(uri, ct), "api/heartbeat", "checking that the service is running");
        }

        public Task<CoreSettings> GetCoreSettingsAsync()
        {
            return ExecuteRequest<CoreSettings>(_httpClient.GetAsync, _baseRoute);
        }

        public async Task<SettingsSaveResult> SaveCoreSettingsAsync(CoreSettings coreSettings)
        {
            try
            {
                return await ExecuteRequestWithResponse(
                    (uri, ct) => _httpClient.PostAsync(uri, JsonContent(coreSettings), ct),
                    async (response, ct) =>
                    {
                        var body = await ReadContentSafelyAsync(response).ConfigureAwait(false);
                        return response.IsSuccessStatusCode
                            ? SettingsSaveResult.Succeeded(JsonConvert.DeserializeObject<List<string>>(body))
                            : SettingsSaveResult.FromStatusCode((int)response.StatusCode, body);
                    },
                    _baseRoute).ConfigureAwait(false);
            }
            catch (HttpRequestException ex)
            {
                _logger?.LogException("while saving the settings", ex);
                return SettingsSaveResult.Failed(SettingsSaveFailureKind.ServiceUnreachable, ex.Message);
            }
        }

        public async Task<SettingsImportResult> ImportCoreSettingsAsync(CoreSettings coreSettings, bool allowSecretLoss = false)
        {
            try
            {
                return await ExecuteRequestWithResponse(
                    (uri, ct) => _httpClient.PostAsync(uri, JsonContent(coreSettings), ct),
                    async (response, ct) =>
                    {
                        var body = await ReadContentSafelyAsync(response).ConfigureAwait(false);
                        if (!response.IsSuccessStatusCode)
                        {
                            return SettingsImportResult.FromStatusCode((int)response.StatusCode, body);
                        }
                        var answer = JsonConvert.DeserializeObject<ImportAnswer>(body);
                        return answer.RequiresSecretLossConfirmation
                            ? SettingsImportResult.NeedsSecretLossConfirmation(answer.DroppedSecretCount)
                            : SettingsImportResult.Succeeded(answer.Warnings, answer.DroppedSecretCount);
                    },
                    $"{_baseRoute}/import?allowSecretLoss={allowSecretLoss}").ConfigureAwait(false);
            }
            catch (HttpRequestException ex)
            {
                _logger?.LogException("while importing settings", ex);
                return SettingsImportResult.Failed(SettingsSaveFailureKind.ServiceUnreachable, ex.Message);
            }
        }

        public Task<WebhookTestResultDto> TestWebhookAsync(WebhookTestRequestDto request) =>
            ExecuteRequest<WebhookTestResultDto>((uri, ct) => _httpClient.PostAsync(uri, JsonContent(request), ct), $"{_baseRoute}/testwebhook");

        public Task<EmailTestResultDto> TestEmailAsync(EmailTestRequestDto request) =>
            ExecuteRequest<EmailTestResultDto>((uri, ct) => _httpClient.PostAsync(uri, JsonContent(request), ct), $"{_baseRoute}/testemail");

        public Task<OAuthPermissionTestResultDto> TestOAuthPermissionAsync(EmailTestRequestDto request) =>
            ExecuteRequest<OAuthPermissionTestResultDto>((uri, ct) => _httpClient.PostAsync(uri, JsonContent(request), ct), $"{_baseRoute}/testoauthpermission");

        public Task<bool> SaveNotificationLocalizationAsync(string localizationXml, string tenantId = null) =>
            ExecuteRequestForSuccess((uri, ct) => _httpClient.PostAsync(uri, JsonContent(localizationXml), ct),
                $"{_baseRoute}/notificationlocalization?tenantId={Uri.EscapeDataString(tenantId ?? string.Empty)}", "saving the notification localization");

        public Task<bool> PrepareNotificationPreviewAsync(NotificationPreviewRequestDto request) =>
            ExecuteRequestForSuccess((uri, ct) => _httpClient.PostAsync(uri, JsonContent(request), ct), $"{_baseRoute}/notificationpreview", "preparing the notification preview");

        public Task<bool> UpdateCloudConfigAsync(CloudConfigDto cloudConfigDto) =>
            ExecuteRequest<bool>((uri, ct) => _httpClient.PutAsync(uri, JsonContent(cloudConfigDto), ct), $"{_baseRoute}/cloudconfig");

        public Task<ProductFlags> GetProductFlags(ProductType target, PackageSource packageSource, Guid? productId, Guid? tenantId = null, Guid? configId = null) =>
            ExecuteRequest<ProductFlags>(_httpClient.GetAsync,
                $"{_baseRoute}/productflags?target={target}&packageSource={packageSource}&productId={productId}&tenantId={tenantId}&configId={configId}");

        public Task<List<ProductFlags>> GetAllProductsFlags() => ExecuteRequest<List<ProductFlags>>(_httpClient.GetAsync, $"{_baseRoute}/productflags/all");

        public Task<bool> UpdatePauseFlagAsync(PauseFlag pauseFlag) => PutFlag(pauseFlag, "pause");

        public Task<bool> UpdateRepublishFlagAsync(RepublishFlag republishFlag) => PutFlag(republishFlag, "republish");

        public Task<bool> UpdateRepublishFlagsAsync(RepublishFlag republishFlag) => PutFlag(republishFlag, "republish/all");

        public Task<bool> UpdateRecreateDetectionFlagAsync(RecreateDetectionFlag recreateDetectionFlag) => PutFlag(recreateDetectionFlag, "recreatedetection");

        public Task<bool> UpdateRecreateDetectionFlagsAsync(RecreateDetectionFlag recreateDetectionFlag) => PutFlag(recreateDetectionFlag, "recreatedetection/all");

        public Task<bool> UpdatePublishNowFlagAsync(PublishNowFlag publishNowFlag) => PutFlag(publishNowFlag, "publishnow");

        public Task<bool> UpdatePublishNowFlagsAsync(PublishNowFlag publishNowFlag) => PutFlag(publishNowFlag, "publishnow/all");

        public Task<bool> ResetAllProductFlagsAsync(ResetFlag resetFlag) => PutFlag(resetFlag, "reset/all");

        public Task<bool> ResetProductFlagsAsync(ResetFlag resetFlag) => PutFlag(resetFlag, "reset");

        private Task<bool> PutFlag(object flag, string route) =>
            ExecuteRequest<bool>((uri, ct) => _httpClient.PutAsync(uri, JsonContent(flag), ct), $"{_baseRoute}/productflags/{route}");

        private static StringContent JsonContent(object value) =>
            new StringContent(JsonConvert.SerializeObject(value), System.Text.Encoding.UTF8, "application/json");
    }
}
