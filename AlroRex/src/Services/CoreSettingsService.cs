/*
 * Keeps an in-memory copy of the core settings and product flags that a repository loads, and
 * returns it to callers. It also keeps a revision counter that advances on every reload,
 * successful save or import, and cloud-configuration change. When the repository reports itself as
 * the authoritative store, that counter is seeded from a machine-level registry value and written
 * back to it, so numbering carries on after a restart. Writes go to the repository first; only
 * when they succeed does the service refresh or drop its caches, advance the revision and announce
 * the change through the event aggregator and, if one was supplied, the worker sync hub client.
 * Handlers subscribed in the constructor patch the cached settings when cloud events are
 * published, including the ones this class publishes itself.
 */
using AlroRex.ConfigApi.Client;
using AlroRex.ConfigApi.DTOs;
using AlroRex.Events;
using AlroRex.Factories;
using AlroRex.Repositories.Interfaces;
using AlroRex.Services.Interfaces;
using AlroRex.Settings;
using TallaLin.Interfaces;
using static PelbeFen.Enums;
using CylaTra;
using TordeNia;
using TordeNia.Intune;
using velveren.Logger;
using velveren.Logger.Extensions;
using System;
using System.Collections.Generic;
using System.Globalization;
using System.IO;
using System.Linq;
using System.Threading;
using System.Threading.Tasks;

namespace AlroRex.Services
{
    /// <summary>
    /// The settings and flag caches are plain fields read and replaced without locking; only the
    /// revision counters use Interlocked operations, and only the registry write uses a lock.
    /// </summary>
    public class CoreSettingsService : ICoreSettingsService
    {
        private readonly IEventAggregator _eventAggregator;
        private readonly ICoreSettingsRepository _repository;
        private readonly IRegistry _registry;
        private readonly WorkerSyncHubClient _workerSyncHubClient;
        private readonly VelverenLogger _logger;
        /// <summary>
        /// Null means the next GetCoreSettings call reads from the repository. A successful save
        /// puts the caller's own object here, so GetCoreSettings then returns that same instance.
        /// </summary>
        private CoreSettings _cachedSettings;
        /// <summary>
        /// Null until GetAllProductsFlags loads it. ReloadCoreSettings, successful saves and
        /// imports, and every successful flag update set it back to null.
        /// </summary>
        private List<ProductFlags> _cachedFlags;

        /// <summary>
        /// Read and written only through Interlocked, because plain 64-bit reads and writes are not
        /// atomic in a 32-bit process.
        /// </summary>
        private long _settingsRevision;

        public long SettingsRevision => Interlocked.Read(ref _settingsRevision);

        /// <summary>
        /// The same registry value name is read when the counter is seeded and written when it
        /// advances.
        /// </summary>
        private const string SettingsRevisionRegistryValue = "SettingsRevisionSeed";

        /// <summary>
        /// Copied from the repository once, at construction. When it is false, the registry is
        /// neither read nor written for the revision, so the counter starts at 0 each time the
        /// service starts.
        /// </summary>
        private readonly bool _ownsRevisionPersistence;

        /// <summary>
        /// The highest revision written to the registry so far, guarded by _revisionPersistLock.
        /// For example, if two threads advance the counter to 5 and 6 and 6 is persisted first, the
        /// thread holding 5 returns at the ordering check and does not overwrite the newer value.
        /// </summary>
        private long _persistedRevision;

        /// <summary>
        /// Only ever moves forward. It is seeded with the same registry value as the main counter,
        /// so right after a restart it equals SettingsRevision.
        /// </summary>
        private long _lastUiSaveRevision;

        public long LastUiSaveRevision => Interlocked.Read(ref _lastUiSaveRevision);

        private readonly object _revisionPersistLock = new object();

