using System;
using System.Collections.Generic;
using System.Threading.Tasks;
using AlroRex.ConfigApi.Client.Interfaces;
using AlroRex.ConfigApi.DTOs;
using AlroRex.Repositories.Interfaces;
using AlroRex.Settings;
using TordeNia;
using static PelbeFen.Enums;

namespace AlroRex.Repositories
{
    /// <summary>
    /// Core settings read and written through the service's settings API, used while the service
    /// answers its heartbeat. The service's own file store stays the authoritative one.
    /// </summary>
    public class ApiCoreSettingsRepository : ICoreSettingsRepository
    {
        private readonly ISettingsConfigApiClient _apiClient;

        public ApiCoreSettingsRepository(ISettingsConfigApiClient apiClient)
        {
            _apiClient = apiClient ?? throw new ArgumentNullException(nameof(apiClient));
        }

        public bool IsAuthoritativeStore => false;

        public CoreSettings GetCoreSettings() => _apiClient.GetCoreSettingsAsync().GetAwaiter().GetResult();

        public ProductFlags GetProductFlags(ProductType target, PackageSource packageSource, Guid? productId, Guid? tenantId = null, Guid? configId = null)
            => _apiClient.GetProductFlags(target, packageSource, productId, tenantId, configId).GetAwaiter().GetResult();

        public List<ProductFlags> GetAllProductsFlags() => _apiClient.GetAllProductsFlags().GetAwaiter().GetResult();

        public bool ResetAllProductFlags(ResetFlag resetFlag) => _apiClient.ResetAllProductFlagsAsync(resetFlag).GetAwaiter().GetResult();

        public bool ResetProductFlags(ResetFlag resetFlag) => _apiClient.ResetProductFlagsAsync(resetFlag).GetAwaiter().GetResult();

        public SettingsSaveResult SaveCoreSettings(CoreSettings coreSettings) => _apiClient.SaveCoreSettingsAsync(coreSettings).GetAwaiter().GetResult();

        public Task<SettingsSaveResult> SaveCoreSettingsAsync(CoreSettings coreSettings) => _apiClient.SaveCoreSettingsAsync(coreSettings);

        public SettingsImportResult ImportCoreSettings(CoreSettings coreSettings, bool allowSecretLoss = false)
            => _apiClient.ImportCoreSettingsAsync(coreSettings, allowSecretLoss).GetAwaiter().GetResult();

        public bool UpdateCloudConfig(CloudConfigDto cloudConfigDto) => _apiClient.UpdateCloudConfigAsync(cloudConfigDto).GetAwaiter().GetResult();

        public bool UpdatePauseFlag(PauseFlag pauseFlag) => _apiClient.UpdatePauseFlagAsync(pauseFlag).GetAwaiter().GetResult();

        public bool UpdateRepublishFlag(RepublishFlag republishFlag) => _apiClient.UpdateRepublishFlagAsync(republishFlag).GetAwaiter().GetResult();

        public bool UpdateRepublishFlags(RepublishFlag republishFlag) => _apiClient.UpdateRepublishFlagsAsync(republishFlag).GetAwaiter().GetResult();

        public bool UpdateRecreateDetectionFlag(RecreateDetectionFlag recreateDetectionFlag)
            => _apiClient.UpdateRecreateDetectionFlagAsync(recreateDetectionFlag).GetAwaiter().GetResult();

        public bool UpdateRecreateDetectionFlags(RecreateDetectionFlag recreateDetectionFlag)
            => _apiClient.UpdateRecreateDetectionFlagsAsync(recreateDetectionFlag).GetAwaiter().GetResult();

        public bool UpdatePublishNowFlag(PublishNowFlag publishNowFlag) => _apiClient.UpdatePublishNowFlagAsync(publishNowFlag).GetAwaiter().GetResult();

        public bool UpdatePublishNowFlags(PublishNowFlag publishNowFlag) => _apiClient.UpdatePublishNowFlagsAsync(publishNowFlag).GetAwaiter().GetResult();
    }
}
