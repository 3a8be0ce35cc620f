using TallaLin.Interfaces;
using AlroRex.ConfigApi.DTOs;
using AlroRex.Settings;
using TordeNia;
using TordeNia.Wsus;
using PelbeFen;
using System;
using System.Collections.Generic;
using System.Threading.Tasks;
using static PelbeFen.Enums;

namespace AlroRex.Services.Interfaces
{
    public interface ICoreSettingsService
    {
        /// <summary>
        /// Clears only the singleton Cloud, Account, and Authentication records.
        /// Product profiles remain intact so endpoint certificate recovery can re-register in place.
        /// When <paramref name="automatic"/> is true (fatal-unauthorized disconnect), the three-strike
        /// proactive-reconnect counter is NOT reset — it is the retry guardrail and only an operator-initiated
        /// clear may reset it.
        /// </summary>
        bool ClearCloudConnectionSettings(bool automatic = false);

        /// <summary>Clears the cloud-migration "connection cleared" pending flag once the new endpoint has been
        /// told directly (so the completion modal does not reopen on the following load) AND its live session is
        /// proven — the core has reconnected (<see cref="VelverenCloudClientService.IsConnected"/>). Testing
        /// <c>HasCloudSettings</c> alone was wrong: it is still true after a migration's disconnect, so it would
        /// clear the flag the instant credentials were restored, before any reconnect. Returns whether it was set.</summary>
        bool AcknowledgeCloudConnectionCleared();

        /// <summary>
        /// Loads the settings.
        /// </summary>
        CoreSettings GetCoreSettings();

        /// <summary>
        /// Reloads the core settings.
        /// </summary>
        CoreSettings ReloadCoreSettings();

        /// <summary>
        /// Monotonic in-process counter incremented on every successful <see cref="SaveCoreSettings"/>
        /// call that took the <see cref="CoreSettings"/> envelope route. Fast-cycle producers
        /// (e.g. <c>DownloadTelemetryService</c>) sample this between renders and skip their JSON-file
        /// parse when it has not advanced — avoiding overwriting in-memory state under a continuous
        /// envelope save load during test publishes.
        /// </summary>
        long SettingsRevision { get; }

        /// <summary>
        /// Monotonic counter of saves performed by the UI process. Advanced
        /// by <see cref="RecordUiOriginatedSaveRevision"/> immediately before each UI
        /// Save / Upload Config action dispatches its envelope. Used by the
        /// <c>DownloadTelemetryService</c> guard so transient causes of
        /// <see cref="SettingsRevision"/> advancement (cloud heartbeat in-memory bumps,
        /// service-side Export/Import writes) do not falsely classify ordinary
        /// background service activity as a "UI save" and trigger the periodic file
        /// re-read that clobbers fresh in-memory edits with stale on-disk state.
        /// </summary>
        long LastUiSaveRevision { get; }

        /// <summary>
        /// Marks "this is a UI-originated save" by bumping
        /// <see cref="LastUiSaveRevision"/>. The UI invokes this immediately before
        /// dispatching an envelope save. Core code paths (heartbeat,
        /// <c>WriteFullFileSnapshot</c>, Export/Import) must NOT call this — they
        /// continue to advance <see cref="SettingsRevision"/> via the export/import
        /// barrier helpers and that unchanged signal still drives in-memory
        /// reconciliation and UI refresh on an active-product switch.
        /// </summary>
        void RecordUiOriginatedSaveRevision();

        /// <summary>
        /// Gets the active proxy configuration from the singleton record.
        /// Returns a default "None" configuration if no record exists yet.
        /// </summary>
        ProxyConfiguration GetProxyConfiguration();

        /// <summary>
        /// Resolves the per-product flags for the given product target + sync mode.
        /// The authoritative partition key is the row's <c>packageSourceType</c>; the
        /// request's ProductType is a fallback for callers that don't have the source
        /// type on hand. Pass either <paramref name="productId"/> (PackageSource.API,
        /// catalog) or <paramref name="tenantId"/> (PackageSource.CustomPackage,
        /// UPTIM tenant). For CustomPackage rows with a known tenant, also
        /// pass <paramref name="configId"/> so the lookup matches the per-version row
        /// rather than a sibling version that happens to share the tenantId:
        /// pass <see langword="null"/> to target the config-less primary
        /// row, and omit both extras for single-row CustomPackage contexts (Update
        /// Org, WSUS).
        /// </summary>
        ProductFlags GetProductFlags(ProductType target, PackageSource packageSource, Guid? productId, Guid? tenantId = null, Guid? configId = null);

        /// <summary>
        /// Returns a snapshot of <b>every</b> product profile stored locally.
        /// Fast-cycle callers (such as the telemetry upload ticker) should use this
        /// to produce one entry per product without triggering a full
        /// <see cref="CoreSettings"/> reload from disk on every tick.
        /// </summary>
        List<ProductFlags> GetAllProductsFlags();