        /// <summary>
        /// The hub client is optional; every use of it goes through a null-conditional call, so
        /// with null the hub notifications are simply skipped.
        /// </summary>
        public CoreSettingsService(
        ICoreSettingsRepository repository,
        IEventAggregator eventAggregator,
        ILoggerFactory loggerFactory,
        IRegistry registry,
        WorkerSyncHubClient workerSyncHubClient = null)
        {
            _eventAggregator = eventAggregator;
            _repository = repository;
            _registry = registry;
            _workerSyncHubClient = workerSyncHubClient;
            _logger = loggerFactory.CreateInstance(GetType().Name);

            // Must be set before seeding, because SeedSettingsRevisionFromRegistry returns at once
            // when this flag is false.
            _ownsRevisionPersistence = repository.IsAuthoritativeStore;
            SeedSettingsRevisionFromRegistry();

            // If settings are cached, only their cloud part is cleared in place; otherwise a fresh
            // copy is loaded from the repository, which already reflects the clear.
            // ClearCloudConnectionSettings reloads the cache just before publishing this event, so
            // this handler usually finds a non-null cache.
            _eventAggregator.Subscribe<CloudConnectionClearedEvent>(_ =>
            {
                if (_cachedSettings != null)
                {
                    _cachedSettings.ClearCloudConfiguration();
                }
                else
                {
                    _cachedSettings = _repository.GetCoreSettings();
                }
                AdvanceSettingsRevision();
            });

            // UpdateCloudConfig applies its DTO to the cache itself and then publishes this event
            // but does not advance the revision, so for cloud updates the revision advances here.
            _eventAggregator.Subscribe<CloudConfigUpdatedEvent>(e =>
            {
                if (_cachedSettings != null)
                {
                    e.CloudConfig.ApplyTo(_cachedSettings);
                }
                else
                {
                    _cachedSettings = _repository.GetCoreSettings();
                }
                AdvanceSettingsRevision();
            });
        }

        /// <summary>
        /// Loads the settings lazily and returns the same instance on every call until something
        /// replaces it, so callers that mutate the result mutate the cache. A repository failure is
        /// logged and rethrown; the cache stays null, so the next call tries again.
        /// </summary>
        public CoreSettings GetCoreSettings()
        {
            if (_cachedSettings is null)
            {
                try
                {
                    _cachedSettings = _repository.GetCoreSettings();
                }
                catch (Exception ex)
                {
                    _logger.LogException("while getting core settings", ex);
                    throw;
                }
            }

            return _cachedSettings;
        }

        /// <summary>
        /// Replaces the cache unconditionally and drops the flag cache as well, then advances the
        /// revision so holders of an older SettingsRevision can detect the change. If the
        /// repository throws, the assignment does not happen, and the old settings and flags stay
        /// cached.
        /// </summary>
        public CoreSettings ReloadCoreSettings()
        {
            try
            {
                _logger.LogDebug($"Reloading core settings from repository (discarding cached copy).");
                _cachedSettings = _repository.GetCoreSettings();
                _cachedFlags = null;
                AdvanceSettingsRevision();
            }
            catch (Exception ex)
            {
                _logger.LogException("while reloading core settings", ex);
                throw;
            }
            return _cachedSettings;
        }

        /// <summary>
        /// The exact value returned by Increment is handed on rather than read again. Each
        /// concurrent advance therefore persists its own number, and the ordering check inside the
        /// lock keeps the highest one.
        /// </summary>
        private void AdvanceSettingsRevision()
        {
            var revision = Interlocked.Increment(ref _settingsRevision);
            PersistSettingsRevision(revision);
        }

        /// <summary>
        /// A compare-and-swap loop that raises _lastUiSaveRevision to the revision read once on
        /// entry, and never lowers it. For example, with current 7 and previous 5 it stores 7; if
        /// another thread has already stored 8, then 7 &lt;= 8 and it returns unchanged. If the
        /// value changes between the read and the exchange, the exchange fails and the loop reads
        /// it again.
        /// </summary>
        public void RecordUiOriginatedSaveRevision()
        {
            var current = Interlocked.Read(ref _settingsRevision);
            while (true)
            {
                var previous = Interlocked.Read(ref _lastUiSaveRevision);
                if (current <= previous)
                {
                    return;
                }

                if (Interlocked.CompareExchange(ref _lastUiSaveRevision, current, previous) == previous)
                {
                    return;
                }
            }
        }

