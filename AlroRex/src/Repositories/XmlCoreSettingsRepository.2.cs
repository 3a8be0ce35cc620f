/*
 * Reads and writes core settings in one XML file, passing each call to a static or instance
 * CoreSettings operation on a fixed settings path while holding a reader/writer lock. Reads take
 * the read lock, and saves, flag updates and resets take the write lock. If any of the private,
 * salt or IV keys is null or empty, a registry-backed VelverenCrypto and CoreSettings.Save() are
 * used; otherwise key-based crypto and SaveTo(path) are used. UpdateCloudConfig loads through
 * GetCoreSettings and then writes through SaveCoreSettings, so the read lock and the write lock
 * are taken one after the other, not held together.
 */
using System;
using System.Collections.Generic;
using AlroRex.Settings;
using TallaLin.Implementations;
using velveren.Logger;
using velveren.Logger.Extensions;
using AlroRex.Crypto;
using TallaLin.Interfaces;
using TordeNia;
using TordeNia.Interfaces;
using static PelbeFen.Enums;
using System.Threading.Tasks;
using Newtonsoft.Json;
using CylaTra;
using System.IO;
using System.Linq;
using AlroRex.ConfigApi.DTOs;
using AlroRex.Factories;
using AlroRex.Repositories.Interfaces;

namespace AlroRex.Repositories
{
	public class XmlCoreSettingsRepository : ICoreSettingsRepository
	{
		/// <summary>
		/// All six API base URLs are set to this value when a cloud config arrives with no region
		/// URLs.
		/// </summary>
		private const string DefaultPortalUrl = "https://portal.example";

		/// <summary>
		/// The first constructor receives this provider, so several instances can share one lock.
		/// The path-based constructors create their own provider, which no other instance shares.
		/// </summary>
		private readonly ReaderWriterLockSlimProvider<CoreSettings> _settingsLockSlimProvider;
		/// <summary>
		/// Defaults to the default settings filename in the current directory. Only the path-based
		/// constructors replace it.
		/// </summary>
		private readonly string _settingsPath 	= Path.Combine(FileSystem.GetCurrentDirectory(), CoreSettings.DefaultSettingsFilename);
		private readonly VelverenLogger _logger;

		//migration configurations
		private readonly string _configMgrContentPath; //configmgr cache location configuration
		/// <summary>
		/// These values are used only when the private, salt and IV keys are all non-empty. If any
		/// key is missing, reads pass only the path and the registry crypto to CoreSettings.
		/// </summary>
		private readonly string _intuneCodeSigningThumbprint;
		private readonly string _ivKey;
		private readonly string _licenseKey;
		private readonly string _privateKey;
		private readonly string _saltKey;
		private readonly string _smsProviderName;

		public bool IsAuthoritativeStore => true;

		/// <summary>
		/// This constructor leaves every key null, so reads and saves always take the
		/// registry-crypto branch and save through Save().
		/// </summary>
		public XmlCoreSettingsRepository(ReaderWriterLockSlimProvider<CoreSettings> settingsLockSlimProvider, ILoggerFactory loggerFactory = null)
		{
			_settingsLockSlimProvider = settingsLockSlimProvider;
			_logger = loggerFactory?.CreateInstance(nameof(XmlCoreSettingsRepository));
		}

		/// <summary>
		/// No logger is set here, and every log call uses ?., so instances built this way log
		/// nothing.
		/// </summary>
		public XmlCoreSettingsRepository(string settingsPath)
		{
			_settingsPath = settingsPath;
			_settingsLockSlimProvider = new ReaderWriterLockSlimProvider<CoreSettings>();
		}

