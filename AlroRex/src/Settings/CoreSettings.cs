/*
 * Holds the application's persisted configuration as one serializable object: sync schedule, WSUS,
 * ConfigMgr, Intune, email, messaging, branding and cloud options, most with a default set where
 * they are declared. Apart from the parameterless constructor, which only adds one default tenant,
 * construction goes through loading. The path constructors call Load, which reads the file or,
 * when it is absent, builds defaults and calls Save. The stream constructors call LoadFromStream,
 * and LoadFromCabinet extracts an archive and then uses the path constructor. Several setters
 * clamp or reject values, so the schedule fields stay in range whatever source supplied them.
 */
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Reflection;
using System.Threading;
using AlroRex.Crypto;
using AlroRex.Reporting;
using TallaLin.Implementations;
using static PelbeFen.Enums;
using CylaTra;
using TordeNia;
using TordeNia.ConfigMgr;
using TordeNia.Intune;
using velveren.Logger;
using velveren.Logger.Extensions;

namespace AlroRex.Settings
{
    [Serializable]
    public partial class CoreSettings : evlaDex.Shared.Models.Model<CoreSettings>
    {
        private bool _trailingBackupScheduled;
        private long _settingsSaveVersion;
        /// <summary>
        /// 300 seconds, so backups of settings saves are spaced at least five minutes apart by
        /// default.
        /// </summary>
        private const int DEFAULT_SETTINGS_BACKUP_MIN_INTERVAL_SECONDS = 300;
        private bool _timestampServerUrlRestored;
        private bool _intuneAdrRestored;
        /// <summary>
        /// Public so code outside the class can read and write the same registry value name.
        /// </summary>
        public const string INTUNE_ADR_RESTORE_REGISTRY_KEY = "IntuneAdrRestoreCompleted";
        public const string INTUNE_ADR_CLASSIFICATION_RESTORE_REGISTRY_KEY = "IntuneAdrClassificationRestoreCompleted";
        /// <summary>
        /// Shared by every instance and null until ConfigureLogger runs; every call site uses the
        /// null-conditional operator, so logging is silently skipped rather than failing before
        /// configuration.
        /// </summary>
        private static VelverenLogger _log;

        /// <summary>
        /// Internal so other types in the assembly can refer to the same attribute name.
        /// </summary>
        internal const string EncryptionVerifierAttributeName = "encryptionVerifier";
        private const string EncryptionVerifierVersionPrefix = "v1:";
        private const string EncryptionVerifierPlaintext = "RallaTix-Settings-Crypto-v1";

        /// <summary>
        /// May be null: the parameterless constructor sets it to null explicitly, and the optional
        /// constructor arguments default to null.
        /// </summary>
        private ISettingsCryptoProvider _cryptoProvider;
        /// <summary>
        /// When true, a missing settings file throws FileNotFoundException instead of falling back
        /// to defaults, and Load skips EnsurePrivatePreviewDefaults.
        /// </summary>
        private bool _throwOnLoadFailure;
        /// <summary>
        /// Set only by the internal stream constructor, before loading starts, and exposed
        /// read-only through SecretsEncryptedWithForeignKeys.
        /// </summary>
        private bool _secretsEncryptedWithForeignKeys;
        private int _droppedSecretCount;
        private int _unreadableSecretCount;

        public const string PRIVATE_PREVIEW_SELF_UPDATE_APPLIED_REGISTRY_KEY = "PrivatePreviewSelfUpdateDisabled";
        /// <summary>
        /// A const bool, so any branch on it is fixed when the code is compiled.
        /// </summary>
        public const bool IsPrivatePreviewBuild = false;

        public const int DefaultConfigApiPort = 9001;