        /// <summary>
        /// Non-authoritative stores never write the registry; their revision lives in memory only.
        /// </summary>
        private void PersistSettingsRevision(long revision)
        {
            if (!_ownsRevisionPersistence)
            {
                return;
            }

            lock (_revisionPersistLock)
            {
                // Stale or duplicate revisions are dropped here, so the stored value never goes
                // backwards.
                if (revision <= _persistedRevision)
                {
                    return;
                }

                // If the write fails, only a warning is logged and _persistedRevision keeps its
                // old value, so the next, higher revision tries the write again.
                try
                {
                    // Stored with the invariant culture so that the invariant-culture TryParse in
                    // SeedSettingsRevisionFromRegistry can read it back.
                    _registry.SetRegistryValue(
                        SettingsRevisionRegistryValue,
                        revision.ToString(CultureInfo.InvariantCulture),
                        RegistryBaseKey.LocalMachine);
                    _persistedRevision = revision;
                }
                catch (Exception ex)
                {
                    _logger.LogWarning(
                        $"Could not persist the settings revision '{revision}'; it still advanced in memory but will not survive a service restart. {ex.Message}");
                }
            }
        }

        /// <summary>
        /// A missing value defaults to "0". That value, and any non-numeric, zero or negative text,
        /// fails the parse-and-positive test, so the counter stays at 0 and nothing else is
        /// changed.
        /// </summary>
        private void SeedSettingsRevisionFromRegistry()
        {
            if (!_ownsRevisionPersistence)
            {
                return;
            }

            try
            {
                var persisted = _registry.GetRegistryValueOrDefault(
                    SettingsRevisionRegistryValue, "0", RegistryBaseKey.LocalMachine);

                if (long.TryParse(persisted, NumberStyles.Integer, CultureInfo.InvariantCulture, out var value)
                    && value > 0)
                {
                    // All three counters take the same value, so a restarted service reports
                    // LastUiSaveRevision equal to SettingsRevision and continues numbering from
                    // the stored value.
                    Interlocked.Exchange(ref _settingsRevision, value);
                    _persistedRevision = value;
                    Interlocked.Exchange(ref _lastUiSaveRevision, value);
                    _logger.LogDebug(
                        $"Seeded the settings revision from the registry at {value}; it advances from there so an open window's base revision still matches after a service restart (AB#51795).");
                }
            }
            catch (Exception ex)
            {
                _logger.LogDebug(
                    $"Could not read the persisted settings revision; starting the counter at 0. {ex.Message}");
            }
        }

        public IRegistry Registry => _registry;

        /// <summary>
        /// Builds a new object on each call from the cached settings; it throws whenever
        /// GetCoreSettings throws.
        /// </summary>
        public ProxyConfiguration GetProxyConfiguration()
        {
            var coreSettings = GetCoreSettings();
            return new ProxyConfiguration
            {
                ProxyMethod = coreSettings.ProxyMethod,
                ProxyUrl = coreSettings.ProxyUrl,
                ProxyPort = coreSettings.ProxyPort,
                ProxyLogin = coreSettings.ProxyLogin,
                ProxyPassword = coreSettings.ProxyPassword
            };
        }

        /// <summary>
        /// The event and the flag-cache invalidation plus hub push happen only when the repository
        /// reports success. A repository exception is not caught here and reaches the caller. A
        /// null TenantId gives a null EnvironmentId.
        /// </summary>
        public bool ResetAllProductFlags(ResetFlag resetFlag)
        {
            var resetAllProductFlagsStatus = _repository.ResetAllProductFlags(resetFlag);

            if (resetAllProductFlagsStatus)
            {
                _eventAggregator.Publish(new FilterIndexUpdatedEvent { ProductType = resetFlag.ProductType, EnvironmentId = resetFlag.TenantId?.ToString() });
                NotifyFlagsUpdated(resetFlag.ProductType, resetFlag.TenantId);
            }

            return resetAllProductFlagsStatus;
        }

