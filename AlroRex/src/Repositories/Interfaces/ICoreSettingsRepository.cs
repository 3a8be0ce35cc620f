/*
 * Declares the store for core settings and per-product flags. It reads settings, saves them
 * synchronously or asynchronously, and imports them. It fetches flags for one product or all of
 * them, and it updates or resets flags for pause, republish, detection recreation and publish-now.
 * Every update returns a bool, while saves and imports return result objects.
 */
using AlroRex.ConfigApi.DTOs;
using AlroRex.Settings;
using static PelbeFen.Enums;
using TordeNia;
using System;
using System.Collections.Generic;
using System.Threading.Tasks;

namespace AlroRex.Repositories.Interfaces
{
    public interface ICoreSettingsRepository
    {
        bool IsAuthoritativeStore { get; }

        CoreSettings GetCoreSettings();

        /// <summary>
        /// A flag lookup needs the target, the source and a product id; the tenant and config ids
        /// default to null when omitted.
        /// </summary>
        ProductFlags GetProductFlags(ProductType target, PackageSource packageSource, Guid? productId, Guid? tenantId = null, Guid? configId = null);

        List<ProductFlags> GetAllProductsFlags();

        bool ResetAllProductFlags(ResetFlag resetFlag);

        bool ResetProductFlags(ResetFlag resetFlag);

        SettingsSaveResult SaveCoreSettings(CoreSettings coreSettings);

        Task<SettingsSaveResult> SaveCoreSettingsAsync(CoreSettings coreSettings);

        SettingsImportResult ImportCoreSettings(CoreSettings coreSettings, bool allowSecretLoss = false);

        bool UpdateCloudConfig(CloudConfigDto cloudConfigDto);

        bool UpdatePauseFlag(PauseFlag pauseFlag);

        /// <summary>
        /// Republish, recreate-detection and publish-now flags each have a singular and a plural
        /// update method taking the same single flag argument, while pause has only the singular
        /// form.
        /// </summary>
        bool UpdateRepublishFlag(RepublishFlag republishFlag);

        bool UpdateRepublishFlags(RepublishFlag republishFlag);

        bool UpdateRecreateDetectionFlag(RecreateDetectionFlag recreateDetectionFlag);

        bool UpdateRecreateDetectionFlags(RecreateDetectionFlag recreateDetectionFlag);

        bool UpdatePublishNowFlag(PublishNowFlag publishNowFlag);

        bool UpdatePublishNowFlags(PublishNowFlag publishNowFlag);
    }
}