        /// <summary>
        /// Swaps the shared registry provider and returns a scope whose disposal restores the
        /// previous one and releases the lock.
        /// </summary>
        internal static IDisposable UseRegistryProviderForTests(VelverenServiceRegistry provider)
        {
            if (provider == null)
                throw new ArgumentNullException(nameof(provider));

            // The lock is taken here and released only when the returned scope runs its callback.
            // A second caller therefore blocks until the first scope is disposed. Disposal must
            // happen on the same thread, because Monitor.Exit from another thread throws
            // SynchronizationLockException.
            Monitor.Enter(_registryProviderLock);
            // Captured so that disposing the scope puts back whatever provider was active before,
            // which also lets scopes unwind in reverse order.
            var previous = _velverenRegistryProvider;
            _velverenRegistryProvider = provider;
            return new RegistryProviderScope(() =>
            {
                _velverenRegistryProvider = previous;
                Monitor.Exit(_registryProviderLock);
            });
        }

        /// <summary>
        /// Wires the static logger used by all settings instances.
        /// </summary>
        public static void ConfigureLogger(AlroRex.Factories.ILoggerFactory loggerFactory)
        {
            // A null factory leaves _log null, which turns all logging in this class off.
            _log = loggerFactory?.CreateInstance(nameof(CoreSettings));
        }

        private readonly object _settingSaveLocker = new object();
        private readonly object _trailingBackupLock = new object();

        private string _encryptionVerifier = string.Empty;
        private bool _hasDisableSccmPublishingSetting = true;
        private bool _hasDisableWsusPublishingSetting = true;
        private bool _hasDisableIntunePublishingSetting = true;

        /// <summary>
        /// True when at least one of the three flags is false. All three start true, so a freshly
        /// constructed instance reports nothing missing.
        /// </summary>
        internal bool HasMissingPublishingDisableSettings =>
            !_hasDisableSccmPublishingSetting ||
            !_hasDisableWsusPublishingSetting ||
            !_hasDisableIntunePublishingSetting;

        internal bool SecretsEncryptedWithForeignKeys => _secretsEncryptedWithForeignKeys;
        internal int DroppedSecretCount => _droppedSecretCount;
        internal int UnreadableSecretCount => _unreadableSecretCount;

        /// <summary>
        /// Fills in only the publishing-disable switches whose flag is false, copying them from
        /// current. Flagged values are left untouched; for example, if only the WSUS flag is false,
        /// only DisableWsusFeature changes.
        /// </summary>
        internal void PreserveMissingPublishingDisableSettingsFrom(
            CoreSettings current)
        {
            if (current == null)
                throw new ArgumentNullException(nameof(current));

            if (!_hasDisableSccmPublishingSetting)
                DisableSccmFeature = current.DisableSccmFeature;

            if (!_hasDisableWsusPublishingSetting)
                DisableWsusFeature = current.DisableWsusFeature;

            if (!_hasDisableIntunePublishingSetting)
                DisableIntuneFeature = current.DisableIntuneFeature;
        }

        /// <summary>
        /// Convenience overload that discards the list returned through the out parameter and keeps
        /// only the boolean result.
        /// </summary>
        public bool MergeSecretsFrom(CoreSettings current)
        {
            return MergeSecretsFrom(current, out IReadOnlyList<string> _);
        }

        /// <summary>
        /// Accepts null and replaces any provider supplied through a constructor.
        /// </summary>
        internal void SetCryptoProvider(ISettingsCryptoProvider cryptoProvider)
        {
            _cryptoProvider = cryptoProvider;
        }

        internal ISettingsCryptoProvider CryptoProvider => _cryptoProvider;

        /// <summary>
        /// Load assigns this before checking whether the file exists, so it holds the path even
        /// when defaults are used. The stream constructors never assign it, so it stays empty for
        /// them.
        /// </summary>
        public string SettingsPath { get; set; } = string.Empty;

        /// <summary>
        /// Tracks the last observed sync schedule state (e.g., "Ready", "Running", "Paused").
        /// </summary>
        public string LastSyncSheduleState { get; set; } = string.Empty;