        /// <summary>
        /// Same flow as ResetAllProductFlags, but it calls the repository's single-reset method.
        /// </summary>
        public bool ResetProductFlags(ResetFlag resetFlag)
        {
            var resetProductFlagsStatus = _repository.ResetProductFlags(resetFlag);

            if (resetProductFlagsStatus)
            {
                _eventAggregator.Publish(new FilterIndexUpdatedEvent { ProductType = resetFlag.ProductType, EnvironmentId = resetFlag.TenantId?.ToString() });
                NotifyFlagsUpdated(resetFlag.ProductType, resetFlag.TenantId);
            }

            return resetProductFlagsStatus;
        }

        public List<SelectiveSyncDisplay> GetSelectiveSyncProducts()
        {
            List<SelectiveSyncDisplay> selectiveSyncDisplayProducts = new List<SelectiveSyncDisplay>();

            var settings = GetCoreSettings();
            var intuneTenants = settings.IntuneTenants;
            // Reads through the flag cache, so it may return flags loaded before the last external
            // change unless the cache was invalidated. Only flags with PublishNow set are listed.
            var allProductFlags = GetAllProductsFlags().Where(x => x.PublishNow).ToList();

            foreach (var product in allProductFlags)
            {
                string environment = "";
                switch (product.ProductType)
                {
                    case ProductType.IntuneApp:
                    case ProductType.IntuneCustomApp:
                    case ProductType.IntuneUpdate:
                    case ProductType.IntuneCustomUpdate:
                        // Uses the friendly name of the tenant whose Id matches. No match yields
                        // "" through the ?? fallback, and a matching tenant without
                        // AuthenticationSettings also yields "", because interpolating null
                        // produces an empty string.
                        environment = intuneTenants
                        .Where(x => x.Id == product.TenantId)
                        .Select(x => $"{x.AuthenticationSettings?.FriendlyName}")
                        .FirstOrDefault()
                        ?? "";
                        break;
                    case ProductType.ConfigMgrApp:
                    case ProductType.ConfigMgrCustomApp:
                        // The site id is passed on as stored, even when it is null.
                        environment = settings.SmsSiteId;
                        break;
                    case ProductType.WsusUpdate:
                        environment = $"WSUS";
                        break;
                    // The continue skips the Add below, so only the Intune, ConfigMgr and WSUS
                    // types listed above appear in the result.
                    default:
                        environment = $"{product.ProductType}";
                        continue;
                }

                selectiveSyncDisplayProducts.Add(
                    new SelectiveSyncDisplay(product.ObjectName, product.ProductType, environment));
            }

            return selectiveSyncDisplayProducts;
        }

        /// <summary>
        /// Exceptions from the repository or from FinalizeSave become a failed result carrying the
        /// innermost exception's message, rather than being thrown.
        /// </summary>
        public SettingsSaveResult SaveCoreSettings(CoreSettings coreSettings)
        {
            try
            {
                return FinalizeSave(coreSettings, _repository.SaveCoreSettings(coreSettings));
            }
            catch (Exception e)
            {
                _logger.LogException("while saving core settings", e);
                return SettingsSaveResult.Failed(SettingsSaveFailureKind.Unknown, e.GetBaseException().Message);
            }
        }

        /// <summary>
        /// ConfigureAwait(true) resumes on the captured context, so FinalizeSave, including its
        /// cache update and event publishing, runs back on the caller's context, such as a UI
        /// thread.
        /// </summary>
        public async Task<SettingsSaveResult> SaveCoreSettingsAsync(CoreSettings coreSettings)
        {
            try
            {
                var saved = await _repository.SaveCoreSettingsAsync(coreSettings).ConfigureAwait(true);
                return FinalizeSave(coreSettings, saved);
            }
            catch (Exception e)
            {
                _logger.LogException("while saving core settings", e);
                return SettingsSaveResult.Failed(SettingsSaveFailureKind.Unknown, e.GetBaseException().Message);
            }
        }

