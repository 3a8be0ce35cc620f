/*
 * Holds the application's persisted configuration as one serializable object: scheduling,
 * ConfigMgr, Intune tenant, proxy, email, reporting and cloud API values, with setters that clamp
 * or ignore out-of-range input. Instances come from a file path, a stream or a cabinet export, and
 * each constructor stores the optional crypto provider and failure mode before loading starts, so
 * both are in place while the load runs. A missing file either throws or falls back to defaults
 * that are saved at once. The logger and the registry provider are static, so every instance
 * shares them. Flags kept per instance let callers carry over publishing-disable settings and
 * secrets from another instance.
 */
using AlroRex.Crypto;
using AlroRex.Factories;
using AlroRex.Reporting;
using TallaLin;
using TallaLin.Implementations;
using static PelbeFen.Enums;
using velveren.Logger;
using velveren.Logger.Extensions;
using evlaDex.Shared.Models;
using TordeNia;
using TordeNia.ConfigMgr;
using TordeNia.Intune;
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Reflection;

namespace AlroRex.Settings
{
    [Serializable]
    public partial class CoreSettings : Model<CoreSettings>
    {
        /// <summary>
        /// Default minimum spacing between settings backups, 300 seconds, which is five minutes.
        /// </summary>
        private const int DEFAULT_SETTINGS_BACKUP_MIN_INTERVAL_SECONDS = 300;
        private bool _timestampServerUrlRestored = false;

        private bool _intuneAdrRestored = false;
        /// <summary>
        /// Public constant naming the registry value that marks the Intune ADR restore as
        /// completed.
        /// </summary>
        public const string INTUNE_ADR_RESTORE_REGISTRY_KEY = "IntuneAdrRestoreCompleted";

        public const string INTUNE_ADR_CLASSIFICATION_RESTORE_REGISTRY_KEY =
            "IntuneAdrClassificationRestoreCompleted";

        /// <summary>
        /// Name of the XML attribute that holds the encryption verifier; internal, so other classes
        /// in the same assembly use the identical attribute name.
        /// </summary>
        internal const string EncryptionVerifierAttributeName = "encryptionVerifier";
        private const string EncryptionVerifierVersionPrefix = "v1:";

        private const string EncryptionVerifierPlaintext = "RallaTix-Settings-Crypto-v1";

        /// <summary>
        /// Crypto provider for the encrypted credential properties; null selects the built-in
        /// default path. It is replaceable later through SetCryptoProvider.
        /// </summary>
        private ISettingsCryptoProvider _cryptoProvider;

        // Set before Load so that a missing settings file surfaces as a thrown exception
        // instead of falling back to the default settings.
        private bool _throwOnLoadFailure;

        /// <summary>
        /// Set from the internal stream constructor's assumeSecretsUseForeignKeys before the stream
        /// is read, and exposed read-only through SecretsEncryptedWithForeignKeys.
        /// </summary>
        private bool _secretsEncryptedWithForeignKeys;

        /// <summary>
        /// Per-instance counter that starts at zero and is exposed read-only through
        /// DroppedSecretCount.
        /// </summary>
        private int _droppedSecretCount;

        /// <summary>
        /// Per-instance counter that starts at zero and is exposed read-only through
        /// UnreadableSecretCount.
        /// </summary>
        private int _unreadableSecretCount;

        /// <summary>
        /// Static, so one logger serves every instance and the static factory method. It stays null
        /// until ConfigureLogger runs. Every call site uses ?., so logging is skipped rather than
        /// throwing while it is null.
        /// </summary>
        private static VelverenLogger _log;
        /// <summary>
        /// Base name of a registry value; PrivatePreviewRegistryKey appends the entry assembly
        /// version to it, giving one key per build version.
        /// </summary>
        public const string PRIVATE_PREVIEW_SELF_UPDATE_APPLIED_REGISTRY_KEY = "PrivatePreviewSelfUpdateDisabled";
        public const bool IsPrivatePreviewBuild = false;

        #region Plan Settings

        /// <summary>
        /// Backing field for OffsetDay, which keeps it within 0..6.
        /// </summary>
        private int _offsetDay;

