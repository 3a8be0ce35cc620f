/*
 * Exposes advanced service settings from a CoreSettings model to a UI as bindable properties with
 * change notification and per-property validation. Most properties read and write the model
 * through the base wrapper's GetValue and SetValue. The three proxy flags are views over the
 * single Model.ProxyMethod value. The ARM and export flags live only in backing fields of this
 * wrapper. UpdateFrom copies a CoreSettings into the wrapper and ApplyTo writes the wrapper back
 * into one, filling empty folders with defaults built from the install directory. ValidateProperty
 * returns messages for one property name at a time and can create a default repository folder as a
 * side effect.
 */
using AlroRex.Settings;
using AlroRex.Net;
using PelbeFen;
using TorriLor;
using CylaTra;
using velveren.Logger;
using velveren.Logger.Extensions;
using System;
using System.Collections.Generic;
using System.IO;

namespace CalteVan.Wrapper

{
    public class AdvancedOptionsSettingWrapper : ModelWrapper<CoreSettings>
    {
        /// <summary>
        /// Folder names that the two Default...Repository properties append to
        /// ServiceInstallDirectory.
        /// </summary>
        public const string DefaultStagedContentFolderName = "StagedContent";
        public const string DefaultAdditionalContentFolderName = "AdditionalContent";

        /// <summary>
        /// Optional; when null, a failure to create a default folder is swallowed without any log
        /// entry.
        /// </summary>
        private readonly VelverenLogger? _logger;
        /// <summary>
        /// When true, folder validation checks only path syntax. It skips the Directory.Exists
        /// checks and never tries to create the default repositories.
        /// </summary>
        private readonly bool _isUiOnlyMode;
        /// <summary>
        /// ApplyTo writes this environment-variable token when TemporaryFolderLocation is empty.
        /// Validation expands such tokens with Environment.ExpandEnvironmentVariables before
        /// checking that the folder exists.
        /// </summary>
        private readonly string defaultTemporaryFolderLocation = "%Temp%";

        /// <summary>
        /// Set from FileSystem.GetInstallDirectory() in the constructor and never written to the
        /// model; both default repository paths are computed from it.
        /// </summary>
        private string _serviceInstallDirectory;
        /// <summary>
        /// These five flags exist only in the wrapper. UpdateFrom and ApplyTo neither read nor
        /// write them, so they keep their values across both calls.
        /// </summary>
        private bool _enableArm64Support;
        private bool _armPrivatePreview;
        private bool _exportWsusUpdates;
        private bool _exportConfigMgrApps;
        private bool _exportIntuneApps;
        private bool _exportIntuneUpdates;

        public AdvancedOptionsSettingWrapper(CoreSettings model, VelverenLogger? logger = null, bool isUiOnlyMode = false) : base(model)
        {
            _logger = logger;
            _isUiOnlyMode = isUiOnlyMode;
            _serviceInstallDirectory = FileSystem.GetInstallDirectory();
        }

        public string ServiceInstallDirectory
        {
            get => _serviceInstallDirectory;
            set
            {
                // The comparison ignores case, so changing "C:\Svc" to "c:\svc" raises no
                // notifications.
                if (string.Equals(_serviceInstallDirectory, value, StringComparison.OrdinalIgnoreCase))
                {
                    return;
                }

                _serviceInstallDirectory = value;
                RaisePropertyChanged(nameof(ServiceInstallDirectory));
                // The two default repository paths are computed from this value and have no
                // setters, so they are notified here.
                RaisePropertyChanged(nameof(DefaultLocalContentRepository));
                RaisePropertyChanged(nameof(DefaultAdditionalContentRepository));
            }
        }

        /// <summary>
        /// For example, with ServiceInstallDirectory "C:\Svc" on Windows this yields
        /// "C:\Svc\StagedContent". A blank install directory yields an empty string, which ApplyTo
        /// and validation treat as "no default".
        /// </summary>
        public string DefaultLocalContentRepository =>
            string.IsNullOrWhiteSpace(ServiceInstallDirectory)
                ? string.Empty
                : Path.Combine(ServiceInstallDirectory, DefaultStagedContentFolderName);

        public string DefaultAdditionalContentRepository =>
            string.IsNullOrWhiteSpace(ServiceInstallDirectory)
                ? string.Empty
                : Path.Combine(ServiceInstallDirectory, DefaultAdditionalContentFolderName);