        /// <summary>
        /// The order matters: the cache and revision are updated before the event is published, so
        /// CoreSettingsSavedEvent handlers see the new settings and SettingsRevision. Failures in
        /// the marker write or the event publish are logged and do not turn a successful save into
        /// a failure.
        /// </summary>
        private SettingsSaveResult FinalizeSave(CoreSettings coreSettings, SettingsSaveResult saved)
        {
            if (saved)
            {
                // The caller's object becomes the cache, so later edits the caller makes to it
                // show up in GetCoreSettings.
                _cachedSettings = coreSettings;
                _cachedFlags = null;
                AdvanceSettingsRevision();

                try
                {
                    // The "s" format gives local time as yyyy-MM-ddTHH:mm:ss with no offset.
                    _registry.SetRegistryValue(
                        "LastSettingsSavedISO",
                        DateTime.Now.ToString("s", CultureInfo.InvariantCulture),
                        RegistryBaseKey.LocalMachine);
                }
                catch (Exception e)
                {
                    _logger.LogDebug(
                        $"Could not update the LastSettingsSavedISO marker (expected for a de-elevated / remote UI that cannot write the HKLM base key); the settings were still saved successfully. {e.Message}");
                }

                try
                {
                    _eventAggregator.Publish(new CoreSettingsSavedEvent());
                }
                catch (Exception other)
                {
                    _logger.LogException(
                        "while publishing CoreSettingsSavedEvent after saving core settings; the settings were saved successfully",
                        other);
                }
            }

            // A null result from the repository is reported as an Unknown failure.
            return saved ?? SettingsSaveResult.Failed(SettingsSaveFailureKind.Unknown);
        }

        /// <summary>
        /// The disconnecting event goes out before the repository update, and it receives an
        /// otherwise empty DTO that carries only AutoCleared. The return value is the repository's
        /// result, or false if anything throws.
        /// </summary>
        public bool ClearCloudConnectionSettings(bool automatic = false)
        {
            try
            {
                _eventAggregator.Publish(new CloudConnectionDisconnectingEvent());
                return _repository.UpdateCloudConfig(new CloudConfigDto { AutoCleared = automatic });
            }
            catch(Exception ex)
            {
                _logger.LogException("while deleting cloud connection", ex);
                return false;
            }
            finally
            {
                // The finally block runs on both success and failure: it deletes the Database
                // folder under the current directory, with the delete's result ignored, reloads
                // the cache, publishes both cloud events, and notifies the hub. The constructor's
                // handlers for those two events advance the revision.
                _ = FileSystem.DeleteFolder(Path.Combine(FileSystem.GetCurrentDirectory(), "Database"));
                _cachedSettings = _repository.GetCoreSettings();
                _eventAggregator.Publish(new CloudConfigUpdatedEvent());
                _eventAggregator.Publish(new CloudConnectionClearedEvent());
                _workerSyncHubClient?.NotifyCloudConnectionCleared();
            }
        }

        /// <summary>
        /// Returns false when there are no settings or when a cloud connection is still configured.
        /// Otherwise it writes the current, unconfigured cloud config back with AutoCleared reset,
        /// through UpdateCloudConfig, which also updates the cache and publishes the change.
        /// </summary>
        public bool AcknowledgeCloudConnectionCleared()
        {
            var settings = GetCoreSettings();
            if (settings is null)
            {
                return false;
            }

            var current = CloudConfigDto.FromSettings(settings);
            if (current.IsConfigured)
            {
                return false;
            }

            current.AutoCleared = false;
            _logger.LogDebug(
                "The automatic cloud connection removal has been reported to the user; clearing the pending record.");
            return UpdateCloudConfig(current);
        }

        /// <summary>
        /// Reads straight from the repository and bypasses _cachedFlags. Failures are logged and
        /// turned into null.
        /// </summary>
        public ProductFlags GetProductFlags(ProductType target, PackageSource packageSource, Guid? productId, Guid? tenantId = null, Guid? configId = null)
        {
            try
            {
                return _repository.GetProductFlags(target, packageSource, productId, tenantId, configId);
            }
            catch (Exception ex)
            {
                _logger.LogException("while getting product flags", ex);
                return null;
            }
        }