        private bool _useTrialCatalog;

        private const int DefaultLogLimit = 10;

        private string _smsSiteId = null;

        /// <summary>
        /// Bounds and default for the Graph page size; _graphItemsPerPage starts at the default of
        /// 100.
        /// </summary>
        public const int GraphItemsPerPageMin = 20;
        public const int GraphItemsPerPageMax = 999;
        public const int GraphItemsPerPageDefault = 100;

        private ProxyMethods _proxyMethod;
        public string _selectedExistingAppRegistration = null;

        #region CloudConfig

        public string LicenseKey { get; set; } = string.Empty;

        #endregion CloudConfig

        #region Plan Settings

        #region Email Settings

        private bool _sendEmailReport;

        private bool _smtpUseTLS;

        private bool _useModernEmailReport;

        #endregion

        #region Api Settings

        public const int DefaultConfigApiPort = 9001;

        #endregion

        #endregion

        #endregion

        /// <summary>
        /// Swaps the static registry provider that all instances share, and returns a scope holding
        /// a callback that restores the provider seen at swap time. Scopes must be disposed in
        /// reverse order. For example, with original O, scope 1 sets P1 and captures O, then scope
        /// 2 sets P2 and captures P1. Disposing scope 1 first and scope 2 second ends on P1, not O.
        /// The provider is static, so tests running in parallel see each other's swaps.
        /// </summary>
        internal static IDisposable UseRegistryProviderForTests(VelverenServiceRegistry provider)
        {
            if (provider == null)
            {
                // A null provider is rejected before anything changes, so the current provider
                // stays in place.
                throw new ArgumentNullException(nameof(provider));
            }

            var previous = _velverenRegistryProvider;
            _velverenRegistryProvider = provider;
            return new RegistryProviderScope(() => _velverenRegistryProvider = previous);
        }

        /// <summary>
        /// Replaces the shared logger for all instances; a null factory leaves _log null, which
        /// turns logging off.
        /// </summary>
        public static void ConfigureLogger(ILoggerFactory loggerFactory)
            => _log = loggerFactory?.CreateInstance(nameof(CoreSettings));

        /// <summary>
        /// Per-instance lock object; it is not static, so it can only serialize work done through
        /// this same object, not across instances or processes.
        /// </summary>
        private readonly object _settingSaveLocker = new object();

        private string _encryptionVerifier = string.Empty;

        // Tracks whether the publishing-disable settings appeared in the loaded source.
        private bool _hasDisableSccmPublishingSetting = true;
        /// <summary>
        /// These flags start true, so an object never loaded from a source, such as one from the
        /// parameterless constructor, reports nothing missing through
        /// HasMissingPublishingDisableSettings.
        /// </summary>
        private bool _hasDisableWsusPublishingSetting = true;
        private bool _hasDisableIntunePublishingSetting = true;

        public string SettingsPath { get; set; } = string.Empty;
        public string LastSyncSheduleState { get; set; } = string.Empty;

        /// <summary>
        /// Schedule defaults: weekly, every 4 hours (the smallest interval HourlyInterval accepts),
        /// at 19:00, on Monday, date 1, rank 1. These fields are set directly and bypass the
        /// clamping setters below.
        /// </summary>
        private SyncScheduleType _ScheduleMethod = SyncScheduleType.Weekly;
        private int _HourlyInterval = 4;
        private DateTime _ScheduleTime = new(1, 1, 1, 19, 0, 0);
        private DayOfWeek _ScheduleDay = DayOfWeek.Monday;
        private int _ScheduleDate = 1;
        private int _ScheduleRank = 1;

        public WsusSecurityRating SyncPriorityMinimumSeverity { get; set; }
            = WsusSecurityRating.Moderate;

        public int SyncPriorityMinimumCveCount { get; set; } = 1;

        public List<SyncScheduleEntry> SyncSchedules { get; set; } = new();

        public TimeSpan SyncReportDailyTime { get; set; } = new(8, 0, 0);

        #region Plan Settings

        #region Script Runner Settings