        public bool DontUseProxy
        {
            get => Model.ProxyMethod == Enums.ProxyMethods.NoProxy;
            set
            {
                // Assigning false does nothing. To leave NoProxy, a caller must set
                // UseProxySettings or UseAuthentication instead.
                if (value)
                {
                    Model.ProxyMethod = Enums.ProxyMethods.NoProxy;
                    RaisePropertyChanged(nameof(DontUseProxy));
                    RaiseProxyFlagsChanged();
                }
            }
        }

        public bool UseProxySettings
        {
            get => Model.ProxyMethod == Enums.ProxyMethods.ExpliciteProxyWithoutAuth || Model.ProxyMethod == Enums.ProxyMethods.ExpliciteProxyWithAuth;
            // Turning the proxy on restores ExpliciteProxyWithAuth when authentication was already on, otherwise
            // it stores ExpliciteProxyWithoutAuth.
            set
            {
                if (value)
                {
                    Model.ProxyMethod = UseAuthentication ? Enums.ProxyMethods.ExpliciteProxyWithAuth : Enums.ProxyMethods.ExpliciteProxyWithoutAuth;
                }
                else
                {
                    Model.ProxyMethod = Enums.ProxyMethods.NoProxy;
                }

                RaisePropertyChanged(nameof(UseProxySettings));
                RaiseProxyFlagsChanged();
            }
        }

        public bool UseAuthentication
        {
            get => Model.ProxyMethod == Enums.ProxyMethods.ExpliciteProxyWithAuth;
            // Turning authentication on while the proxy is off still stores NoProxy, so
            // authentication alone never enables a proxy. Turning it off keeps the proxy on,
            // downgraded from ExpliciteProxyWithAuth to ExpliciteProxyWithoutAuth.
            set
            {
                if (value)
                {
                    Model.ProxyMethod = UseProxySettings ? Enums.ProxyMethods.ExpliciteProxyWithAuth : Enums.ProxyMethods.NoProxy;
                }
                else
                {
                    Model.ProxyMethod = UseProxySettings ? Enums.ProxyMethods.ExpliciteProxyWithoutAuth : Enums.ProxyMethods.NoProxy;
                }

                RaisePropertyChanged(nameof(UseAuthentication));
                RaiseProxyFlagsChanged();
            }
        }

        /// <summary>
        /// All three flags derive from the one ProxyMethod value, so any write to it can change
        /// every flag the UI shows.
        /// </summary>
        private void RaiseProxyFlagsChanged()
        {
            RaisePropertyChanged(nameof(DontUseProxy));
            RaisePropertyChanged(nameof(UseProxySettings));
            RaisePropertyChanged(nameof(UseAuthentication));
        }

        /// <summary>
        /// Read and written through the base wrapper; ApplyTo trims it and ProxyUrl validation
        /// checks the trimmed form.
        /// </summary>
        public string ProxyUrl
        {
            get => GetValue<string>();
            set => SetValue(value);
        }

        public int ProxyPort
        {
            get => GetValue<int>();
            set => SetValue(value);
        }

        public string ProxyLogin
        {
            get => GetValue<string>();
            set => SetValue(value);
        }

        public string ProxyPassword
        {
            get => GetValue<string>();
            set => SetValue(value);
        }

        public string LocalContentRepository
        {
            get => GetValue<string>();
            set => SetValue(value);
        }

        public string AdditionalContentRepository
        {
            get => GetValue<string>();
            set => SetValue(value);
        }

        public bool DeleteLocalContentFile
        {
            get => GetValue<bool>();
            set => SetValue(value);
        }

        public bool UseLocalContentRepositoryAsPrimarySource
        {
            get => GetValue<bool>();
            set => SetValue(value);
        }

        public int ScriptrunnerLogRetentionDays
        {
            get => GetValue<int>();
            set => SetValue(value);
        }

        public bool IsScriptrunnerMsiMaxRuntimeEnabled
        {
            get => GetValue<bool>();
            set => SetValue(value);
        }

        public int ScriptrunnerMsiMaxRuntime
        {
            get => GetValue<int>();
            set => SetValue(value);
        }

        public string SettingsBackupFolder
        {
            get => GetValue<string>();
            set => SetValue(value);
        }

        public string TemporaryFolderLocation
        {
            get => GetValue<string>();
            set => SetValue(value);
        }

        public bool DisableSccmFeature
        {
            get => GetValue<bool>();
            set => SetValue(value);
        }

        public bool DisableWsusFeature
        {
            get => GetValue<bool>();
            set => SetValue(value);
        }

        public bool DisableIntuneFeature
        {
            get => GetValue<bool>();
            set => SetValue(value);
        }