        /// <summary>
        /// Callers receive the cached list itself, so changes they make to it change the cache. On
        /// failure a new empty list is returned but not cached, so the next call queries the
        /// repository again. A null result from the repository is likewise not cached.
        /// </summary>
        public List<ProductFlags> GetAllProductsFlags()
        {
            if (_cachedFlags != null)
            {
                return _cachedFlags;
            }

            try
            {
                _cachedFlags = _repository.GetAllProductsFlags();
                return _cachedFlags;
            }
            catch (Exception ex)
            {
                _logger.LogException("while getting all product flags", ex);
                return new List<ProductFlags>();
            }
        }

        /// <summary>
        /// The early return only avoids a log line when nothing is cached.
        /// </summary>
        public void InvalidateProductFlagsCache()
        {
            if (_cachedFlags == null)
            {
                return;
            }

            _logger.LogDebug("Discarding the cached product flags so the next read reflects the persisted flags.");
            _cachedFlags = null;
        }

        /// <summary>
        /// All three values must be present; text that is null, empty or whitespace counts as
        /// missing.
        /// </summary>
        public bool IsCloudConfigured()
        {
            var settings = GetCoreSettings();

            return !string.IsNullOrWhiteSpace(settings.CustomerId) &&
                   !string.IsNullOrWhiteSpace(settings.PublicKey1) &&
                   !string.IsNullOrWhiteSpace(settings.PublicKey2);
        }

        /// <summary>
        /// Returns true only when at least one URL was added and the repository write succeeded.
        /// The backfill mutates the cached settings in place before the write, so the cached object
        /// keeps the added URLs even if the write fails and false is returned.
        /// </summary>
        public bool EnsureCloudApiBaseUrls()
        {
            try
            {
                if (!IsCloudConfigured())
                {
                    return false;
                }

                var settings = GetCoreSettings();
                var added = settings.BackfillMissingCloudApiBaseUrls();
                if (added.Count == 0)
                {
                    return false;
                }

                _logger.LogInformation(
                    $"Cloud API base URLs missing from settings.xml are being added: {string.Join(", ", added)}.");

                return UpdateCloudConfig(CloudConfigDto.FromSettings(settings));
            }
            catch (Exception ex)
            {
                _logger.LogException("while adding the missing cloud API base URLs to the settings", ex);
                return false;
            }
        }

        /// <summary>
        /// After a successful import the cache is cleared instead of adopting the caller's object,
        /// so the next GetCoreSettings reads what the repository stored. An unsuccessful result is
        /// returned unchanged, and the caches are left untouched.
        /// </summary>
        public SettingsImportResult ImportCoreSettings(CoreSettings coreSettings, bool allowSecretLoss = false)
        {
            try
            {
                var result = _repository.ImportCoreSettings(coreSettings, allowSecretLoss);
                if (result.Success)
                {
                    _cachedSettings = null;
                    _cachedFlags = null;
                    AdvanceSettingsRevision();

                    try
                    {
                        _registry.SetRegistryValue(
                            "LastSettingsSavedISO",
                            DateTime.Now.ToString("s", CultureInfo.InvariantCulture),
                            RegistryBaseKey.LocalMachine);
                    }
                    catch (Exception e)
                    {
                        _logger.LogDebug(
                            $"Could not update the LastSettingsSavedISO marker after import (expected for a de-elevated / remote UI that cannot write the HKLM base key); the settings were still imported successfully. {e.Message}");
                    }

                    try
                    {
                        _eventAggregator.Publish(new CoreSettingsSavedEvent());
                    }
                    catch (Exception other)
                    {
                        _logger.LogException(
                            "while publishing CoreSettingsSavedEvent after importing core settings; the settings were imported successfully",
                            other);
                    }
                }

                return result;
            }
            catch (Exception e)
            {
                _logger.LogException("while importing core settings", e);
                return SettingsImportResult.Failed(SettingsSaveFailureKind.Unknown, e.GetBaseException().Message);
            }
        }