        /// <summary>
        /// Log defaults of size 3 and count 5 for the script runner.
        /// </summary>
        private int _logMaxSize = 3;
        private int _logMaxCount = 5;
        public string CveFilePath { get; set; } = string.Empty;

        /// <summary>
        /// Private setters here and on the list properties below let callers add or remove items
        /// but not replace the collection, so any reference held elsewhere keeps pointing at the
        /// live collection.
        /// </summary>
        public Dictionary<Guid, CvePatchInfo> CveToImport { get; private set; } = new();

        public Dictionary<string, RightClickOptions> DefaultRightClickOptionsForWsus { get; set; } = new();
        public bool DeleteOnlyVELVERENUpdates { get; set; } = true;
        public bool EnableAutomaticCleanup { get; set; } = true;
        public bool EnableWsusUpdates { get; set; } = true;
        public bool RepublishedUpdatesAppendDatetime { get; set; } = true;
        public List<string> UnknownCVEs { get; set; } = new List<string>();
        public List<SearchPattern> UpdatableApplications { get; private set; } = new();

        public List<SearchPattern> CustomUpdatableApplications { get; private set; } = new();

        #endregion

        #region ConfigMgr Settings

        public string ScanSccmDatabaseName { get; set; } = string.Empty;
        public string ScanSccmPassword { get; set; } = string.Empty;
        public string ScanSccmServerName { get; set; } = string.Empty;
        public string ScanSccmUsername { get; set; } = string.Empty;
        public int AutoEnrollUpdatesThreshold { get; set; } = 1;
        public int AutoEnrollApplicationsThreshold { get; set; } = 1;
        public string DeviceCollection { get; set; } = string.Empty;
        public bool AllowAppTaskSequence { get; set; } = true;
        public Dictionary<string, RightClickOptions> DefaultRightClickOptionsForSccm { get; set; } = new();
        public Dictionary<string, RightClickOptions> DefaultRightClickOptionsForCustomSccm { get; set; } = new();

        public Dictionary<string, RightClickOptions> DefaultRightClickOptionsForWinGetSccm { get; set; } = new();
        public bool AllowDPFromSiteDefaultBoundary { get; set; } = true;
        public bool DistributeToAllDPs { get; set; } = true;
        public List<SmsDistributionPointGroup> DpGroupList { get; private set; } = new();
        public List<SearchPattern> InstallableApplications { get; private set; } = new();

        public List<SearchPattern> CustomInstallableApplications { get; private set; } = new();

        public List<SearchPattern> WinGetInstallableApplications { get; private set; } = new();

        public string PackageSourceFolder { get; set; } = string.Empty;

        public bool SignDetectionScripts { get; set; } = true;
        public string ConfigMgrCodeSigningCertificateThumbprint { get; set; } = string.Empty;

        /// <summary>
        /// Certificate store name (e.g., "My", "Root", "TrustedPublisher") where the ConfigMgrCodeSigningCertificateThumbprint certificate is located.
        /// Defaults to "My" (Personal store) for backward compatibility.
        /// Common Windows certificate store names:
        /// - "My" = Personal certificates (Current User\Personal)
        /// - "Root" = Trusted Root Certification Authorities
        /// - "TrustedPublisher" = Trusted Publishers
        /// - "CA" = Intermediate Certification Authorities
        /// </summary>
        public string ConfigMgrCodeSigningCertificateStoreName { get; set; } = "My";

        public string SmsLogin { get; set; } = string.Empty;
        public string SmsPassword { get; set; } = string.Empty;
        public string SmsProviderName { get; set; } = string.Empty;
        public string ConsoleFolderPath { get; set; } = "Applications";

        #endregion

        #region Encryption Settings

        public string EncryptionKey { get; set; } = string.Empty;
        public string InitializationVector { get; set; } = string.Empty;

        #endregion

        #region Intune Settings

        /// <summary>
        /// Starts empty. The parameterless constructor and the missing-file branch of Load each add
        /// one default Tenant, so those objects hold exactly one tenant.
        /// </summary>
        public List<Tenant> IntuneTenants { get; set; } = new();