        private SyncScheduleType _ScheduleMethod = SyncScheduleType.Weekly;
        private int _HourlyInterval = 4;
        /// <summary>
        /// Only the default time of day, 19:00, matters here; the date part is the minimum DateTime
        /// date.
        /// </summary>
        private DateTime _ScheduleTime = new DateTime(1, 1, 1, 19, 0, 0);
        private DayOfWeek _ScheduleDay = DayOfWeek.Monday;
        private int _ScheduleDate = 1;
        private int _ScheduleRank = 1;

        public SyncScheduleType ScheduleMethod
        {
            get => _ScheduleMethod;
            set
            {
                // Undefined values are ignored and the previous method is kept; for example,
                // (SyncScheduleType)99 leaves the current value in place.
                if (Enum.IsDefined(typeof(SyncScheduleType), value))
                    _ScheduleMethod = value;
            }
        }

        public int HourlyInterval
        {
            get => _HourlyInterval;
            // Clamped to the range 4 to 23: assigning 2 stores 4, and assigning 30 stores 23.
            set => _HourlyInterval = Math.Min(Math.Max(value, 4), 23);
        }

        public DateTime ScheduleTime
        {
            get => _ScheduleTime;
            set
            {
                // Assigning default(DateTime) is ignored, so an unset value from a loader keeps
                // the 19:00 default.
                if (value != default(DateTime))
                    _ScheduleTime = value;
            }
        }

        public DayOfWeek ScheduleDay
        {
            get => _ScheduleDay;
            set
            {
                // DayOfWeek defines only 0 to 6, so a value such as (DayOfWeek)7 is ignored and
                // the previous day is kept.
                if (Enum.IsDefined(typeof(DayOfWeek), value))
                    _ScheduleDay = value;
            }
        }

        public int ScheduleDate
        {
            get => _ScheduleDate;
            // Clamped to 1 to 31 regardless of month length: 0 becomes 1, and 40 becomes 31.
            set => _ScheduleDate = Math.Min(Math.Max(value, 1), 31);
        }

        public int ScheduleRank
        {
            get => _ScheduleRank;
            // Clamped to 0 to 4: -1 becomes 0, and 9 becomes 4.
            set => _ScheduleRank = Math.Min(Math.Max(value, 0), 4);
        }

        public bool AddOffsetDay { get; set; }

        public bool RunMissedSyncOnStartup { get; set; }

        public int OffsetDay
        {
            get => _offsetDay;
            // Clamped to 0 to 6: -2 becomes 0, and 10 becomes 6.
            set => _offsetDay = Math.Min(Math.Max(value, 0), 6);
        }

        public bool LaunchConfigManagerSupSync { get; set; }

        public bool EnableSyncPriority { get; set; }

        public SyncReportMode SyncReportMode { get; set; }

        public DateTime? SyncReportLastDigestUtc { get; set; }

        public bool UseTrialCatalog
        {
            // The backing field is declared in the DEPRECATED / ERROR region and starts false.
            get => _useTrialCatalog;
            set => _useTrialCatalog = value;
        }

        public bool UseSequentialMethod { get; set; }

        public bool EnforceTimestamping { get; set; }

        /// <summary>
        /// Minimum advisory severity a WSUS update must have to be prioritized during a
        /// scheduled sync. Default <see cref="WsusSecurityRating.Critical"/>.
        /// </summary>
        public WsusSecurityRating SyncPriorityMinimumSeverity { get; set; } = WsusSecurityRating.Critical;
        /// <summary>
        /// Minimum number of CVE IDs required for a WSUS update to be prioritized during
        /// a scheduled sync. Default 1.
        /// </summary>
        public int SyncPriorityMinimumCveCount { get; set; } = 1;

        /// <summary>
        /// Per-day sync schedule entries.
        /// </summary>
        public List<SyncScheduleEntry> SyncSchedules { get; set; } = new List<SyncScheduleEntry>();

        /// <summary>
        /// Time of day for the daily Sync Report. Defaults to 08:00.
        /// </summary>
        public TimeSpan SyncReportDailyTime { get; set; } = new TimeSpan(8, 0, 0);