        public bool RetainIntuneEncryptionInfo
        {
            get => GetValue<bool>();
            set => SetValue(value);
        }

        public int GraphItemsPerPage
        {
            get => GetValue<int>();
            set => SetValue(value);
        }

        public bool UseDefaultTimestampServer
        {
            get => GetValue<bool>();
            set
            {
                // The flag is stored before the URL is overwritten. Setting false leaves the
                // current TimestampServerUrl unchanged.
                SetValue(value);

                if (value)
                {
                    // A fixed default server. UpdateFrom relies on this assignment and copies the
                    // source URL only when the default is off.
                    TimestampServerUrl = "http://timestamp.digicert.com";
                }
            }
        }

        public bool EnforceTimestamping
        {
            get => GetValue<bool>();
            set => SetValue(value);
        }

        public bool EnableArm64Support
        {
            get => _enableArm64Support;
            set => SetProperty(ref _enableArm64Support, value);
        }

        public bool ArmPrivatePreview
        {
            get => _armPrivatePreview;
            set => SetProperty(ref _armPrivatePreview, value);
        }

        public string TimestampServerUrl
        {
            get => GetValue<string>();
            set => SetValue(value);
        }

        public bool ExportWsusUpdates
        {
            get => _exportWsusUpdates;
            set
            {
                // The callback runs only when SetProperty returns true, which is also the case for
                // the other three export flags.
                if (SetProperty(ref _exportWsusUpdates, value))
                {
                    OnExportFlagsChanged?.Invoke();
                }
            }
        }

        public bool ExportConfigMgrApps
        {
            get => _exportConfigMgrApps;
            set
            {
                if (SetProperty(ref _exportConfigMgrApps, value))
                {
                    OnExportFlagsChanged?.Invoke();
                }
            }
        }

        public bool ExportIntuneApps
        {
            get => _exportIntuneApps;
            set
            {
                if (SetProperty(ref _exportIntuneApps, value))
                {
                    OnExportFlagsChanged?.Invoke();
                }
            }
        }

        public bool ExportIntuneUpdates
        {
            get => _exportIntuneUpdates;
            set
            {
                if (SetProperty(ref _exportIntuneUpdates, value))
                {
                    OnExportFlagsChanged?.Invoke();
                }
            }
        }

        /// <summary>
        /// A single optional callback shared by all four export flags; null means no one is told,
        /// and it receives no hint of which flag changed.
        /// </summary>
        public Action? OnExportFlagsChanged { get; set; }

        /// <summary>
        /// Copies model-backed settings from source into the wrapper through the property setters,
        /// so each assignment raises its own notification. A null source is ignored.
        /// </summary>
        public void UpdateFrom(CoreSettings source)
        {
            if (source is null)
            {
                return;
            }

            // The order of the setter calls matters because the UseProxySettings setter reads
            // UseAuthentication to choose between ExpliciteProxyWithoutAuth and ExpliciteProxyWithAuth. For ExpliciteProxyWithoutAuth, authentication
            // is cleared first so that turning on the proxy then stores ExpliciteProxyWithoutAuth rather than
            // ExpliciteProxyWithAuth. For ExpliciteProxyWithAuth, the proxy is turned on first, because the UseAuthentication
            // setter leaves the method at NoProxy while the proxy is off. An unknown ProxyMethod
            // value matches no case and leaves the current flags unchanged.
            switch (source.ProxyMethod)
            {
                case Enums.ProxyMethods.NoProxy:
                    // A single assignment suffices because the DontUseProxy setter stores NoProxy
                    // whatever the previous flags were.
                    DontUseProxy = true;
                    break;
                case Enums.ProxyMethods.ExpliciteProxyWithoutAuth:
                    UseAuthentication = false;
                    UseProxySettings = true;
                    break;
                case Enums.ProxyMethods.ExpliciteProxyWithAuth:
                    UseProxySettings = true;
                    UseAuthentication = true;
                    break;
            }

            // Values are copied as given; trimming and empty-value fallbacks happen only in
            // ApplyTo.
            ProxyUrl = source.ProxyUrl;
            ProxyPort = source.ProxyPort;
            ProxyLogin = source.ProxyLogin;
            ProxyPassword = source.ProxyPassword;
            LocalContentRepository = source.LocalContentRepository;
            AdditionalContentRepository = source.AdditionalContentRepository;
            DeleteLocalContentFile = source.DeleteLocalContentFile;
            UseLocalContentRepositoryAsPrimarySource = source.UseLocalContentRepositoryAsPrimarySource;
            ScriptrunnerLogRetentionDays = source.ScriptrunnerLogRetentionDays;
            SettingsBackupFolder = source.SettingsBackupFolder;
            TemporaryFolderLocation = source.TemporaryFolderLocation;
            IsScriptrunnerMsiMaxRuntimeEnabled = source.IsScriptrunnerMsiMaxRuntimeEnabled;
            ScriptrunnerMsiMaxRuntime = source.ScriptrunnerMsiMaxRuntime;
            DisableSccmFeature = source.DisableSccmFeature;
            DisableWsusFeature = source.DisableWsusFeature;
            DisableIntuneFeature = source.DisableIntuneFeature;
            RetainIntuneEncryptionInfo = source.RetainIntuneEncryptionInfo;
            GraphItemsPerPage = source.GraphItemsPerPage;
            // This runs before the URL copy below, because its setter may replace
            // TimestampServerUrl with the default server.
            UseDefaultTimestampServer = source.UseDefaultTimestampServer;
            EnforceTimestamping = source.EnforceTimestamping;

            // With the default server on, the URL set by the UseDefaultTimestampServer setter is
            // kept and the source URL is dropped.
            if (!UseDefaultTimestampServer)
            {
                TimestampServerUrl = source.TimestampServerUrl;
            }
        }