        #endregion Intune Settings

        #region Microsoft Graph API Settings

        /// <summary>
        /// Starts at GraphItemsPerPageDefault, 100, inside the 20..999 bounds declared above.
        /// </summary>
        private int _graphItemsPerPage = GraphItemsPerPageDefault;

        #endregion

        #region Proxy Settings

        private string _proxyUrl = string.Empty;
        private int _proxyPort = 8080;
        private string _proxyLogin = string.Empty;
        private string _proxyPassword = string.Empty;

        #endregion

        #region OAuth Settings

        public string _oAuthCertificateThumbprint { get; set; } = string.Empty;

        /// <summary>
        /// Certificate store name (e.g., "My", "Root", "TrustedPublisher") where the OAuth certificate is located.
        /// Defaults to "My" (Personal store) for backward compatibility.
        /// Common Windows certificate store names:
        /// - "My" = Personal certificates (Current User\Personal)
        /// - "Root" = Trusted Root Certification Authorities
        /// - "TrustedPublisher" = Trusted Publishers
        /// - "CA" = Intermediate Certification Authorities
        /// </summary>
        public string _oAuthCertificateStoreName { get; set; } = "My";

        public string _oAuthClientId = string.Empty;
        public string _oAuthClientSecret = string.Empty;
        public string _oAuthTenantId = string.Empty;

        #endregion

        #region Email Settings

        public string AdditionalEmailBodyText { get; set; } = string.Empty;

        public string EmailSubject { get; set; } = string.Empty;

        private string _smtpSender = string.Empty;
        private string _smtpRecipients = string.Empty;
        private string _smtpCCRecipients = string.Empty;
        private string _smtpServer = string.Empty;
        private int _smtpPort = 25;
        private string _smtpLogin = string.Empty;
        private string _smtpPassword = string.Empty;

        #endregion

        #region Message Settings

        public MessagingSystem MessagingTarget { get; set; } = MessagingSystem.Email;

        public List<NotificationWebhook> NotificationWebhooks { get; set; } = new List<NotificationWebhook>();

        #endregion

        #region Report Settings

        public string CompanyLogoImagePath { get; set; } = string.Empty;

        public string OrganizationName { get; set; } = string.Empty;

        #endregion

        #region PublishingHistory Settings

        public string PublishingHistoryCsvFileLocation { get; set; } = string.Empty;

        #endregion

        #region ON-PREM Settings

        public string LocalContentRepository { get; set; } = string.Empty;

        public string AdditionalContentRepository { get; set; } = string.Empty;

        public int ScriptrunnerLogRetentionDays { get; set; } = 28;

        public bool IsScriptrunnerMsiMaxRuntimeEnabled { get; set; } = true;

        /// <summary>
        /// Timeout in minutes for MSI-based distribution point installations
        /// </summary>
        public int ScriptrunnerMsiMaxRuntime { get; set; } = 30;

        /// <summary>
        /// Optional folder path for storing settings file backups.
        /// </summary>
        public string SettingsBackupFolder { get; set; } = string.Empty;

        public string SqlLogin { get; set; } = string.Empty;

        public string SqlPassword { get; set; } = string.Empty;

        /// <summary>
        /// Default is the literal environment-variable token %Temp%, not an expanded path.
        /// </summary>
        public string TemporaryFolderLocation { get; set; } = "%Temp%";

        #endregion

        public string LocalSdp { get; set; } = string.Empty;
        public string CustomSupportedProducts { get; set; } = string.Empty;
        /// <summary>
        /// All seven API base URLs start from the same CloudBaseUrl but are stored separately, so
        /// one endpoint can be changed without affecting the others.
        /// </summary>
        public string CatalogApiBaseUrl { get; set; } = CloudBaseUrl;
        public string GeoApiBaseUrl { get; set; } = CloudBaseUrl;
        public string MigrationApiBaseUrl { get; set; } = CloudBaseUrl;
        public string SettingsApiBaseUrl { get; set; } = CloudBaseUrl;
        public string StorageApiBaseUrl { get; set; } = CloudBaseUrl;
        public string StorageUploadApiBaseUrl { get; set; } = CloudBaseUrl;
        public string UsersApiBaseUrl { get; set; } = CloudBaseUrl;
        public string AadClientId { get; set; } = "YOUR_AAD_CLIENT_ID";
        public string AadUserImpersonationScope { get; set; } = "http://tenant.example/cloud-prod/user_impersonation";
        public string CustomerId { get; set; } = string.Empty;
        public string PublicKey1 { get; set; } = string.Empty;
        public string PublicKey2 { get; set; } = string.Empty;
        public string ConnectionName { get; set; } = string.Empty;
        public string CloudApiKey { get; set; } = string.Empty;