        private int _logMaxSize = 3;

        private int _logMaxCount = 5;

        public string LicenseKey { get; set; } = string.Empty;

        public bool UseDefaultTimestampServer { get; set; } = true;

        /// <summary>
        /// Custom timestamp server. Use <see cref="TimestampServerUrlOrDefault"/> for the effective value.
        /// </summary>
        public string TimestampServerUrl { get; set; } = string.Empty;

        /// <summary>
        /// Returns <see cref="TimestampServerUrl"/>, or the DigiCert timestamp server when it is empty.
        /// </summary>
        public string TimestampServerUrlOrDefault =>
            string.IsNullOrEmpty(TimestampServerUrl) ? "http://timestamp.digicert.com" : TimestampServerUrl;

        /// <summary>
        /// Falls back to "Unknown" when there is no entry assembly, as happens under an unmanaged
        /// host, or when its version is null.
        /// </summary>
        public static string PrivatePreviewVersion =>
            Assembly.GetEntryAssembly()?.GetName().Version?.ToString() ?? "Unknown";

        private static string PrivatePreviewRegistryKey =>
            "PrivatePreviewSelfUpdateDisabled_" + PrivatePreviewVersion;

        private bool ProductSplitted { get; set; }

        /// <summary>
        /// Short-circuits on the first item with PublishNow set, checking the top-level lists first
        /// and then every tenant's six lists. Empty lists give false. A null IntuneTenants, which
        /// its public setter allows, makes the LINQ Any call throw ArgumentNullException.
        /// </summary>
        public bool IsSelectiveSync =>
            UpdatableApplications.Any(u => u.PublishNow) ||
            InstallableApplications.Any(a => a.PublishNow) ||
            CustomUpdatableApplications.Any(cu => cu.PublishNow) ||
            CustomInstallableApplications.Any(ca => ca.PublishNow) ||
            WinGetInstallableApplications.Any(wa => wa.PublishNow) ||
            IntuneTenants.Any(t =>
                t.EnabledApplications.Any(a => a.PublishNow) ||
                t.EnabledUpdates.Any(u => u.PublishNow) ||
                t.EnabledCustomApplications.Any(ca => ca.PublishNow) ||
                t.EnabledCustomUpdates.Any(cu => cu.PublishNow) ||
                t.EnabledWinGetApplications.Any(wa => wa.PublishNow) ||
                t.EnabledWinGetUpdates.Any(wu => wu.PublishNow));

        #region WSUS

        //WSUS Settings Tab
        public string CveFilePath { get; set; } = string.Empty;
        /// <summary>
        /// The private setter means code outside the class can change the dictionary's contents but
        /// cannot replace the instance.
        /// </summary>
        public Dictionary<Guid, CvePatchInfo> CveToImport { get; private set; } = new Dictionary<Guid, CvePatchInfo>();

        public Dictionary<string, RightClickOptions> DefaultRightClickOptionsForWsus { get; set; } = new Dictionary<string, RightClickOptions>();

        public bool DeleteOnlyVELVERENUpdates { get; set; } = true;

        public bool EnableAutomaticCleanup { get; set; } = true;

        public bool EnableWsusUpdates { get; set; } = true;

        public bool RepublishedUpdatesAppendDatetime { get; set; } = true;

        public List<string> UnknownCVEs { get; set; } = new List<string>();

        /// <summary>
        /// Like the other SearchPattern lists, the reference can only be replaced inside this
        /// class; outside callers add and remove entries.
        /// </summary>
        public List<SearchPattern> UpdatableApplications { get; private set; } = new List<SearchPattern>();

        public List<SearchPattern> CustomUpdatableApplications { get; private set; } = new List<SearchPattern>();

        #endregion WSUS

        #region SCCM

        //SCCM Sync Tab
        public string ScanSccmDatabaseName { get; set; } = string.Empty;

        public string ScanSccmPassword { get; set; } = string.Empty;