        /// <summary>
        /// The finally block runs even when the repository throws: the cache is patched with the
        /// DTO and CloudConfigUpdatedEvent is published, and only then is the logged exception
        /// rethrown. The hub is notified only when the repository reported success.
        /// </summary>
        public bool UpdateCloudConfig(CloudConfigDto cloudConfigDto)
        {
            var updated = false;
            try
            {
                updated = _repository.UpdateCloudConfig(cloudConfigDto);
                return updated;
            }
            catch (Exception ex)
            {
                _logger.LogException("while updating the cloud configuration", ex);
                throw;
            }
            finally
            {
                if (_cachedSettings != null)
                {
                    cloudConfigDto.ApplyTo(_cachedSettings);
                }
                else
                {
                    _cachedSettings = _repository.GetCoreSettings();
                }

                _eventAggregator.Publish(new CloudConfigUpdatedEvent(cloudConfigDto));

                if (updated)
                {
                    _workerSyncHubClient?.NotifyCloudConnectionUpdated(cloudConfigDto);
                }
            }
        }

        /// <summary>
        /// Every flag update follows the same steps: a repository write, then, only on success, a
        /// FilterIndexUpdatedEvent scoped to the product type and tenant, followed by
        /// NotifyFlagsUpdated. Exceptions are logged and rethrown.
        /// </summary>
        public bool UpdatePauseFlag(PauseFlag pauseFlag)
        {
            try
            {
                var pauseFlagUpdateStatus = _repository.UpdatePauseFlag(pauseFlag);
                if (pauseFlagUpdateStatus)
                {
                    _eventAggregator.Publish(new FilterIndexUpdatedEvent { ProductType = pauseFlag.ProductType, EnvironmentId = pauseFlag.TenantId?.ToString() });
                    NotifyFlagsUpdated(pauseFlag.ProductType, pauseFlag.TenantId);
                }

                return pauseFlagUpdateStatus;
            }
            catch (Exception ex)
            {
                _logger.LogException($"while updating pause flags for productId {pauseFlag.ObjectId}]", ex);
                throw;
            }
        }

        public bool UpdateRecreateDetectionFlag(RecreateDetectionFlag recreateDetectionFlag)
        {
            try
            {
                var recreateDetectionUpdateStatus = _repository.UpdateRecreateDetectionFlag(recreateDetectionFlag);
                if (recreateDetectionUpdateStatus)
                {
                    _eventAggregator.Publish(new FilterIndexUpdatedEvent { ProductType = recreateDetectionFlag.ProductType, EnvironmentId = recreateDetectionFlag.TenantId?.ToString() });
                    NotifyFlagsUpdated(recreateDetectionFlag.ProductType, recreateDetectionFlag.TenantId);
                }

                return recreateDetectionUpdateStatus;
            }
            catch (Exception ex)
            {
                _logger.LogException($"while updating recreate detection flags for productId {recreateDetectionFlag.ObjectId}]", ex);
                throw;
            }
        }

        /// <summary>
        /// The plural variant calls the repository's plural method, which the log text ties to
        /// objects related to ObjectId.
        /// </summary>
        public bool UpdateRecreateDetectionFlags(RecreateDetectionFlag recreateDetectionFlag)
        {
            try
            {
                var recreateDetectionUpdateStatus = _repository.UpdateRecreateDetectionFlags(recreateDetectionFlag);
                if (recreateDetectionUpdateStatus)
                {
                    _eventAggregator.Publish(new FilterIndexUpdatedEvent { ProductType = recreateDetectionFlag.ProductType, EnvironmentId = recreateDetectionFlag.TenantId?.ToString() });
                    NotifyFlagsUpdated(recreateDetectionFlag.ProductType, recreateDetectionFlag.TenantId);
                }

                return recreateDetectionUpdateStatus;
            }
            catch (Exception ex)
            {
                _logger.LogException($"while updating recreate detection flags for objects related to {recreateDetectionFlag.ObjectId}]", ex);
                throw;
            }
        }

