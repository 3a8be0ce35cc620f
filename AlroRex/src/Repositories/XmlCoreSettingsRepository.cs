/*
 * Stores CoreSettings in a file at a fixed path and serializes access through a reader/writer lock
 * provider: reads take the read lock, and writes, flag updates and resets take the write lock.
 * Reads build a new CoreSettings from the file each time, with explicit keys when all three are
 * set and a registry-backed crypto provider otherwise. A save reads the current file as a
 * baseline, validates any content roots that changed, writes under the write lock with a crypto
 * provider attached only for that write, and then creates configured folders. Most failures are
 * logged and returned as false or a failed result rather than thrown.
 */
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Threading.Tasks;
using Newtonsoft.Json;
using velveren.Logger;
using velveren.Logger.Extensions;
using AlroRex.ConfigApi.DTOs;
using AlroRex.Crypto;
using AlroRex.Factories;
using AlroRex.Repositories.Interfaces;
using AlroRex.Services;
using AlroRex.Settings;
using TallaLin.Implementations;
using static PelbeFen.Enums;
using CylaTra;
using TordeNia;
using TordeNia.Interfaces;

namespace AlroRex.Repositories;

/// <summary>
/// The primary constructor takes the lock provider that every member uses; the logger is optional,
/// so each log call is null-conditional.
/// </summary>
public class XmlCoreSettingsRepository(
    ReaderWriterLockSlimProvider<CoreSettings> settingsLockSlimProvider,
    ILoggerFactory? loggerFactory = null) : ICoreSettingsRepository
{
    /// <summary>
    /// Defaults to the standard settings filename in the current directory; the path-only
    /// constructor overwrites it.
    /// </summary>
    private readonly string _settingsPath = Path.Combine(FileSystem.GetCurrentDirectory(), CoreSettings.DefaultSettingsFilename);

    private readonly ReaderWriterLockSlimProvider<CoreSettings> _settingsLockSlimProvider = settingsLockSlimProvider;
    private readonly VelverenLogger? _logger = loggerFactory?.CreateInstance(nameof(XmlCoreSettingsRepository));
    private readonly string? _configMgrContentPath;
    private readonly string? _intuneCodeSigningThumbprint;
    /// <summary>
    /// The private, salt and IV keys choose the crypto path: if any one is null or empty, reads and
    /// saves use the registry-backed provider instead.
    /// </summary>
    private readonly string? _ivKey;
    private readonly string? _licenseKey;
    private readonly string? _privateKey;
    private readonly string? _saltKey;
    private readonly string? _smsProviderName;
    /// <summary>
    /// This store always reports itself as authoritative.
    /// </summary>
    public bool IsAuthoritativeStore => true;

    /// <summary>
    /// Creates a new lock provider of its own, so an instance built this way shares no lock with
    /// other instances, even for the same path.
    /// </summary>
    public XmlCoreSettingsRepository(string settingsPath) : this(new ReaderWriterLockSlimProvider<CoreSettings>(null, 60000))
    {
        _settingsPath = settingsPath;
    }

    /// <summary>
    /// Chains to the path constructor, so it also gets its own lock. The optional values are used
    /// only when all three keys are non-empty.
    /// </summary>
    public XmlCoreSettingsRepository(string settingsPath, string privateKey, string saltKey, string ivKey, string? intuneCodeSigningThumbprint = null, string? smsProviderName = null, string? configMgrContentPath = null, string? licenseKey = null) : this(settingsPath)
    {
        _licenseKey = licenseKey;
        _privateKey = privateKey;
        _saltKey = saltKey;
        _ivKey = ivKey;
        _intuneCodeSigningThumbprint = intuneCodeSigningThumbprint;
        _smsProviderName = smsProviderName;
        _configMgrContentPath = configMgrContentPath;
    }

    /// <summary>
    /// Returns a newly built object on every call, so changes a caller makes to it reach the file
    /// only through SaveCoreSettings.
    /// </summary>
    public CoreSettings? GetCoreSettings()
    {
        using (_settingsLockSlimProvider.EnterReadLock("GetCoreSettings"))
        {
            // If any key is missing, the thumbprint, provider name, content path and license key
            // are ignored as well.
            if (string.IsNullOrEmpty(_privateKey) || string.IsNullOrEmpty(_saltKey) || string.IsNullOrEmpty(_ivKey))
            {
                ISettingsCryptoProvider cryptoProvider = new VelverenCrypto(new VelverenServiceRegistry(), _logger);

                return new CoreSettings(_settingsPath, cryptoProvider, false);
            }
            else
                return new CoreSettings(_settingsPath, _privateKey, _saltKey, _ivKey, _intuneCodeSigningThumbprint, _smsProviderName, _configMgrContentPath, _licenseKey);
        }
    }

    public ProductFlags? GetProductFlags(ProductType target, PackageSource packageSource, Guid? productId, Guid? tenantId = null, Guid? configId = null)
    {
        using (_settingsLockSlimProvider.EnterReadLock("GetProductFlags"))
            return CoreSettings.GetProductFlags(_settingsPath, target, packageSource, productId, tenantId, configId);
    }

    public List<ProductFlags> GetAllProductsFlags()
    {
        using (_settingsLockSlimProvider.EnterReadLock("GetAllProductsFlags"))
            return CoreSettings.GetAllProductsFlags(_settingsPath);
    }

    /// <summary>
    /// The targeted reset requires an ObjectId; the all-products reset does not check one.
    /// </summary>
    public bool ResetProductFlags(ResetFlag resetFlag) => ResetFlags(resetFlag);
    public bool ResetAllProductFlags(ResetFlag resetFlag) => ResetAllFlags(resetFlag);

    /// <summary>
    /// Validation failures return ValidationFailed with 400. Any other exception from validation,
    /// writing or folder provisioning becomes PersistFailed, with the file path appended to the
    /// message.
    /// </summary>
    public SettingsSaveResult SaveCoreSettings(CoreSettings coreSettings)
    {
        try
        {
            // Captured before anything is written. On a first save there is no baseline, so root
            // validation is skipped.
            bool settingsFileExistedBeforeSave = File.Exists(_settingsPath);
            CoreSettings? previousCoreSettings = null;
            bool previousCoreSettingsReadFailed = false;
            try
            {
                // GetCoreSettings takes and releases the read lock before the write lock below is
                // entered. The baseline read and the write are separate lock sections, so another
                // writer can run in between.
                previousCoreSettings = GetCoreSettings();
            }
            catch (Exception readException)
            {
                previousCoreSettingsReadFailed = true;
                _logger?.LogDebug("Could not read the previous settings before save: " + readException.Message);
            }
            // An existing file that cannot be read gives no baseline, so both roots are validated
            // as if changed. For example, file present and read throws gives true; file absent
            // gives false, and validation is skipped entirely.
            bool treatContentRootsAsChanged = settingsFileExistedBeforeSave && previousCoreSettingsReadFailed;

            if (settingsFileExistedBeforeSave)
            {
                // A non-null result means a root failed validation, and the file is left
                // untouched.
                var contentRootSaveResult = ValidateChangedContentRepositoryRoots(coreSettings, previousCoreSettings, treatContentRootsAsChanged);
                if (contentRootSaveResult != null)
                    return contentRootSaveResult;
            }

            using (_settingsLockSlimProvider.EnterWriteLock("SaveCoreSettings"))
            {
                // Forces the write target to this repository's path, whatever path the caller's
                // object held.
                coreSettings.SettingsPath = _settingsPath;

                var cryptoProvider = string.IsNullOrEmpty(_privateKey) || string.IsNullOrEmpty(_saltKey) || string.IsNullOrEmpty(_ivKey)
                    ? new VelverenCrypto(new VelverenServiceRegistry(), _logger)
                    : new VelverenCrypto(_privateKey, _saltKey, _ivKey, _logger);

                coreSettings.SetCryptoProvider(cryptoProvider);
                try
                {
                    // Explicit keys write with SaveTo; otherwise Save() relies on the SettingsPath
                    // assigned above.
                    if (string.IsNullOrEmpty(_privateKey) || string.IsNullOrEmpty(_saltKey) || string.IsNullOrEmpty(_ivKey))
                        coreSettings.Save();
                    else
                        coreSettings.SaveTo(_settingsPath);
                }
                finally
                {
                    // Detached in finally so the caller's object never keeps a crypto provider
                    // after the call, even when the write throws.
                    coreSettings.SetCryptoProvider(null);
                }
            }

            // Runs after the write lock is released. If provisioning throws, the outer catch
            // reports PersistFailed even though the file was already written.
            var createdFolders = SettingsFolderProvisioner.EnsureConfiguredFolders(coreSettings, _logger);

            return SettingsSaveResult.Succeeded(createdFolders);
        }
        catch (Exception ex)
        {
            _logger?.LogException($"while trying to save settings to path {_settingsPath}", ex);
            return SettingsSaveResult.Failed(SettingsSaveFailureKind.PersistFailed,
                ex.GetBaseException().Message + " (settings file: " + _settingsPath + ")");
        }
    }

    /// <summary>
    /// Returns null when nothing blocks the save. Otherwise it returns a failure for the first bad
    /// root, checking the local root before the additional one.
    /// </summary>
    private static SettingsSaveResult? ValidateChangedContentRepositoryRoots(
        CoreSettings coreSettings,
        CoreSettings? previousCoreSettings,
        bool treatAsChanged)
    {
        // The comparison ignores case, so a change from C:\Content to c:\content counts as
        // unchanged and is not revalidated.
        bool localChanged = treatAsChanged
            || previousCoreSettings == null
            || !string.Equals(coreSettings.LocalContentRepository, previousCoreSettings.LocalContentRepository, StringComparison.OrdinalIgnoreCase);
        bool additionalChanged = treatAsChanged
            || previousCoreSettings == null
            || !string.Equals(coreSettings.AdditionalContentRepository, previousCoreSettings.AdditionalContentRepository, StringComparison.OrdinalIgnoreCase);

        // Only validate roots that actually changed. Existing saved roots are
        // allowed to remain in place so admins can still save unrelated settings.
        if (localChanged && !string.IsNullOrWhiteSpace(coreSettings.LocalContentRepository))
        {
            try
            {
                // Environment variables are expanded only for validation, so %ProgramData%\Repo is
                // checked as its expanded path while the stored value stays unexpanded. Only
                // ArgumentException becomes a validation failure; other exceptions reach
                // SaveCoreSettings' outer catch.
                ContentPathResolver.ValidateStagedContentRoot(
                    Environment.ExpandEnvironmentVariables(coreSettings.LocalContentRepository),
                    LocalContentRepository.DefaultRepositoryPath);
            }
            catch (ArgumentException ex)
            {
                return SettingsSaveResult.Failed(SettingsSaveFailureKind.ValidationFailed, ex.Message, 400);
            }
        }

        if (additionalChanged && !string.IsNullOrWhiteSpace(coreSettings.AdditionalContentRepository))
        {
            try
            {
                ContentPathResolver.ValidateAdditionalContentRoot(
                    Environment.ExpandEnvironmentVariables(coreSettings.AdditionalContentRepository));
            }
            catch (ArgumentException ex)
            {
                return SettingsSaveResult.Failed(SettingsSaveFailureKind.ValidationFailed, ex.Message, 400);
            }
        }

        return null;
    }

    /// <summary>
    /// Runs the whole save synchronously on the calling thread and wraps the result in a completed
    /// task.
    /// </summary>
    public Task<SettingsSaveResult> SaveCoreSettingsAsync(CoreSettings coreSettings)
    {
        return Task.FromResult(SaveCoreSettings(coreSettings));
    }

    public SettingsImportResult ImportCoreSettings(CoreSettings coreSettings, bool allowSecretLoss = false)
    {
        // Relies on SettingsSaveResult converting to bool. Every failure, validation included, is
        // reported as PersistFailed, and the save's message is not carried over.
        if (!SaveCoreSettings(coreSettings))
            return SettingsImportResult.Failed(SettingsSaveFailureKind.PersistFailed);

        return SettingsImportResult.Succeeded();
    }

    public bool UpdateCloudConfig(CloudConfigDto cloudConfigDto)
    {
        try
        {
            _logger?.LogInformation(
                $"Xml repository is updating the cloud config {JsonConvert.SerializeObject(cloudConfigDto)}");

            // Starts from the settings now in the file, so fields the DTO does not set keep their
            // stored values.
            var coreSettings = GetCoreSettings();

            // With at least one region URL, the DTO applies its URLs, and the names it reports as
            // missing are only logged here. With none, all six API base URLs are set to one fixed
            // URL.
            if (cloudConfigDto.RegionUrl != null && cloudConfigDto.RegionUrl.Any())
            {
                var missingUrlNames = cloudConfigDto.GetMissingRegionUrlNames();
                if (missingUrlNames.Count > 0)
                {
                    _logger?.LogWarning(
                        $"The cloud configuration did not supply a URL for {string.Join(", ", missingUrlNames)}. The existing value for each is being kept - if a service cannot reach the cloud, reconnect from Settings to refresh the regional URLs.");
                }

                cloudConfigDto.ApplyRegionUrlsTo(coreSettings);
            }
            else
            {
                coreSettings.CatalogApiBaseUrl = "https://portal.cloud.example";
                coreSettings.SettingsApiBaseUrl = "https://portal.cloud.example";
                coreSettings.StorageApiBaseUrl = "https://portal.cloud.example";
                coreSettings.StorageUploadApiBaseUrl = "https://portal.cloud.example";
                coreSettings.UsersApiBaseUrl = "https://portal.cloud.example";
                coreSettings.MigrationApiBaseUrl = "https://portal.cloud.example";
            }

            coreSettings.ConnectionName = cloudConfigDto.ConnectionName;
            // A null CustomerId stays null rather than becoming an empty string.
            coreSettings.CustomerId = cloudConfigDto.CustomerId?.ToString();
            coreSettings.PublicKey1 = cloudConfigDto.PublicKey1;
            coreSettings.PublicKey2 = cloudConfigDto.PublicKey2;
            coreSettings.MigrationEnabled = cloudConfigDto.MigrationStatus;
            coreSettings.CloudConnectionAutoCleared = cloudConfigDto.AutoCleared;

            // Converts the save result to bool, so a failed root validation also returns false.
            // Exceptions before the save, such as a failed settings read, are logged and return
            // false.
            return SaveCoreSettings(coreSettings);
        }
        catch (Exception ex)
        {
            _logger?.LogException("while updating the cloud configuration", ex);
            return false;
        }
    }

    /// <summary>
    /// Single-flag updates throw ArgumentException when ObjectId is null or empty. The plural
    /// variants pass the flag through without that check.
    /// </summary>
    public bool UpdateRecreateDetectionFlag(RecreateDetectionFlag recreateDetectionFlag) => UpdateFlag(recreateDetectionFlag);
    public bool UpdateRecreateDetectionFlags(RecreateDetectionFlag recreateDetectionFlag) => UpdateFlags(recreateDetectionFlag);
    public bool UpdatePauseFlag(PauseFlag pauseFlag) => UpdateFlag(pauseFlag);
    public bool UpdateRepublishFlag(RepublishFlag republishFlag) => UpdateFlag(republishFlag);
    public bool UpdateRepublishFlags(RepublishFlag republishFlag) => UpdateFlags(republishFlag);
    public bool UpdatePublishNowFlag(PublishNowFlag publishNowFlag) => UpdateFlag(publishNowFlag);
    public bool UpdatePublishNowFlags(PublishNowFlag publishNowFlag) => UpdateFlags(publishNowFlag);

    /// <summary>
    /// Applies the reset to the file under the write lock; any exception is logged and turned into
    /// false.
    /// </summary>
    private bool ResetAllFlags(ResetFlag resetFlag)
    {
        try
        {
            using (_settingsLockSlimProvider.EnterWriteLock("ResetAllFlags"))
                CoreSettings.ResetAllProductFlags(_settingsPath, resetFlag);

            return true;
        }
        catch (Exception ex)
        {
            _logger?.LogException(
                $"while resetting flags for a product with id {resetFlag.ObjectId}]", ex);
            return false;
        }
    }

    private bool ResetFlags(ResetFlag resetFlag)
    {
        // Throws before the try block, so a missing ObjectId reaches the caller as an exception
        // rather than as false.
        if (!resetFlag.ObjectId.HasValue || resetFlag.ObjectId.Value == Guid.Empty)
            throw new ArgumentException("The ObjectId must be specified when resetting flags", nameof(resetFlag.ObjectId));

        try
        {
            using (_settingsLockSlimProvider.EnterWriteLock("ResetFlags"))
                CoreSettings.ResetProductFlags(_settingsPath, resetFlag);

            return true;
        }
        catch (Exception ex)
        {
            _logger?.LogException(
                $"while resetting flags for a product with id {resetFlag.ObjectId}]", ex);
            return false;
        }
    }

    private bool UpdateFlag<FlagType>(FlagType flag) where FlagType : IProductFlag
    {
        // The check sits outside the try, so this ArgumentException propagates to the caller,
        // while failures while writing are logged and return false.
        if (!flag.ObjectId.HasValue || flag.ObjectId.Value == Guid.Empty)
            throw new ArgumentException(
                $"The ObjectId must be specified when updating the {typeof(FlagType)} flag for a product with id {flag.ObjectId}",
                nameof(flag.ObjectId));

        try
        {
            using (_settingsLockSlimProvider.EnterWriteLock("UpdateFlag"))
                CoreSettings.UpdateProductFlag(_settingsPath, flag);

            return true;
        }
        catch (Exception ex)
        {
            _logger?.LogException(
                $"while updating {typeof(FlagType)} flags for a product with id {flag.ObjectId}]", ex);
            return false;
        }
    }

    /// <summary>
    /// With no ObjectId check, a null or empty id is passed straight to UpdateProductFlags; a
    /// failure there is logged and returns false.
    /// </summary>
    private bool UpdateFlags<FlagType>(FlagType flag) where FlagType : IProductFlag
    {
        try
        {
            using (_settingsLockSlimProvider.EnterWriteLock("UpdateFlags"))
                CoreSettings.UpdateProductFlags(_settingsPath, flag);

            return true;
        }
        catch (Exception ex)
        {
            _logger?.LogException(
                $"while updating {typeof(FlagType)} flags for objects related to [{flag.ObjectId}]", ex);
            return false;
        }
    }
}