        public string ScanSccmServerName { get; set; } = string.Empty;

        public string ScanSccmUsername { get; set; } = string.Empty;

        //SCCM Apps Tab
        public int AutoEnrollUpdatesThreshold { get; set; } = 1;
        public int AutoEnrollApplicationsThreshold { get; set; } = 1;

        public string DeviceCollection { get; set; } = string.Empty;

        public bool AllowAppTaskSequence { get; set; } = true;

        public Dictionary<string, RightClickOptions> DefaultRightClickOptionsForSccm { get; set; } = new Dictionary<string, RightClickOptions>();
        public Dictionary<string, RightClickOptions> DefaultRightClickOptionsForCustomSccm { get; set; } = new Dictionary<string, RightClickOptions>();

        public Dictionary<string, RightClickOptions> DefaultRightClickOptionsForWinGetSccm { get; set; } = new Dictionary<string, RightClickOptions>();

        //SCCM Options Tab
        public bool AllowDPFromSiteDefaultBoundary { get; set; } = true;

        public bool DistributeToAllDPs { get; set; } = true;

        /// <summary>
        /// The private setter keeps the list instance fixed for outside callers, who can only edit
        /// its entries.
        /// </summary>
        public List<SmsDistributionPointGroup> DpGroupList { get; private set; } = new List<SmsDistributionPointGroup>();

        public List<SearchPattern> InstallableApplications { get; private set; } = new List<SearchPattern>();

        public List<SearchPattern> CustomInstallableApplications { get; private set; } = new List<SearchPattern>();

        public List<SearchPattern> WinGetInstallableApplications { get; private set; } = new List<SearchPattern>();

        public string PackageSourceFolder { get; set; } = string.Empty;

        public bool SignDetectionScripts { get; set; } = true;

        /// <summary>
        /// Thumbprint of the ConfigMgr code-signing certificate.
        /// </summary>
        public string ConfigMgrCodeSigningCertificateThumbprint { get; set; } = string.Empty;

        /// <summary>
        /// Windows certificate store name holding the ConfigMgr code-signing certificate.
        /// Default "My".
        /// </summary>
        public string ConfigMgrCodeSigningCertificateStoreName { get; set; } = "My";

        //SCCM Site Server Connection
        public string SmsLogin { get; set; } = string.Empty;

        public string SmsPassword { get; set; } = string.Empty;

        public string SmsProviderName { get; set; } = string.Empty;

        //Folders
        public string ConsoleFolderPath { get; set; } = "Applications";

        #endregion SCCM

        #region Intune

        //Intune Authentication
        public string EncryptionKey { get; set; } = string.Empty;
        public string InitializationVector { get; set; } = string.Empty;
        public string _oAuthCertificateThumbprint { get; set; } = string.Empty;
        public string _oAuthCertificateStoreName { get; set; } = "My";
        public string _oAuthClientId = string.Empty;
        public string _oAuthClientSecret = string.Empty;

        public string _oAuthTenantId = string.Empty;

        // A list read as JSON (the Config API, its clients) replaces the constructor's default tenant instead of adding to it.
        [Newtonsoft.Json.JsonProperty(ObjectCreationHandling = Newtonsoft.Json.ObjectCreationHandling.Replace)]
        public List<Tenant> IntuneTenants { get; set; } = new List<Tenant>();

        public string _selectedExistingAppRegistration;

        #endregion Intune

        #region Email

        public string AdditionalEmailBodyText { get; set; } = string.Empty;
        public string EmailSubject { get; set; } = string.Empty;
        private bool _sendEmailReport;
        private bool _smtpUseTLS;
        private bool _useModernEmailReport;
        private string _smtpSender = string.Empty;
        private string _smtpRecipients = string.Empty;
        private string _smtpCCRecipients = string.Empty;
        private string _smtpServer = string.Empty;
        private int _smtpPort = 25;
        private string _smtpLogin = string.Empty;
        private string _smtpPassword = string.Empty;
        #endregion Email