        #endregion

        #region Constructors

        /// <summary>
        /// Reads settings xml to configure publish manager
        /// </summary>
        /// <param name="fullPath"></param>
        /// <param name="cryptoProvider">Optional per-call provider. Leave null for the default behavior.</param>
        /// <param name="throwOnLoadFailure">When true, load failures propagate as exceptions instead of
        /// being logged. Legacy callers leave it false.</param>
        public CoreSettings(string fullPath, ISettingsCryptoProvider cryptoProvider = null, bool throwOnLoadFailure = false)
        {
            // Both values are assigned before Load because Load checks _throwOnLoadFailure to
            // choose between throwing and falling back to defaults.
            _cryptoProvider = cryptoProvider;
            _throwOnLoadFailure = throwOnLoadFailure;
            _log?.LogInformation($"Initializing settings from file: {fullPath}");
            Load(fullPath);
        }

        /// <summary>
        /// Reads settings xml stream to configure publish manager
        /// </summary>
        /// <param name="stream"></param>
        /// <param name="cryptoProvider">See the (fullPath) ctor for cryptoProvider semantics.</param>
        /// <param name="throwOnLoadFailure">When true, deserialization failures propagate as exceptions.</param>
        public CoreSettings(Stream stream, ISettingsCryptoProvider cryptoProvider = null, bool throwOnLoadFailure = false)
        {
            // The flag is stored on the instance for later checks and is also passed straight to
            // LoadFromStream.
            _cryptoProvider = cryptoProvider;
            _throwOnLoadFailure = throwOnLoadFailure;
            _log?.LogInformation("Initializing settings from stream");
            LoadFromStream(stream, throwOnLoadFailure);
        }

        /// <summary>
        /// Reads settings xml stream and sets whether the stored secrets are assumed to be
        /// encrypted with foreign keys.
        /// </summary>
        internal CoreSettings(Stream stream, ISettingsCryptoProvider cryptoProvider, bool throwOnLoadFailure, bool assumeSecretsUseForeignKeys)
        {
            _cryptoProvider = cryptoProvider;
            _throwOnLoadFailure = throwOnLoadFailure;
            // Set before LoadFromStream, so the foreign-key assumption is already in place while
            // the stream is read.
            _secretsEncryptedWithForeignKeys = assumeSecretsUseForeignKeys;
            _log?.LogInformation("Initializing settings from stream");
            LoadFromStream(stream, throwOnLoadFailure);
        }

        /// <summary>
        /// Instantiates the settings object and sets Intune with a base tenant.
        /// </summary>
        public CoreSettings()
        {
            // Explicit null selects the built-in default crypto path. This constructor loads
            // nothing, so the object holds the initializer defaults plus one empty Tenant.
            _cryptoProvider = null;
            IntuneTenants.Add(new Tenant());
        }