		/// <summary>
		/// Chains to the path constructor first, so the path and a new lock provider are set before
		/// the keys are stored.
		/// </summary>
		public XmlCoreSettingsRepository(string settingsPath, string privateKey, string saltKey, string ivKey, string intuneCodeSigningThumbprint = null, string smsProviderName = null, string configMgrContentPath = null, string licenseKey = null) : this(settingsPath)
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
		/// Builds a new CoreSettings on each call under the read lock. The constructor overload
		/// depends on whether all three keys are present.
		/// </summary>
		public CoreSettings GetCoreSettings()
		{
			using (_settingsLockSlimProvider.EnterReadLock(nameof(GetCoreSettings)))
			{
				if (string.IsNullOrEmpty(_privateKey) || string.IsNullOrEmpty(_saltKey) || string.IsNullOrEmpty(_ivKey))
				{
					var velverenCrypto = new VelverenCrypto(new VelverenServiceRegistry(), _logger);
					return new CoreSettings(_settingsPath, velverenCrypto);
				}

				return new CoreSettings(_settingsPath, _privateKey, _saltKey, _ivKey, _intuneCodeSigningThumbprint, _smsProviderName, _configMgrContentPath, _licenseKey);
			}
		}

		/// <summary>
		/// Optional IDs pass through unchanged, so any filtering on tenant or config is done by
		/// CoreSettings.
		/// </summary>
		public ProductFlags GetProductFlags(ProductType target, PackageSource packageSource, Guid? productId, Guid? tenantId = null, Guid? configId = null)
		{
			using (_settingsLockSlimProvider.EnterReadLock(nameof(GetProductFlags)))
			{
				return CoreSettings.GetProductFlags(_settingsPath, target, packageSource, productId, tenantId, configId);
			}
		}

		public List<ProductFlags> GetAllProductsFlags()
		{
			using (_settingsLockSlimProvider.EnterReadLock(nameof(GetAllProductsFlags)))
			{
				return CoreSettings.GetAllProductsFlags(_settingsPath);
			}
		}

		/// <summary>
		/// Goes through ResetFlags, which throws ArgumentException for a null or empty ObjectId
		/// instead of returning false.
		/// </summary>
		public bool ResetProductFlags(ResetFlag resetFlag)
		{
			return ResetFlags(resetFlag);
		}

		public bool ResetAllProductFlags(ResetFlag resetFlag)
		{
			return ResetAllFlags(resetFlag);
		}

		/// <summary>
		/// Stamps the repository's path and a crypto provider onto the caller's object, saves it
		/// under the write lock, then creates the configured folders outside the lock.
		/// </summary>
		public SettingsSaveResult SaveCoreSettings(CoreSettings coreSettings)
		{
			try
			{
				IReadOnlyList<string> createdFolders;
				using (_settingsLockSlimProvider.EnterWriteLock(nameof(SaveCoreSettings)))
				{
					// Overwrites any path the caller set, so the object is always written to this
					// repository's file.
					coreSettings.SettingsPath = _settingsPath;

					// Uses the same three-key test as GetCoreSettings, so a file written here can
					// be read back by the matching branch.
					var velverenCrypto = (string.IsNullOrEmpty(_privateKey) || string.IsNullOrEmpty(_saltKey) || string.IsNullOrEmpty(_ivKey)) ?
						(ISettingsCryptoProvider)new VelverenCrypto(new VelverenServiceRegistry(), _logger) :
						(ISettingsCryptoProvider)new VelverenCrypto(_privateKey, _saltKey, _ivKey, _logger);
					coreSettings.SetCryptoProvider(velverenCrypto);
					try
					{
						// Default path delegates to CoreSettings.Save() so legacy share
						// settings keep their historical <GeneralOptions> routing.
						// Only pass an explicit target path when we have key-based
						// constructor state to disambiguate which file is "main".
						if (string.IsNullOrEmpty(_privateKey) || string.IsNullOrEmpty(_saltKey) || string.IsNullOrEmpty(_ivKey))
						{
							coreSettings.Save();
						}
						else
						{
							coreSettings.SaveTo(_settingsPath);
						}
					}
					finally
					{
						// Clearing the provider in finally means the caller's object does not keep
						// the crypto after the call, even if saving throws.
						coreSettings.SetCryptoProvider(null);
					}
				}

				// Fail-soft folder provisioning: always reports what was created so the
				// UI can surface a warning even when the save itself succeeds.
				createdFolders = SettingsFolderProvisioner.EnsureConfiguredFolders(coreSettings, _logger);

				return SettingsSaveResult.Succeeded(createdFolders);
			}
			catch (Exception e)
			{
				// The failure message combines the innermost exception's message with the settings
				// path.
				_logger?.LogException($"while trying to save settings to path {_settingsPath}", e);
				return SettingsSaveResult.Failed(
					SettingsSaveFailureKind.PersistFailed,
					$"{e.GetBaseException().Message} (settings file: {_settingsPath})");
			}
		}