        /// <summary>
        /// Writes the wrapper's current values into target, normalizing a few of them on the way. A
        /// null target is ignored. The ARM and export flags are not written.
        /// </summary>
        public void ApplyTo(CoreSettings target)
        {
            if (target is null)
            {
                return;
            }

            // The branches are checked in this order, so authentication only counts when the proxy
            // is on.
            if (DontUseProxy)
            {
                target.ProxyMethod = Enums.ProxyMethods.NoProxy;
            }
            else if (UseProxySettings && UseAuthentication)
            {
                target.ProxyMethod = Enums.ProxyMethods.ExpliciteProxyWithAuth;
            }
            else if (UseProxySettings)
            {
                target.ProxyMethod = Enums.ProxyMethods.ExpliciteProxyWithoutAuth;
            }
            else
            {
                // Reached only when ProxyMethod matches none of the three known values; such a
                // value is written out as NoProxy.
                target.ProxyMethod = Enums.ProxyMethods.NoProxy;
            }

            // Surrounding whitespace is removed, so " proxy:8080 " is stored as "proxy:8080"; null
            // becomes an empty string.
            target.ProxyUrl = ProxyUrl?.Trim() ?? string.Empty;
            target.ProxyPort = ProxyPort;
            target.ProxyLogin = ProxyLogin;
            target.ProxyPassword = ProxyPassword;
            // An empty repository falls back to its default. With install directory "C:\Svc", the
            // value "" is written as "C:\Svc\StagedContent". If the install directory is blank as
            // well, an empty string is written.
            target.LocalContentRepository = !string.IsNullOrEmpty(LocalContentRepository) ? LocalContentRepository : DefaultLocalContentRepository;
            target.AdditionalContentRepository = !string.IsNullOrEmpty(AdditionalContentRepository) ? AdditionalContentRepository : DefaultAdditionalContentRepository;
            target.DeleteLocalContentFile = DeleteLocalContentFile;
            target.UseLocalContentRepositoryAsPrimarySource = UseLocalContentRepositoryAsPrimarySource;
            target.ScriptrunnerLogRetentionDays = ScriptrunnerLogRetentionDays;
            target.IsScriptrunnerMsiMaxRuntimeEnabled = IsScriptrunnerMsiMaxRuntimeEnabled;
            target.ScriptrunnerMsiMaxRuntime = ScriptrunnerMsiMaxRuntime;
            // Only null is changed here, to an empty string, so the target never receives null; an
            // empty backup folder stays empty.
            target.SettingsBackupFolder = !string.IsNullOrEmpty(SettingsBackupFolder) ? SettingsBackupFolder : string.Empty;
            // An empty value is written as the literal "%Temp%", not an expanded path.
            target.TemporaryFolderLocation = !string.IsNullOrEmpty(TemporaryFolderLocation) ? TemporaryFolderLocation : defaultTemporaryFolderLocation;
            target.DisableSccmFeature = DisableSccmFeature;
            target.DisableWsusFeature = DisableWsusFeature;
            target.DisableIntuneFeature = DisableIntuneFeature;
            target.RetainIntuneEncryptionInfo = RetainIntuneEncryptionInfo;
            target.GraphItemsPerPage = GraphItemsPerPage;
            target.UseDefaultTimestampServer = UseDefaultTimestampServer;
            target.EnforceTimestamping = EnforceTimestamping;
            // A null URL is written as an empty string.
            target.TimestampServerUrl = TimestampServerUrl ?? string.Empty;
        }