        /// <summary>
        /// Constructor for PublishManager. Sets the crypto settings for your publish manager object. Use this if you aren't changing values in the settings file
        /// </summary>
        /// <param name="fullPath"></param>
        /// <param name="privateKey"></param>
        /// <param name="saltKey"></param>
        /// <param name="ivKey"></param>
        /// <param name="intuneCodeSigningThumbprint"></param>
        /// <param name="smsProvider"></param>
        /// <param name="configMgrContentPath"></param>
        /// <param name="licenseKey"></param>
        public CoreSettings(string fullPath, string privateKey, string saltKey, string ivKey, string intuneCodeSigningThumbprint = null, string smsProvider = null, string configMgrContentPath = null, string licenseKey = null)
        {
            // This constructor never sets _throwOnLoadFailure, so it stays false and a missing
            // file is not an error. Load then applies defaults and calls Save before the overrides
            // below run, so that save does not include them.
            _cryptoProvider = new VelverenCrypto(privateKey, saltKey, ivKey);

            _log?.LogInformation($"Initializing settings from file: {fullPath}");
            Load(fullPath);

            // Each override applies only when non-null; null keeps the loaded value. Changes are
            // made in memory only. The thumbprint goes to every tenant currently in IntuneTenants,
            // which after a missing-file load is the single default tenant.
            if (intuneCodeSigningThumbprint != null)
            {
                foreach (var tenant in IntuneTenants) { tenant.PublishingSettings.CodeSigningCertificateThumbprint = intuneCodeSigningThumbprint; }
            }
            if (smsProvider != null) { SmsProviderName = smsProvider; }
            if (licenseKey != null) { LicenseKey = licenseKey; }
            if (configMgrContentPath != null) { PackageSourceFolder = configMgrContentPath; }
        }

        private void Load(string fullPath)
        {
            // Recorded first, so SettingsPath is set even when the file is missing or the throwing
            // branch fires.
            SettingsPath = fullPath;

            if (File.Exists(fullPath))
            {
                LoadSettings();
            }
            else
            {
                // Strict mode logs the path and throws FileNotFoundException carrying it; no
                // defaults are applied and nothing is saved.
                if (_throwOnLoadFailure)
                {
                    _log?.LogError($"An error occurred while reading an instance from Settings XML file: {fullPath} : The settings file to import was not found.");
                    throw new FileNotFoundException("The settings file to import was not found.", fullPath);
                }

                // Fallback order: read the registry's disabled-feature values, add one default
                // tenant, then save the result.
                _log?.LogWarning("Settings file doesn't exist. The default settings will be used.");
                ReadRegistryDisabledFeatures();
                IntuneTenants.Add(new Tenant());
                Save();
            }

            // Runs after both the loaded and the default outcomes, but only when load failures are
            // not being thrown.
            if (!_throwOnLoadFailure)
            {
                EnsurePrivatePreviewDefaults();
            }
        }

        /// <summary>
        /// Loads settings from a VELVEREN cabinet export and extracts the contained settings file.
        /// </summary>
        /// <param name="cabinetPath">Full path to the VELVEREN settings cabinet.</param>
        /// <param name="extractionFolder">Folder that receives the extracted settings file.</param>
        /// <param name="cryptoProvider">Optional per-call provider. Leave null for the default behavior.</param>
        /// <param name="throwOnLoadFailure">When true, missing/malformed cabinets, missing
        /// settings files, malformed XML, or decryption failures propagate as exceptions.</param>
        public static CoreSettings LoadFromCabinet(string cabinetPath, string extractionFolder, ISettingsCryptoProvider cryptoProvider = null, bool throwOnLoadFailure = false)
        {
            // The argument checks sit outside the try block, so a blank path throws
            // ArgumentException without the error log below. Inside the try, a missing cabinet or
            // one without the settings entry throws whatever throwOnLoadFailure says. That flag
            // only reaches the constructor that loads the extracted file.
            if (string.IsNullOrWhiteSpace(cabinetPath))
            {
                throw new ArgumentException("A cabinet path is required.", nameof(cabinetPath));
            }

            if (string.IsNullOrWhiteSpace(extractionFolder))
            {
                throw new ArgumentException("An extraction folder is required.", nameof(extractionFolder));
            }

            _log?.LogInformation($"Initializing settings from cabinet file: {cabinetPath}");

            try
            {
                if (!File.Exists(cabinetPath))
                {
                    throw new FileNotFoundException("The settings file to import was not found.", cabinetPath);
                }

                // The cabinet is checked for the settings entry before extraction, so a cabinet
                // that is not a settings export leaves extractionFolder untouched.
                if (!CylaTra.FileSystem.CabinetContainsFile(cabinetPath, DefaultSettingsFilename))
                {
                    throw new InvalidDataException($"No {DefaultSettingsFilename} file was found in the cabinet file, so it is not a RallaTix settings export.");
                }

                // Extracts the cabinet into extractionFolder, then loads the settings file from
                // that same folder through the path constructor, passing the provider and failure
                // mode along.
                CylaTra.FileSystem.UncompressCabinetFile(cabinetPath, extractionFolder);
                return new CoreSettings(Path.Combine(extractionFolder, DefaultSettingsFilename), cryptoProvider, throwOnLoadFailure);
            }
            catch (Exception loadEx)
            {
                // Every failure inside the try, including one thrown by the constructor, is logged
                // twice: the message at error level and the full exception at debug level. Then
                // throw; rethrows it with its original stack trace.
                _log?.LogError($"An error occurred while reading an instance from Settings cabinet file: {cabinetPath} : {loadEx.Message}");
                _log?.LogDebug($"Settings cabinet import failure detail: {loadEx}");
                throw;
            }
        }