        /// <summary>
        /// Discards the cached product flags so the next lookup reads them again.
        /// </summary>
        void InvalidateProductFlagsCache();

        /// <summary>
        /// Computes the list of products that are flagged for selective sync
        /// </summary>
        List<SelectiveSyncDisplay> GetSelectiveSyncProducts();

        /// <summary>
        /// Determines if the cloud service has been configured so a connection to the server can be attempted
        /// </summary>
        bool IsCloudConfigured();

        /// <summary>
        /// Heals missing/placeholder cloud API base URLs in the persisted envelope by deriving them from
        /// every available source (catalog configuration appsettings → the configured container URL →
        /// deployment appsettings). Each endpoint is derived independently so a partially populated file
        /// is repaired. Persists and refreshes the in-memory cache, and returns true when any URL changed.
        /// </summary>
        bool EnsureCloudApiBaseUrls();

        /// <summary>
        /// Updates the pause flags for a product.  No property change notifications are being triggered.
        /// </summary>
        bool UpdatePauseFlag(PauseFlag pauseFlag);

        /// <summary>
        /// Updates the 'PublishNow' flag and returns the success of the operation.
        /// </summary>
        bool UpdatePublishNowFlag(PublishNowFlag publishNowFlag);

        /// <summary>
        /// Updates the 'PublishNow' flag across multiple products/tenants in a single
        /// load-set-save cycle. Returns true when the in-memory snapshot+save succeeds;
        /// the per-call disk write is fire-and-forget.
        /// </summary>
        bool UpdatePublishNowFlags(PublishNowFlag publishNowFlag);

        /// <summary>
        /// Updates the 'Republish' flag and returns the success of the operation.
        /// </summary>
        bool UpdateRepublishFlag(RepublishFlag republishFlag);

        /// <summary>
        /// Updates the 'Republish' flag across multiple products/tenants in a single
        /// load-set-save cycle.
        /// </summary>
        bool UpdateRepublishFlags(RepublishFlag republishFlag);

        /// <summary>
        /// Updates the 'RecreateDetection' flag and returns the success of the operation.
        /// </summary>
        bool UpdateRecreateDetectionFlag(RecreateDetectionFlag recreateDetectionFlag);

        /// <summary>
        /// Updates the 'RecreateDetection' flag across multiple products/tenants in a
        /// single load-set-save cycle.
        /// </summary>
        bool UpdateRecreateDetectionFlags(RecreateDetectionFlag recreateDetectionFlag);

        /// <summary>
        /// Resets product related flags
        /// </summary>
        bool ResetAllProductFlags(ResetFlag resetFlag);

        /// <summary>
        /// Resets product related flags, filtered by target.
        /// Pass <see cref="ResetFlag.TargetWsus"/> to reset only the WSUS target without
        /// affecting ConfigMgr, or vice versa.  The full <see cref="ResetFlag.Reset"/>
        /// constant and any combination of target bits that covers all registered targets
        /// produce the same behaviour as <see cref="ResetAllProductFlags"/>.
        /// </summary>
        bool ResetProductFlags(ResetFlag resetFlag);

        /// <summary>
        /// Saves the settings.
        /// </summary>
        SettingsSaveResult SaveCoreSettings(CoreSettings coreSettings);

        /// <summary>
        /// Asynchronously saves the settings.
        /// </summary>
        Task<SettingsSaveResult> SaveCoreSettingsAsync(CoreSettings coreSettings);

        /// <summary>
        /// Imports core settings. Unlike ordinary saves, this may install a foreign
        /// Cloud ClientId (and may replace AccountId / Credential together with it).
        /// The earlier safeguard already survived the handled case where a user kept
        /// the Cloud binding. This service-level consent is the separate "secret
        /// replacement" case: a caller must
        /// both enable it and name the identifiers it expects to lose (reported
        /// downstream), via <see cref="AlroRex.Settings.SettingsImportResult.TenantBindingLost"/>.
        /// The endpoint's own credential metadata is NEVER auto-cleared by a settings
        /// import (the file's <c>IsPending</c> shapes mean the opposite of the
        /// storage-record meaning the clear path requires) — only an endpoint that
        /// observes the loss itself may force it.
        /// </summary>
        SettingsImportResult ImportCoreSettings(CoreSettings coreSettings, bool allowSecretLoss = false);

        /// <summary>
        /// Updates the cloud configuration and returns the success of the operation.
        /// </summary>
        bool UpdateCloudConfig(CloudConfigDto cloudConfigDto);

        /// <summary>
        /// The Windows registry provider that <see cref="CoreSettingsService"/>
        /// uses to save <see cref="AlroRex.Settings.UiDisplaySettings"/> and
        /// <see cref="AlroRex.Settings.ServiceDisplaySettings"/>. Exposed so the
        /// Settings page's dirty-detection snapshot can read back the last-committed values
        /// without bypassing the service layer.
        /// </summary>
        IRegistry Registry { get; }
    }
}