        /// <summary>
        /// Best-effort creation of the default Local Content Repository. The service re-creates it on
        /// save, so a failure (e.g. missing permissions) is only logged at debug level.
        /// </summary>
        private void TryCreateDefaultLocalContentRepository()
        {
            var defaultFolder = DefaultLocalContentRepository;
            if (string.IsNullOrEmpty(defaultFolder))
            {
                return;
            }

            try
            {
                FileSystem.CreateFolder(defaultFolder);
            }
            catch (Exception ex)
            {
                _logger?.LogDebug($"Could not create the default Local Content Repository folder '{defaultFolder}' from the UI: {ex.Message}. It is created by the RallaTix Publishing Service when the settings are saved.");
            }
        }

        /// <summary>
        /// Same as TryCreateDefaultLocalContentRepository, for the Additional Content Repository:
        /// it skips an empty default path, and a failure to create the folder is logged at debug
        /// level only.
        /// </summary>
        private void TryCreateDefaultAdditionalContentRepository()
        {
            var defaultFolder = DefaultAdditionalContentRepository;
            if (string.IsNullOrEmpty(defaultFolder))
            {
                return;
            }

            try
            {
                FileSystem.CreateFolder(defaultFolder);
            }
            catch (Exception ex)
            {
                _logger?.LogDebug($"Could not create the default Additional Content Repository folder '{defaultFolder}' from the UI: {ex.Message}. It is created by the RallaTix Publishing Service when the settings are saved.");
            }
        }