		/// <summary>
		/// Runs the save synchronously on the calling thread and returns a task that has already
		/// completed.
		/// </summary>
		public Task<SettingsSaveResult> SaveCoreSettingsAsync(CoreSettings coreSettings)
		{
			return Task.FromResult(SaveCoreSettings(coreSettings));
		}

		public SettingsImportResult ImportCoreSettings(CoreSettings coreSettings, bool allowSecretLoss = false)
		{
			// A plain XML file has no separate secret store to lose, so allowSecretLoss
			// is accepted for interface parity and has nothing to decide.
			var saveResult = SaveCoreSettings(coreSettings);
			// The save result is used here as a boolean. On failure the import result keeps
			// PersistFailed and carries a null message.
			if (!saveResult)
			{
				return SettingsImportResult.Failed(SettingsSaveFailureKind.PersistFailed, null);
			}

			return SettingsImportResult.Succeeded();
		}

		/// <summary>
		/// Updates general settings for cloud config
		/// </summary>
		public bool UpdateCloudConfig(CloudConfigDto cloudConfigDto)
		{
			try
			{
				// The whole DTO, public keys included, is serialized into the information log.
				_logger?.LogInformation($"Xml repository is updating the cloud config {JsonConvert.SerializeObject(cloudConfigDto)}");
				var settings = GetCoreSettings();
				// Takes this branch only when RegionUrl is non-null and has at least one entry. A
				// null or empty collection falls through to the defaults.
				if (cloudConfigDto.RegionUrl is { } regionUrls && regionUrls.Any())
				{
					// Detect regional keys the cloud did not send back so settings
					// UI/connector can surface a proper error instead of silently
					// persisting the default URL. Do NOT apply the default here —
					// ApplyRegionUrlsTo() leaves each URL untouched for missing keys,
					// so the user's previously-saved regional URL is preserved.
					var missingRegionUrls = cloudConfigDto.GetMissingRegionUrlNames();
					if (missingRegionUrls.Count > 0)
					{
						_logger?.LogWarning($"The cloud configuration did not supply a URL for {string.Join(", ", missingRegionUrls)}. The existing value for each is being kept - if a service cannot reach the cloud, reconnect from Settings to refresh the regional URLs.");
					}

					cloudConfigDto.ApplyRegionUrlsTo(settings);
				}
				else
				{
					// Without region URLs, every service URL is reset to the default, whatever was
					// saved before.
					settings.CatalogApiBaseUrl = DefaultPortalUrl;
					settings.SettingsApiBaseUrl = DefaultPortalUrl;
					settings.StorageApiBaseUrl = DefaultPortalUrl;
					settings.StorageUploadApiBaseUrl = DefaultPortalUrl;
					settings.UsersApiBaseUrl = DefaultPortalUrl;
					settings.MigrationApiBaseUrl = DefaultPortalUrl;
				}

				// These fields are copied even when null. For example, a null CustomerId clears
				// the stored customer ID rather than keeping it.
				settings.ConnectionName = cloudConfigDto.ConnectionName;
				settings.CustomerId = cloudConfigDto.CustomerId?.ToString();
				settings.PublicKey1 = cloudConfigDto.PublicKey1;
				settings.PublicKey2 = cloudConfigDto.PublicKey2;
				settings.MigrationEnabled = cloudConfigDto.MigrationStatus;
				settings.CloudConnectionAutoCleared = cloudConfigDto.AutoCleared;

				// Any exception from loading, applying or saving is caught below and becomes
				// false.
				return SaveCoreSettings(settings);
			}
			catch (Exception e)
			{
				_logger?.LogException("while updating the cloud configuration", e);
			}

			return false;
		}

		/// <summary>
		/// Each singular/plural pair differs in scope. The singular form needs a non-empty
		/// ObjectId, while the plural form goes to CoreSettings.UpdateProductFlags with no ObjectId
		/// check.
		/// </summary>
		public bool UpdateRecreateDetectionFlag(RecreateDetectionFlag recreateDetectionFlag)
		{
			return UpdateFlag(recreateDetectionFlag);
		}