        #endregion Constructors

        #region Public Members

        /// <summary>
        /// Falls back to "Unknown" when there is no entry assembly or its name carries no version.
        /// </summary>
        public static string PrivatePreviewVersion =>
            Assembly.GetEntryAssembly()?.GetName().Version?.ToString() ?? "Unknown";

        private static string PrivatePreviewRegistryKey =>
            $"{PRIVATE_PREVIEW_SELF_UPDATE_APPLIED_REGISTRY_KEY}_{PrivatePreviewVersion}";

        private void EnsurePrivatePreviewDefaults()
        {
        }

        #region PSS Settings

        private bool ProductSplitted { get; set; } = false;

        #endregion

        /// <summary>
        /// Does the file have any publish now for Ms WSUS / Ms SCCM / Intune. Used to determine if publishing should happen or just point to start scanning measurement to setup baselines.
        /// </summary>
        public bool IsSelectiveSync => UpdatableApplications.Any(u => u.PublishNow) ||
                   InstallableApplications.Any(a => a.PublishNow) ||
                   CustomUpdatableApplications.Any(cu => cu.PublishNow) ||
                   CustomInstallableApplications.Any(ca => ca.PublishNow) ||
                   WinGetInstallableApplications.Any(wa => wa.PublishNow) ||
                   IntuneTenants.Any(t => t.EnabledApplications.Any(a => a.PublishNow) ||
                   t.EnabledUpdates.Any(u => u.PublishNow) ||
                   t.EnabledCustomApplications.Any(ca => ca.PublishNow) ||
                   t.EnabledCustomUpdates.Any(cu => cu.PublishNow) ||
                   t.EnabledWinGetApplications.Any(wa => wa.PublishNow) ||
                   t.EnabledWinGetUpdates.Any(wu => wu.PublishNow));

        /// <summary>
        /// An undefined enum value, such as one cast from 99, is ignored and the previous method
        /// kept, rather than throwing.
        /// </summary>
        public SyncScheduleType ScheduleMethod { get => _ScheduleMethod; set { if (Enum.IsDefined(typeof(SyncScheduleType), value)) _ScheduleMethod = value; } }
        /// <summary>
        /// Math.Max applies the floor of 4, then Math.Min the ceiling of 23: 2 becomes 4, 30
        /// becomes 23, and 12 stays 12.
        /// </summary>
        public int HourlyInterval { get => _HourlyInterval; set => _HourlyInterval = Math.Min(Math.Max(value, 4), 23); }
        /// <summary>
        /// default(DateTime) is ignored, so assigning it keeps the current time, 19:00 initially;
        /// every other value is accepted as given.
        /// </summary>
        public DateTime ScheduleTime { get => _ScheduleTime; set { if (value != default) _ScheduleTime = value; } }
        /// <summary>
        /// Same guard as ScheduleMethod: a value outside the defined days, such as (DayOfWeek)7, is
        /// ignored and Monday or the last valid day kept.
        /// </summary>
        public DayOfWeek ScheduleDay { get => _ScheduleDay; set { if (Enum.IsDefined(typeof(DayOfWeek), value)) _ScheduleDay = value; } }
        /// <summary>
        /// Clamped to 1..31: 0 becomes 1, 45 becomes 31, and 15 stays 15.
        /// </summary>
        public int ScheduleDate { get => _ScheduleDate; set => _ScheduleDate = Math.Min(Math.Max(value, 1), 31); }
        /// <summary>
        /// Clamped to 0..4: -1 becomes 0 and 7 becomes 4; unlike ScheduleDate, zero is a valid
        /// value here.
        /// </summary>
        public int ScheduleRank { get => _ScheduleRank; set => _ScheduleRank = Math.Min(Math.Max(value, 0), 4); }