        /// <summary>
        /// This is an iterator, so no check runs until the result is enumerated. Folder creation
        /// happens during enumeration, not when the method is called. A property name with no case
        /// yields no messages.
        /// </summary>
        protected override IEnumerable<string> ValidateProperty(string propertyName)
        {
            switch (propertyName)
            {
                case nameof(GraphItemsPerPage):
                    // Both bounds are inclusive: 20 and 999 pass, 19 and 1000 fail.
                    if (GraphItemsPerPage < 20 || GraphItemsPerPage > 999)
                    {
                        yield return $"Graph Items Per Page must be between {20} and {999}.";
                    }
                    break;
                case nameof(TimestampServerUrl):
                    {
                        // When this condition holds, one message is returned and the connection
                        // test below is skipped.
                        if (UseDefaultTimestampServer == false && string.IsNullOrWhiteSpace(TimestampServerUrl) || !TimestampServerUrl.IsUrl())
                        {
                            yield return "Please verify the Timestamp server URL.";
                            break;
                        }
                        // The URL is passed to NetUtil.TestHttpConnectionToTimestampServer as a
                        // Uri, and a false result gives the same message as the format check.
                        if (NetUtil.TestHttpConnectionToTimestampServer(new Uri(TimestampServerUrl)) == false)
                        {
                            yield return "Please verify the Timestamp server URL.";
                            break;
                        }
                        break;
                    }
                case nameof(ProxyUrl):
                    {
                        // With the proxy off, any Proxy URL is accepted without checks.
                        if (!UseProxySettings)
                        {
                            break;
                        }
                        // Trimmed exactly as ApplyTo trims it, so leading and trailing spaces
                        // never cause the spaces error below.
                        var proxyUrl = ProxyUrl?.Trim() ?? string.Empty;
                        var looksLikePacOrDat =
                            proxyUrl.EndsWith(".pac", StringComparison.InvariantCultureIgnoreCase) ||
                            proxyUrl.EndsWith(".dat", StringComparison.InvariantCultureIgnoreCase);
                        if (proxyUrl.Length == 0 || looksLikePacOrDat)
                        {
                            yield return "Please verify the Proxy URL.";
                            break;
                        }
                        // After trimming, only inner spaces or tabs reach this check, for example
                        // "proxy host:8080".
                        if (proxyUrl.IndexOf(' ') >= 0 || proxyUrl.IndexOf('\t') >= 0)
                        {
                            yield return "The Proxy URL cannot contain spaces.";
                            break;
                        }
                        break;
                    }
                case nameof(ProxyLogin):
                    // A login and password are only required when the proxy uses authentication,
                    // that is, under ExpliciteProxyWithAuth.
                    if (UseProxySettings && UseAuthentication && string.IsNullOrWhiteSpace(ProxyLogin))
                    {
                        // ProxyLogin and ProxyPassword are validated independently, so each
                        // missing value yields its own message.
                        yield return "Please verify the Proxy login.";
                    }
                    break;
                case nameof(ProxyPassword):
                    if (UseProxySettings && UseAuthentication && string.IsNullOrWhiteSpace(ProxyPassword))
                    {
                        yield return "Please verify the Proxy password.";
                    }
                    break;
                case nameof(LocalContentRepository):
                    // The checks run in order: an empty path, then an invalid path, then a missing
                    // folder. Only the first failure produces a message.
                    if (!string.IsNullOrEmpty(LocalContentRepository))
                    {
                        if (!FileSystem.IsValidFolderPath(LocalContentRepository))
                        {
                            yield return "Please specify a valid Local Content Repository folder path.";
                        }
                        else if (!_isUiOnlyMode && !Directory.Exists(Environment.ExpandEnvironmentVariables(LocalContentRepository)))
                        {
                            // A missing folder that equals the default path (compared without
                            // regard to case) is created quietly and produces no message. Any
                            // other missing folder produces only a warning.
                            if (!string.IsNullOrEmpty(DefaultLocalContentRepository) &&
                                LocalContentRepository.Equals(DefaultLocalContentRepository, StringComparison.OrdinalIgnoreCase))
                            {
                                TryCreateDefaultLocalContentRepository();
                            }
                            else
                            {
                                yield return "The Local Content Repository folder does not exist. Continuing will result in the creation of this folder.";
                            }
                        }
                    }
                    else
                    {
                        // An empty Local Content Repository is an error here, even though ApplyTo
                        // would fill in the default.
                        yield return "Local Content Repository folder cannot be empty";
                    }
                    break;
                case nameof(AdditionalContentRepository):
                    // Unlike the Local Content Repository, an empty Additional Content Repository
                    // produces no message.
                    if (!string.IsNullOrEmpty(AdditionalContentRepository))
                    {
                        if (!FileSystem.IsValidFolderPath(AdditionalContentRepository))
                        {
                            yield return "Please specify a valid Additional Content Repository folder path.";
                        }
                        else if (!_isUiOnlyMode && !Directory.Exists(Environment.ExpandEnvironmentVariables(AdditionalContentRepository)))
                        {
                            if (!string.IsNullOrEmpty(DefaultAdditionalContentRepository) &&
                                AdditionalContentRepository.Equals(DefaultAdditionalContentRepository, StringComparison.OrdinalIgnoreCase))
                            {
                                // This works the same way as the Local Content Repository branch:
                                // the default path is created quietly and no message is returned.
                                TryCreateDefaultAdditionalContentRepository();
                            }
                            else
                            {
                                yield return "The Additional Content Repository folder does not exist. Continuing will result in the creation of this folder.";
                            }
                        }
                    }
                    break;
                case nameof(SettingsBackupFolder):
                    // An empty backup folder is allowed, and ApplyTo writes it out as an empty
                    // string.
                    if (string.IsNullOrEmpty(SettingsBackupFolder))
                    {
                        break;
                    }
                    if (!FileSystem.IsValidFolderPath(SettingsBackupFolder))
                    {
                        yield return "Please specify a valid Settings Backup folder path.";
                    }
                    else if (!_isUiOnlyMode && !Directory.Exists(Environment.ExpandEnvironmentVariables(SettingsBackupFolder)))
                    {
                        yield return "The Settings Backup folder does not exist. Continuing will result in the creation of this folder.";
                    }
                    break;
                case nameof(TemporaryFolderLocation):
                    // The messages call this property the "Downloads" folder.
                    if (!string.IsNullOrEmpty(TemporaryFolderLocation))
                    {
                        if (!FileSystem.IsValidFolderPath(TemporaryFolderLocation))
                        {
                            yield return "Please specify a valid Downloads folder path.";
                        }
                        else if (!_isUiOnlyMode && !Directory.Exists(Environment.ExpandEnvironmentVariables(TemporaryFolderLocation)))
                        {
                            yield return "The Downloads folder does not exist. Continuing will result in the creation of this folder.";
                        }
                    }
                    else
                    {
                        // An empty value is reported as an error, although ApplyTo would write
                        // "%Temp%" in its place.
                        yield return "Downloads folder cannot be empty";
                    }
                    break;
            }
        }
    }
}