		public bool UpdateRecreateDetectionFlags(RecreateDetectionFlag recreateDetectionFlag)
		{
			return UpdateFlags(recreateDetectionFlag);
		}

		public bool UpdatePauseFlag(PauseFlag pauseFlag)
		{
			return UpdateFlag(pauseFlag);
		}

		public bool UpdateRepublishFlag(RepublishFlag republishFlag)
		{
			return UpdateFlag(republishFlag);
		}

		public bool UpdateRepublishFlags(RepublishFlag republishFlag)
		{
			return UpdateFlags(republishFlag);
		}

		public bool UpdatePublishNowFlag(PublishNowFlag publishNowFlag)
		{
			return UpdateFlag(publishNowFlag);
		}

		public bool UpdatePublishNowFlags(PublishNowFlag publishNowFlag)
		{
			return UpdateFlags(publishNowFlag);
		}

		/// <summary>
		/// Does not check ObjectId, so the log line may show an empty ID when the reset covers all
		/// products.
		/// </summary>
		private bool ResetAllFlags(ResetFlag resetFlag)
		{
			try
			{
				using (_settingsLockSlimProvider.EnterWriteLock(nameof(ResetAllFlags)))
				{
					CoreSettings.ResetAllProductFlags(_settingsPath, resetFlag);
				}

				return true;
			}
			catch (Exception e)
			{
				_logger?.LogException($"while resetting flags for a product with id {resetFlag.ObjectId}]", e);
			}

			return false;
		}

		private bool ResetFlags(ResetFlag resetFlag)
		{
			// This throws before the try block, so the ArgumentException reaches the caller and is
			// not turned into false. A failure inside CoreSettings is logged and returns false.
			if (resetFlag.ObjectId == null || resetFlag.ObjectId == Guid.Empty)
			{
				throw new ArgumentException("The ObjectId must be specified when resetting flags", nameof(resetFlag.ObjectId));
			}

			try
			{
				using (_settingsLockSlimProvider.EnterWriteLock(nameof(ResetFlags)))
				{
					CoreSettings.ResetProductFlags(_settingsPath, resetFlag);
				}

				return true;
			}
			catch (Exception e)
			{
				_logger?.LogException($"while resetting flags for a product with id {resetFlag.ObjectId}]", e);
			}

			return false;
		}

		private bool UpdateFlag<FlagType>(FlagType flag) where FlagType : IProductFlag
		{
			// Rejects both null and Guid.Empty. The message still embeds the rejected ID, which
			// may be empty.
			if (flag.ObjectId == null || flag.ObjectId == Guid.Empty)
			{
				throw new ArgumentException($"The ObjectId must be specified when updating the {typeof(FlagType)} flag for a product with id {flag.ObjectId}", nameof(flag.ObjectId));
			}

			try
			{
				using (_settingsLockSlimProvider.EnterWriteLock(nameof(UpdateFlag)))
				{
					// The generic type argument selects which flag kind CoreSettings updates for
					// the object.
					CoreSettings.UpdateProductFlag<FlagType>(_settingsPath, flag);
				}

				return true;
			}
			catch (Exception e)
			{
				_logger?.LogException($"while updating {typeof(FlagType)} flags for a product with id {flag.ObjectId}]", e);
			}

			return false;
		}

		/// <summary>
		/// Unlike UpdateFlag, this allows a null or empty ObjectId and leaves its meaning to
		/// CoreSettings.UpdateProductFlags.
		/// </summary>
		private bool UpdateFlags<FlagType>(FlagType flag) where FlagType : IProductFlag
		{
			try
			{
				using (_settingsLockSlimProvider.EnterWriteLock(nameof(UpdateFlags)))
				{
					CoreSettings.UpdateProductFlags<FlagType>(_settingsPath, flag);
				}

				return true;
			}
			catch (Exception e)
			{
				_logger?.LogException($"while updating {typeof(FlagType)} flags for objects related to [{flag.ObjectId}]", e);
			}

			return false;
		}
	}

}