        #region Messaging Provider Abstraction

        /// <summary>
        /// The active messaging provider for sync reports. <see cref="MessagingSystem.MSTeams"/> is the default.
        /// </summary>
        public MessagingSystem MessagingTarget { get; set; } = MessagingSystem.MSTeams;

        /// <summary>
        /// Incoming-webhook URLs that sync report notifications are sent to.
        /// </summary>
        public List<NotificationWebhook> NotificationWebhooks { get; set; } = new List<NotificationWebhook>();

        #endregion

        #region Branding

        /// <summary>
        /// Optional path to a logo image used in reports.
        /// </summary>
        public string CompanyLogoImagePath { get; set; } = string.Empty;

        /// <summary>
        /// Optional organization name used in reports.
        /// </summary>
        public string OrganizationName { get; set; } = string.Empty;

        #endregion

        #region Publishing History

        /// <summary>
        /// Location of the publishing history CSV file.
        /// </summary>
        public string PublishingHistoryCsvFileLocation { get; set; } = string.Empty;

        #endregion

        #region PubTaskSettings

        public string LocalContentRepository { get; set; } = string.Empty;

        public string AdditionalContentRepository { get; set; } = string.Empty;

        public int ScriptrunnerLogRetentionDays { get; set; } = 28;

        public bool IsScriptrunnerMsiMaxRuntimeEnabled { get; set; } = true;

        public int ScriptrunnerMsiMaxRuntime { get; set; } = 30;

        /// <summary>
        /// Location of the backup folder for configuration changes
        /// </summary>
        public string SettingsBackupFolder { get; set; } = string.Empty;

        public string SqlLogin { get; set; } = string.Empty;

        public string SqlPassword { get; set; } = string.Empty;

        public string TemporaryFolderLocation { get; set; } = "%Temp%";
        #endregion PubTaskSettings

        #region AppSettings

        public string LocalSdp { get; set; } = string.Empty;

        public string CustomSupportedProducts { get; set; } = string.Empty;

        #endregion AppSettings

        #region Custom Catalog

        public string CloudApiKey { get; set; } = string.Empty;

        #endregion Custom Catalog

        #region Cloud URLs

        /// <summary>
        /// Every service endpoint starts at the same CloudBaseUrl but can be overridden separately,
        /// so a single endpoint can be redirected while the rest keep the shared base.
        /// </summary>
        public string CatalogApiBaseUrl { get; set; } = CloudBaseUrl;
        public string GeoApiBaseUrl { get; set; } = CloudBaseUrl;
        public string MigrationApiBaseUrl { get; set; } = CloudBaseUrl;
        public string SettingsApiBaseUrl { get; set; } = CloudBaseUrl;
        public string StorageApiBaseUrl { get; set; } = CloudBaseUrl;
        public string StorageUploadApiBaseUrl { get; set; } = CloudBaseUrl;
        public string UsersApiBaseUrl { get; set; } = CloudBaseUrl;

        #endregion Cloud URLs

        #region Known App Client Ids

        public string AadClientId { get; set; } = "00000000-0000-0000-0000-000000000000";
        public string AadUserImpersonationScope { get; set; } = "http://tenant.example/cloud-prod/user_impersonation";

        #endregion Known App Client Ids

        #region Cloud Config Synced Values

        public string CustomerId { get; set; } = string.Empty;
        public string PublicKey1 { get; set; } = string.Empty;
        public string PublicKey2 { get; set; } = string.Empty;
        public string ConnectionName { get; set; } = string.Empty;

        #endregion Cloud Config Synced Values

        /// <summary>
        /// Readonly sets: the references are fixed for the object's lifetime, and only their
        /// contents can change.
        /// </summary>
        private readonly HashSet<Guid> _legacyPriorityEnabledIds = new HashSet<Guid>();
        private readonly HashSet<Guid> _legacyPrioritySeverityIds = new HashSet<Guid>();
        private readonly HashSet<Guid> _legacyPriorityCveIds = new HashSet<Guid>();