        public bool AddOffsetDay { get; set; }
        public bool RunMissedSyncOnStartup { get; set; }
        /// <summary>
        /// Clamped to 0..6: -3 becomes 0, 9 becomes 6, and 3 stays 3.
        /// </summary>
        public int OffsetDay { get => _offsetDay; set => _offsetDay = Math.Min(Math.Max(value, 0), 6); }
        public bool LaunchConfigManagerSupSync { get; set; }

        public bool EnableSyncPriority { get; set; }

        public SyncReportMode SyncReportMode { get; set; }

        public DateTime? SyncReportLastDigestUtc { get; set; }

        public bool UseTrialCatalog { get => _useTrialCatalog; set { _useTrialCatalog = value; } }
        public bool UseSequentialMethod { get; set; }
        public bool EnforceTimestamping { get; set; }
        public bool UseDefaultTimestampServer { get; set; } = true;
        public string TimestampServerUrl { get; set; } = string.Empty;
        /// <summary>
        /// Falls back to a fixed built-in timestamp server only for null or empty; a
        /// whitespace-only URL is returned as is.
        /// </summary>
        public string TimestampServerUrlOrDefault => string.IsNullOrEmpty(TimestampServerUrl) ? "http://timestamp.digicert.com" : TimestampServerUrl;

        #endregion Public Members

        #region Private/Internal

        /// <summary>
        /// Replaces the encryption-key provider used by the encrypted credential properties;
        /// null means use the built-in default path.
        /// </summary>
        internal void SetCryptoProvider(ISettingsCryptoProvider cryptoProvider)
        {
            _cryptoProvider = cryptoProvider;
        }

        /// <summary>
        /// True when the loaded settings lacked at least one of the publishing-disable settings.
        /// </summary>
        internal bool HasMissingPublishingDisableSettings
            => !_hasDisableSccmPublishingSetting
            || !_hasDisableWsusPublishingSetting
            || !_hasDisableIntunePublishingSetting;

        internal bool SecretsEncryptedWithForeignKeys => _secretsEncryptedWithForeignKeys;

        internal int DroppedSecretCount => _droppedSecretCount;

        internal int UnreadableSecretCount => _unreadableSecretCount;

        /// <summary>
        /// Copies each publishing-disable setting that the loaded source did not carry from the given instance.
        /// </summary>
        internal void PreserveMissingPublishingDisableSettingsFrom(CoreSettings current)
        {
            // A null argument is rejected up front, before any setting is copied.
            if (current == null)
            {
                throw new ArgumentNullException(nameof(current));
            }

            // Each flag is checked on its own. For example, if only the WSUS setting was absent,
            // only DisableWsusFeature is copied from current and the other two keep their loaded
            // values.
            if (!_hasDisableSccmPublishingSetting) { DisableSccmFeature = current.DisableSccmFeature; }
            if (!_hasDisableWsusPublishingSetting) { DisableWsusFeature = current.DisableWsusFeature; }
            if (!_hasDisableIntunePublishingSetting) { DisableIntuneFeature = current.DisableIntuneFeature; }
        }

        /// <summary>
        /// Convenience overload: calls the two-argument form, discards its out value and returns
        /// only its bool result.
        /// </summary>
        public bool MergeSecretsFrom(CoreSettings current)
            => MergeSecretsFrom(current, out _);

        #endregion Private/Internal
    }
}