        /// <summary>
        /// Same flow as UpdatePauseFlag, using the repository's single republish update.
        /// </summary>
        public bool UpdateRepublishFlag(RepublishFlag republishFlag)
        {
            try
            {
                var republishFlagUpdateStatus = _repository.UpdateRepublishFlag(republishFlag);
                if (republishFlagUpdateStatus)
                {
                    _eventAggregator.Publish(new FilterIndexUpdatedEvent { ProductType = republishFlag.ProductType, EnvironmentId = republishFlag.TenantId?.ToString() });
                    NotifyFlagsUpdated(republishFlag.ProductType, republishFlag.TenantId);
                }

                return republishFlagUpdateStatus;
            }
            catch (Exception ex)
            {
                _logger.LogException($"while updating republish flags for productId {republishFlag.ObjectId}]", ex);
                throw;
            }
        }

        /// <summary>
        /// Plural counterpart of UpdateRepublishFlag.
        /// </summary>
        public bool UpdateRepublishFlags(RepublishFlag republishFlag)
        {
            try
            {
                var republishFlagUpdateStatus = _repository.UpdateRepublishFlags(republishFlag);
                if (republishFlagUpdateStatus)
                {
                    _eventAggregator.Publish(new FilterIndexUpdatedEvent { ProductType = republishFlag.ProductType, EnvironmentId = republishFlag.TenantId?.ToString() });
                    NotifyFlagsUpdated(republishFlag.ProductType, republishFlag.TenantId);
                }

                return republishFlagUpdateStatus;
            }
            catch (Exception ex)
            {
                _logger.LogException($"while updating republish flags for objects related to {republishFlag.ObjectId}]", ex);
                throw;
            }
        }

        /// <summary>
        /// Same flow as UpdatePauseFlag, for the publish-now flag that GetSelectiveSyncProducts
        /// filters on.
        /// </summary>
        public bool UpdatePublishNowFlag(PublishNowFlag publishNowFlag)
        {
            try
            {
                var publishNowUpdateStatus = _repository.UpdatePublishNowFlag(publishNowFlag);
                if (publishNowUpdateStatus)
                {
                    _eventAggregator.Publish(new FilterIndexUpdatedEvent { ProductType = publishNowFlag.ProductType, EnvironmentId = publishNowFlag.TenantId?.ToString() });
                    NotifyFlagsUpdated(publishNowFlag.ProductType, publishNowFlag.TenantId);
                }

                return publishNowUpdateStatus;
            }
            catch (Exception ex)
            {
                _logger.LogException($"while updating publish now flags for productId {publishNowFlag.ObjectId}]", ex);
                throw;
            }
        }

        /// <summary>
        /// Plural counterpart of UpdatePublishNowFlag.
        /// </summary>
        public bool UpdatePublishNowFlags(PublishNowFlag publishNowFlag)
        {
            try
            {
                var publishNowUpdateStatus = _repository.UpdatePublishNowFlags(publishNowFlag);
                if (publishNowUpdateStatus)
                {
                    _eventAggregator.Publish(new FilterIndexUpdatedEvent { ProductType = publishNowFlag.ProductType, EnvironmentId = publishNowFlag.TenantId?.ToString() });
                    NotifyFlagsUpdated(publishNowFlag.ProductType, publishNowFlag.TenantId);
                }

                return publishNowUpdateStatus;
            }
            catch (Exception ex)
            {
                _logger.LogException($"while updating publish now flags for objects related to {publishNowFlag.ObjectId}]", ex);
                throw;
            }
        }

        /// <summary>
        /// The cache is invalidated first, so the next flag read after a successful update goes to
        /// the repository. A failure in the hub push is logged and swallowed, so the caller still
        /// sees the update as successful.
        /// </summary>
        private void NotifyFlagsUpdated(ProductType productType, System.Guid? tenantId)
        {
            InvalidateProductFlagsCache();

            try
            {
                _workerSyncHubClient?.NotifyFlagsUpdated(new FlagsUpdated
                {
                    ProductType = productType,
                    TenantId = tenantId
                });
            }
            catch (Exception ex)
            {
                _logger.LogException("while pushing FlagsUpdated SignalR notification", ex);
            }
        }
    }
}