        /// <summary>
        /// Loads immediately through Load. With throwOnLoadFailure false, a missing file yields
        /// defaults instead of an exception.
        /// </summary>
        public CoreSettings(string fullPath, ISettingsCryptoProvider cryptoProvider = null, bool throwOnLoadFailure = false)
        {
            _cryptoProvider = cryptoProvider;
            _throwOnLoadFailure = throwOnLoadFailure;
            _log?.LogInformation("Initializing settings from file: " + fullPath);
            Load(fullPath);
        }

        /// <summary>
        /// Unlike the path constructors, this reads through LoadFromStream, with the same throw
        /// flag passed along, and never sets SettingsPath.
        /// </summary>
        public CoreSettings(Stream stream, ISettingsCryptoProvider cryptoProvider = null, bool throwOnLoadFailure = false)
        {
            _cryptoProvider = cryptoProvider;
            _throwOnLoadFailure = throwOnLoadFailure;
            _log?.LogInformation("Initializing settings from stream");
            LoadFromStream(stream, throwOnLoadFailure);
        }

        /// <summary>
        /// The foreign-key flag is assigned before LoadFromStream runs, so the load sees it from
        /// the start.
        /// </summary>
        internal CoreSettings(Stream stream, ISettingsCryptoProvider cryptoProvider, bool throwOnLoadFailure, bool assumeSecretsUseForeignKeys)
        {
            _cryptoProvider = cryptoProvider;
            _throwOnLoadFailure = throwOnLoadFailure;
            _secretsEncryptedWithForeignKeys = assumeSecretsUseForeignKeys;
            _log?.LogInformation("Initializing settings from stream");
            LoadFromStream(stream, throwOnLoadFailure);
        }

        public CoreSettings()
        {
            _cryptoProvider = null;
            // Gives a default instance one tenant to configure. The JSON replace setting on
            // IntuneTenants keeps a deserialized list from ending up with this extra entry.
            IntuneTenants.Add(new Tenant());
        }

        /// <summary>
        /// Builds its own crypto provider from the three keys, loads, and then applies overrides.
        /// _throwOnLoadFailure stays false here, so a missing file falls back to defaults.
        /// </summary>
        public CoreSettings(string fullPath, string privateKey, string saltKey, string ivKey, string intuneCodeSigningThumbprint = null, string smsProvider = null, string configMgrContentPath = null, string licenseKey = null)
        {
            _cryptoProvider = new VelverenCrypto(privateKey, saltKey, ivKey);
            _log?.LogInformation("Initializing settings from file: " + fullPath);
            Load(fullPath);

            // Each override applies only when its argument is non-null; an empty string still
            // overwrites the loaded value.
            if (intuneCodeSigningThumbprint != null)
            {
                // The same thumbprint is written to every tenant's publishing settings, including
                // a default tenant added by Load when the file was missing.
                foreach (var tenant in IntuneTenants)
                    tenant.PublishingSettings.CodeSigningCertificateThumbprint = intuneCodeSigningThumbprint;
            }

            if (smsProvider != null)
                SmsProviderName = smsProvider;

            if (licenseKey != null)
                LicenseKey = licenseKey;

            if (configMgrContentPath != null)
                PackageSourceFolder = configMgrContentPath;
        }

        private void Load(string fullPath)
        {
            // Assigned first so that both the load branch and the default-and-Save branch work
            // with this path.
            SettingsPath = fullPath;
            if (File.Exists(fullPath))
            {
                LoadSettings();
            }
            else
            {
                // Strict mode throws before anything is modified, so no default tenant is added
                // and nothing is saved.
                if (_throwOnLoadFailure)
                {
                    _log?.LogError("An error occurred while reading an instance from Settings XML file: " + fullPath + " : The settings file to import was not found.");
                    throw new FileNotFoundException("The settings file to import was not found.", fullPath);
                }

                _log?.LogWarning("Settings file doesn't exist. The default settings will be used.");
                // The registry is consulted only on this fallback path; when the file exists, the
                // loaded file supplies the disabled-feature values.
                ReadRegistryDisabledFeatures();
                // Adds the one tenant a default configuration starts with, matching what the
                // parameterless constructor does.
                IntuneTenants.Add(new Tenant());
                Save();
            }

            // Skipped in strict mode, in both the found and the missing case.
            if (!_throwOnLoadFailure)
                EnsurePrivatePreviewDefaults();
        }

        /// <summary>
        /// Validates the arguments, confirms that the cabinet holds the expected settings file,
        /// extracts it, and then loads it through the path constructor.
        /// </summary>
        public static CoreSettings LoadFromCabinet(string cabinetPath, string extractionFolder, ISettingsCryptoProvider cryptoProvider = null, bool throwOnLoadFailure = false)
        {
            // These argument checks sit outside the try block, so their ArgumentException reaches
            // the caller without being logged.
            if (string.IsNullOrWhiteSpace(cabinetPath))
                throw new ArgumentException("A cabinet path is required.", nameof(cabinetPath));

            if (string.IsNullOrWhiteSpace(extractionFolder))
                throw new ArgumentException("An extraction folder is required.", nameof(extractionFolder));

            _log?.LogInformation("Initializing settings from cabinet file: " + cabinetPath);

            try
            {
                if (!File.Exists(cabinetPath))
                    throw new FileNotFoundException("The settings file to import was not found.", cabinetPath);

                // Checking the cabinet's contents before extracting means a cabinet without the
                // settings file is rejected without writing anything to extractionFolder.
                if (!FileSystem.CabinetContainsFile(cabinetPath, DefaultSettingsFilename))
                    throw new InvalidDataException("No " + DefaultSettingsFilename + " file was found in the cabinet file, so it is not a Northwind Updater settings export.");

                FileSystem.UncompressCabinetFile(cabinetPath, extractionFolder);
                // The provider and throw flag pass straight to the path constructor, so a strict
                // load of the extracted file behaves like a strict load of any other path.
                return new CoreSettings(Path.Combine(extractionFolder, DefaultSettingsFilename), cryptoProvider, throwOnLoadFailure);
            }
            catch (Exception ex)
            {
                // Only the message is logged at error level, while the full exception with its
                // stack goes to debug.
                _log?.LogError("An error occurred while reading an instance from Settings cabinet file: " + cabinetPath + " : " + ex.Message);
                _log?.LogDebug(string.Format("Settings cabinet import failure detail: {0}", ex));
                // A bare throw rethrows with the original stack trace after logging, so callers
                // see the underlying exception type.
                throw;
            }
        }

        private void EnsurePrivatePreviewDefaults()
        {
        }

        #region DEPRECATED / ERROR

        #region Intune

        /// <summary>
        /// Starts at GraphItemsPerPageDefault, which is 100 and lies inside the 20 to 999 range
        /// defined below.
        /// </summary>
        private int _graphItemsPerPage = GraphItemsPerPageDefault;

        private string _proxyUrl = string.Empty;

        private int _proxyPort = 8080;

        private string _proxyLogin = string.Empty;

        private string _proxyPassword = string.Empty;

        #endregion Intune

        private int _offsetDay;

        private bool _useTrialCatalog = false;

        private const int DefaultLogLimit = 10;

        private string _smsSiteId;

        /// <summary>
        /// Minimum Microsoft Graph page size (items per request).
        /// </summary>
        public const int GraphItemsPerPageMin = 20;

        /// <summary>
        /// Maximum Microsoft Graph page size.
        /// </summary>
        public const int GraphItemsPerPageMax = 999;

        /// <summary>
        /// Default Microsoft Graph page size.
        /// </summary>
        public const int GraphItemsPerPageDefault = 100;

        private ProxyMethods _proxyMethod;

        #endregion DEPRECATED / ERROR
    }
}
