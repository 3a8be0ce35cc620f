using AlroRex.Services.Interfaces;
using TallaLin.Interfaces;
using static PelbeFen.Enums;
using AlroRex.Repositories.Interfaces;
using TordeNia.Licensing;
using velveren.Logger;
using System;
using System.Collections.Generic;
using System.Globalization;
using System.Linq;
using System.Reflection;
using System.Threading.Tasks;
using AlroRex.Factories;
using velveren.Logger.Extensions;

namespace AlroRex.Repositories
{
    public class FeatureManagerRepository : IFeatureManagerRepository
    {
        private readonly ICoreSettingsService _coreSettingsService;
        private readonly VelverenLogger _featureRepositoryLogger;
        private readonly ILicenseService _licenseService;
        private readonly IRegistry _registryProvider;
        private License _customerLicense;
        private IEnumerable<FeatureEnablementInfo> _featureFlags;
        /// <summary>
        /// Remote flag names that stay off unless preview is allowed; compared ignoring case to
        /// match how remote names are handled elsewhere.
        /// </summary>
        private static readonly HashSet<string> PreviewGatedRemoteFeatureNames = new HashSet<string>(StringComparer.OrdinalIgnoreCase)
        {
            "remote_ui",
            "remote_ui_multi_session"
        };
        private bool _previewFeatures;

        internal const string MultipleConfigurationsFeatureName = "multiple_configurations";
        internal const string MultiScheduleFeatureName = "multischedule";
        internal const string TenantManagerFeatureName = "tenant_manager";
        internal const string FastWsusPublishingFeatureName = "fast_wsus_publishing";
        internal const string WinGetCatalogFeatureName = "winget_catalog";
        internal const string RemoteUiFeatureName = "remote_ui";
        internal const string RemoteUiMultiSessionFeatureName = "remote_ui_multi_session";

        public FeatureManagerRepository(
            ILicenseService licenseService,
            ICoreSettingsService coreSettingsService,
            IRegistry registryProvider,
            ILoggerFactory loggerFactory)
        {
            _licenseService = licenseService;
            _coreSettingsService = coreSettingsService;
            _registryProvider = registryProvider;
            _featureRepositoryLogger = loggerFactory.CreateInstance("FeatureManagerRepository");
            // The constructor blocks on the async licence call so the getters have a licence
            // before the first GetFeatureEnablement. Remote flags stay null until that method
            // runs, so remote-backed features read false until then.
            _previewFeatures = _coreSettingsService.GetCoreSettings().AllowPreviewBuilds;
            _customerLicense = _licenseService.GetLicense().GetAwaiter().GetResult();
        }

        #region Feature Checks

        /// <summary>
        ///     Checks if the advanced insights is available.
        /// </summary>
        /// <value>
        ///     <c>true</c> if [advanced insights]; otherwise, <c>false</c>.
        /// </value>
        [FeatureEnablement(FeatureFlags.AllowAdvancedInsights)]
        private bool AllowAdvancedInsights
        {
            get
            {
                return _customerLicense.HasValidID && _customerLicense.IsActive &&
                       _customerLicense.SubscriptionLevel == FeatureLevel.Premium;
            }
        }

        /// <summary>
        ///     Checks if ARM support is enabled via registry.
        /// </summary>
        /// <value>
        ///     <c>true</c> if [ARM support]; otherwise, <c>false</c>.
        /// </value>
        [FeatureEnablement(FeatureFlags.AllowArmSupport)]
        private bool AllowArmSupport { get => _customerLicense.SupportsArm64Applications && HasRegistryValue("AllowArmSupport"); }

        /// <summary>
        ///     Checks if the Cloud connection is available.
        /// </summary>
        /// <value>
        ///     <c>true</c> if [cloud connection]; otherwise, <c>false</c>.
        /// </value>
        [FeatureEnablement(FeatureFlags.AllowCloudConnection)]
        private bool AllowCloudConnection
        {
            get
            {
                // Unlike most checks, a null licence gives false here instead of throwing. A
                // limited trial, NfrNfu, any validation failure or a suspended state of 1 blocks
                // it.
                return _customerLicense != null && _customerLicense.IsActive && _customerLicense.HasValidID && _customerLicense.FailedReason == LicenseValidationFailureTypes.None &&
                       _customerLicense.IsLimitedTrial != true && _customerLicense.SubscriptionLevel != FeatureLevel.NfrNfu && _customerLicense.SuspendedState != 1;
            }
        }

        /// <summary>
        ///     Checks if the cmdlet to cleanup duplicated assignments is available, and is specifically enabled.
        /// </summary>
        /// <value>
        ///     <c>true</c> if [ConfigMgr duplicate cleanup]; otherwise, <c>false</c>.
        /// </value>
        [FeatureEnablement(FeatureFlags.AllowConfigMgrDuplicateCleanup)]
        private bool AllowConfigMgrDuplicateCleanup
        {
            get
            {
                // The ConfigMgrDuplicateCleanup registry DWORD must be non-zero as well as the
                // licence tier qualifying.
                return _customerLicense.HasValidID && _customerLicense.IsActive && IsRegistryDwordValueEnabled("ConfigMgrDuplicateCleanup") &&
                       (_customerLicense.SubscriptionLevel == FeatureLevel.Evaluation || 
                        _customerLicense.SubscriptionLevel == FeatureLevel.Premium ||
                        _customerLicense.SubscriptionLevel == FeatureLevel.CloudConnected ||

                        _customerLicense.SubscriptionLevel == FeatureLevel.Partner ||
                        _customerLicense.SubscriptionLevel == FeatureLevel.SelfHosted);
            }
        }

        /// <summary>
        ///     Allows the custom products.
        /// </summary>
        /// <value>
        ///     <c>true</c> if [custom products]; otherwise, <c>false</c>.
        /// </value>
        [FeatureEnablement(FeatureFlags.AllowCustomProducts)]
        private bool AllowCustomProducts
        {
            get
            {
                return _customerLicense.HasValidID && _customerLicense.IsActive &&
                       (_customerLicense.SubscriptionLevel == FeatureLevel.Evaluation ||
                        _customerLicense.SubscriptionLevel == FeatureLevel.Premium ||
                        _customerLicense.SubscriptionLevel == FeatureLevel.CloudConnected ||

                        _customerLicense.SubscriptionLevel == FeatureLevel.Partner ||
                        _customerLicense.SubscriptionLevel == FeatureLevel.SelfHosted);
            }
        }

        /// <summary>
        ///     Checks if the advanced deployment rule settings for the catalog database are available.
        /// </summary>
        /// <value>
        ///     <c>true</c> if the advanced deployment rule settings are available; otherwise, <c>false</c>.
        /// </value>
        [FeatureEnablement(FeatureFlags.AllowIntuneADR)]
        private bool AllowIntuneADR
        {
            get
            {
                return _customerLicense.HasValidID && _customerLicense.IsActive && (_customerLicense.SubscriptionLevel == FeatureLevel.Evaluation ||
                                                                                    _customerLicense.SubscriptionLevel == FeatureLevel.Premium ||
                                                                                    _customerLicense.SubscriptionLevel == FeatureLevel.CloudConnected ||

                                                                                    _customerLicense.SubscriptionLevel == FeatureLevel.Partner ||
                                                                                    _customerLicense.SubscriptionLevel == FeatureLevel.SelfHosted);
            }
        }

        /// <summary>
        ///     Allows the Intune filters
        /// </summary>
        /// <value>
        ///     <c>true</c> if [intune filters]; otherwise, <c>false</c>.
        /// </value>
        [FeatureEnablement(FeatureFlags.AllowIntuneFilters)]
        private bool AllowIntuneFilters
        {
            get
            {
                return _customerLicense.HasValidID && _customerLicense.IsActive &&
                       (_customerLicense.SubscriptionLevel == FeatureLevel.Evaluation ||
                        _customerLicense.SubscriptionLevel == FeatureLevel.Premium ||
                        _customerLicense.SubscriptionLevel == FeatureLevel.CloudConnected ||

                        _customerLicense.SubscriptionLevel == FeatureLevel.Partner ||
                        _customerLicense.SubscriptionLevel == FeatureLevel.SelfHosted);
            }
        }

        /// <summary>
        ///     Allows the intune multitenancy.
        /// </summary>
        /// <value>
        ///     <c>true</c> if [intune multitenancy]; otherwise, <c>false</c>.
        /// </value>
        [FeatureEnablement(FeatureFlags.AllowIntuneMultitenancy)]
        private bool AllowIntuneMultitenancy
        {
            get
            {
                if (_customerLicense.HasValidID && _customerLicense.IsActive)
                {
                    // Evaluation and Premium also need the IntuneMultitenancy registry value;
                    // CloudConnected and SelfHosted get it from the licence alone. Partner does
                    // not qualify.
                    if (((_customerLicense.SubscriptionLevel == FeatureLevel.Evaluation || _customerLicense.SubscriptionLevel == FeatureLevel.Premium) &&
                         HasRegistryValue("IntuneMultitenancy")) ||
                        _customerLicense.SubscriptionLevel == FeatureLevel.CloudConnected ||
                        
                        _customerLicense.SubscriptionLevel == FeatureLevel.SelfHosted)
                    {
                        return true;
                    }
                }

                return false;
            }
        }

        /// <summary>
        ///     Checks if the Intune publishing is available.
        /// </summary>
        /// <value>
        ///     <c>true</c> if [intune publishing]; otherwise, <c>false</c>.
        /// </value>
        [FeatureEnablement(FeatureFlags.AllowIntunePublishing)]
        private bool AllowIntunePublishing
        {
            get
            {
                // NfrNfu is granted before the validity checks, so it qualifies even without a
                // valid ID or active state. Expired qualifies only while valid and active.
                return _customerLicense.SubscriptionLevel == FeatureLevel.NfrNfu
                   || _customerLicense.HasValidID && _customerLicense.IsActive &&
                       (_customerLicense.SubscriptionLevel == FeatureLevel.Expired ||
                        _customerLicense.SubscriptionLevel == FeatureLevel.Evaluation ||
                        _customerLicense.SubscriptionLevel == FeatureLevel.Premium ||
                        _customerLicense.SubscriptionLevel == FeatureLevel.CloudConnected ||

                        _customerLicense.SubscriptionLevel == FeatureLevel.Partner ||
                        _customerLicense.SubscriptionLevel == FeatureLevel.SelfHosted);
            }
        }

        /// <summary>
        ///     Checks if the limited telemetry is allowed.
        /// </summary>
        /// <value>
        ///     <c>true</c> if [limited telemetry]; otherwise, <c>false</c>.
        /// </value>
        [FeatureEnablement(FeatureFlags.AllowLimitedTelemetry)]
        private bool AllowLimitedTelemetry { get => HasRegistryValue("LimitedTelemetry"); }

        /// <summary>
        ///     Checks if the Log Parser Studio Template is available.
        /// </summary>
        /// <value>
        ///     <c>true</c> if [migration]; otherwise, <c>false</c>.
        /// </value>
        [FeatureEnablement(FeatureFlags.AllowMigration)]
        private bool AllowMigration
        {
            get
            {
                // Evaluation is granted without the ID and active checks; Premium needs both.
                return (_customerLicense.HasValidID && _customerLicense.IsActive && _customerLicense.SubscriptionLevel == FeatureLevel.Premium) || _customerLicense.SubscriptionLevel == FeatureLevel.Evaluation;
            }
        }

        /// <summary>
        ///     Checks if the multiple configurations feature is available.
        ///      Historically, this was for the multiple update servers, but now it applies to multiple configurations.
        /// </summary>
        /// <value>
        ///     <c>true</c> if [allow multiple configurations]; otherwise, <c>false</c>.
        /// </value>
        [FeatureEnablement(FeatureFlags.AllowMultipleConfigurations)]
        private bool AllowMultipleConfigurations
        {
            get => HasRemoteFeatureFlag(MultipleConfigurationsFeatureName);
        }

        /// <summary>
        ///     Checks if the phased schedule remote feature flag is enabled.
        /// </summary>
        [FeatureEnablement(FeatureFlags.MultiSchedule)]
        private bool MultiSchedule
        {
            get => HasRemoteFeatureFlag(MultiScheduleFeatureName);
        }
        
        /// <summary>
        ///     Checks if the patch insights is available.
        /// </summary>
        /// <value>
        ///     <c>true</c> if [patch insights]; otherwise, <c>false</c>.
        /// </value>
        [FeatureEnablement(FeatureFlags.AllowPatchInsights)]
        private bool AllowPatchInsights
        {
            get
            {
                // Advanced qualifies here, but Premium and Partner do not.
                return _customerLicense.HasValidID && _customerLicense.IsActive &&
                       (_customerLicense.SubscriptionLevel == FeatureLevel.Evaluation ||
                        _customerLicense.SubscriptionLevel == FeatureLevel.Advanced ||
                        _customerLicense.SubscriptionLevel == FeatureLevel.CloudConnected ||

                        _customerLicense.SubscriptionLevel == FeatureLevel.SelfHosted);
            }
        }

        /// <summary>
        ///     Checks if pause publishing is available.
        /// </summary>
        /// <value>
        ///     <c>true</c> if [allow pause publishing]; otherwise, <c>false</c>.
        /// </value>
        [FeatureEnablement(FeatureFlags.AllowPausePublishing)]
        private bool AllowPausePublishing
        {
            get
            {
                return _customerLicense.HasValidID && _customerLicense.IsActive &&
                       (_customerLicense.SubscriptionLevel == FeatureLevel.Evaluation ||
                        _customerLicense.SubscriptionLevel == FeatureLevel.Premium ||
                        _customerLicense.SubscriptionLevel == FeatureLevel.CloudConnected ||

                        _customerLicense.SubscriptionLevel == FeatureLevel.Partner ||
                        _customerLicense.SubscriptionLevel == FeatureLevel.SelfHosted);
            }
        }

        /// <summary>
        ///     If the feature manager can use preview features.
        /// </summary>
        /// <value>
        ///     <c>true</c> if [allow preview features]; otherwise, <c>false</c>.
        /// </value>
        [FeatureEnablement(FeatureFlags.AllowPreviewFeatures)]
        private bool AllowPreviewFeatures
        {
            get
            {
                // Either source enables preview: the AllowPreviewBuilds core setting or the
                // registry value. A licence check still follows; NfrNfu qualifies here but
                // Advanced and Expired do not.
                if (_previewFeatures || AllowPreviewFeaturesRegistry)
                {
                    if (_customerLicense.HasValidID && _customerLicense.IsActive &&
                        (_customerLicense.SubscriptionLevel == FeatureLevel.NfrNfu ||
                         _customerLicense.SubscriptionLevel == FeatureLevel.Evaluation ||
                         _customerLicense.SubscriptionLevel == FeatureLevel.Premium ||
                         _customerLicense.SubscriptionLevel == FeatureLevel.CloudConnected ||

                        _customerLicense.SubscriptionLevel == FeatureLevel.Partner ||
                        _customerLicense.SubscriptionLevel == FeatureLevel.SelfHosted))
                    {
                        return true;
                    }
                }

                return false;
            }
        }

        /// <summary>
        ///     If the FeatureManagerRepository can use preview features, but this value is based on registry and license.
        /// </summary>
        /// <value>
        ///     <c>true</c> if [allow preview features]; otherwise, <c>false</c>.
        /// </value>
        [FeatureEnablement(FeatureFlags.AllowPreviewFeaturesLicenseAndRegistry)]
        private bool AllowPreviewFeaturesLicenseAndRegistry
        {
            // Ignores the AllowPreviewBuilds setting; needs the registry value and only
            // Evaluation, Premium or CloudConnected, unlike the broader preview check.
            get
            {
                return _customerLicense.HasValidID && _customerLicense.IsActive &&
                       HasRegistryValue("AllowPreviewFeatures") && (_customerLicense.SubscriptionLevel == FeatureLevel.Evaluation ||
                        _customerLicense.SubscriptionLevel == FeatureLevel.Premium ||
                        _customerLicense.SubscriptionLevel == FeatureLevel.CloudConnected);
            }
        }

        /// <summary>
        ///     If the FeatureManagerRepository can use preview features, but this value is based on registry.
        /// </summary>
        /// <value>
        ///     <c>true</c> if [allow preview features]; otherwise, <c>false</c>.
        /// </value>
        [FeatureEnablement(FeatureFlags.AllowPreviewFeaturesRegistry)]
        private bool AllowPreviewFeaturesRegistry => HasRegistryValue("AllowPreviewFeatures");

        /// <summary>
        ///     Checks if the winget catalog remote feature flag is enabled.
        /// </summary>
        /// <value>
        ///     <c>true</c> if [allow winget catalog]; otherwise, <c>false</c>.
        /// </value>
        [FeatureEnablement(FeatureFlags.AllowWinGetCatalog)]
        private bool AllowWinGetCatalog
        {
            get
            {
                // WinGet needs three things at once: preview allowed, a qualifying licence and the
                // winget_catalog server flag.
                if (_previewFeatures || AllowPreviewFeaturesRegistry)
                {
                    if (_customerLicense != null && _customerLicense.HasValidID && _customerLicense.IsActive &&
                        (_customerLicense.SubscriptionLevel == FeatureLevel.Evaluation ||
                         _customerLicense.SubscriptionLevel == FeatureLevel.Premium ||
                         _customerLicense.SubscriptionLevel == FeatureLevel.CloudConnected ||

                        _customerLicense.SubscriptionLevel == FeatureLevel.Partner ||
                        _customerLicense.SubscriptionLevel == FeatureLevel.SelfHosted))
                    {
                        return HasRemoteFeatureFlag(WinGetCatalogFeatureName);
                    }
                }

                return false;
            }
        }

        /// <summary>
        ///     Checks if the SCCM publishing is available.
        /// </summary>
        /// <value>
        ///     <c>true</c> if [SCCM publishing]; otherwise, <c>false</c>.
        /// </value>
        [FeatureEnablement(FeatureFlags.AllowSccmPublishing)]
        private bool AllowSccmPublishing
        {
            get
            {
                // NfrNfu is granted regardless of ID validity or active state.
                return _customerLicense.SubscriptionLevel == FeatureLevel.NfrNfu
                       || _customerLicense.HasValidID && _customerLicense.IsActive &&
                       (_customerLicense.SubscriptionLevel == FeatureLevel.Evaluation ||
                        _customerLicense.SubscriptionLevel == FeatureLevel.Premium ||
                        _customerLicense.SubscriptionLevel == FeatureLevel.CloudConnected ||

                        _customerLicense.SubscriptionLevel == FeatureLevel.Partner ||
                        _customerLicense.SubscriptionLevel == FeatureLevel.SelfHosted);
            }
        }

        /// <summary>
        ///     Checks if webhook scoping is available.
        /// </summary>
        /// <value>
        ///     <c>true</c> if [webhook scoping]; otherwise, <c>false</c>.
        /// </value>
        [FeatureEnablement(FeatureFlags.AllowWebhookScoping)]
        private bool AllowWebhookScoping
        { 
            get
            {
                return _customerLicense.HasValidID && _customerLicense.IsActive &&
                       (_customerLicense.SubscriptionLevel == FeatureLevel.Evaluation ||
                        _customerLicense.SubscriptionLevel == FeatureLevel.Premium ||
                        _customerLicense.SubscriptionLevel == FeatureLevel.CloudConnected ||

                        _customerLicense.SubscriptionLevel == FeatureLevel.Partner ||
                        _customerLicense.SubscriptionLevel == FeatureLevel.SelfHosted);
            }
        }

        /// <summary>
        ///     Checks if the WSUS publishing is available.
        /// </summary>
        /// <value>
        ///     <c>true</c> if [WSUS publishing]; otherwise, <c>false</c>.
        /// </value>
        [FeatureEnablement(FeatureFlags.AllowWsusPublishing)]
        private bool AllowWsusPublishing
        {
            get
            {
                // Like SCCM publishing, with Advanced also allowed.
                return _customerLicense.SubscriptionLevel == FeatureLevel.NfrNfu
                       || _customerLicense.HasValidID && _customerLicense.IsActive &&
                       (_customerLicense.SubscriptionLevel == FeatureLevel.Evaluation ||
                        _customerLicense.SubscriptionLevel == FeatureLevel.Premium ||
                        _customerLicense.SubscriptionLevel == FeatureLevel.Advanced ||
                        _customerLicense.SubscriptionLevel == FeatureLevel.CloudConnected ||

                        _customerLicense.SubscriptionLevel == FeatureLevel.Partner ||
                        _customerLicense.SubscriptionLevel == FeatureLevel.SelfHosted);
            }
        }

        /// <summary>
        ///     Checks if the tenant manager remote feature flag is enabled.
        /// </summary>
        [FeatureEnablement(FeatureFlags.AllowTenantManager)]
        private bool AllowTenantManager
        {
            get => HasRemoteFeatureFlag(TenantManagerFeatureName);
        }

        /// <summary>
        /// Checks if the SimpleWSUS fast publishing remote feature flag is enabled.
        /// </summary>
        [FeatureEnablement(FeatureFlags.AllowFastWsusPublishing)]
        private bool AllowFastWsusPublishing
        {
            get => HasRemoteFeatureFlag(FastWsusPublishingFeatureName);
        }

        #endregion Feature Checks
        #region Public Methods

        /// <summary>
        ///     Gets all possible features listed in the methods above.
        /// </summary>
        /// <returns></returns>
        public async Task<IEnumerable<FeatureEnablementInfo>> GetFeatureEnablement()
        {
            List<FeatureEnablementInfo> features;

            // Licence, remote flags and the preview setting are all reloaded before the scan,
            // because every feature getter reads these fields. Reordering so the scan runs first
            // would evaluate against the previous call's state.
            _customerLicense = await _licenseService.GetLicense().ConfigureAwait(false);

            // Get the latest feature flags that were in the customer license feature
            _featureFlags = await _licenseService.GetFeatureFlags().ConfigureAwait(false);

            _previewFeatures = _coreSettingsService.GetCoreSettings().AllowPreviewBuilds;

            features = new List<FeatureEnablementInfo>();

            try
            {
                // gets the type of this instance and finds the explicitly named methods
                Type type = GetType();

                // Only non-public instance properties are scanned, so a feature check declared
                // public or static never shows up in the list. Each property carrying
                // FeatureEnablementAttribute becomes one entry, named from its FeatureFlags token.
                foreach (PropertyInfo method in type.GetProperties(
                    BindingFlags.NonPublic | BindingFlags.Instance)) // ignore publics, because that means somebody doesn't 
                                                                     // know how to maintain this private class
                {
                    Attribute attribute = method.GetCustomAttribute(typeof(FeatureEnablementAttribute));
                    if (attribute != null)
                    {
                        FeatureEnablementAttribute featureEnablementAttribute = attribute as FeatureEnablementAttribute;
                        // The getter runs here against the licence, flags and preview setting
                        // loaded just above. The cast assumes every attributed property returns
                        // bool; any other return type throws and ends the whole scan in the catch
                        // below.
                        bool enabled = (bool)method.GetValue(this);

                        // The name is the enum member name lower-cased with the invariant culture,
                        // so AllowConfigMgrDuplicateCleanup becomes "allowconfigmgrduplicatecleanup". The single-flag lookup
                        // and the remote-name matching depend on this form.
                        string name = featureEnablementAttribute.TokenName.ToString().ToLower(CultureInfo.InvariantCulture);

                        features.Add(new FeatureEnablementInfo(name, enabled));
                    }
                }

                // Then add remote feature flags for features that we don't have locally
                if (_featureFlags != null)
                {
                    // Remote flags are compared with local names ignoring case, so a server flag
                    // whose name matches a local feature's lower-cased name never overrides the
                    // local decision.
                    HashSet<string> existingFeatureNames = new HashSet<string>(features.Select(f => f.Name), StringComparer.OrdinalIgnoreCase);

                    foreach (FeatureEnablementInfo remoteFeature in _featureFlags)
                    {
                        if (!existingFeatureNames.Contains(remoteFeature.Name))
                        {
                            // The Remote UI names are turned off on the client unless preview
                            // builds are allowed in core settings or the AllowPreviewFeatures
                            // registry value is present. Only enabled flags are rewritten;
                            // disabled ones pass through unchanged.
                            if (remoteFeature.IsEnabled && PreviewGatedRemoteFeatureNames.Contains(remoteFeature.Name) &&
                                !_previewFeatures && !AllowPreviewFeaturesRegistry)
                            {
                                // Keep Remote UI preview-gated on the client, even though the server now sends the feature flag by default.
                                features.Add(new FeatureEnablementInfo(remoteFeature.Name, false));
                                _featureRepositoryLogger?.LogDebug($"Remote feature flag '{remoteFeature.Name}' is licensed but disabled because preview builds are not enabled.");
                            }
                            else
                            {
                                features.Add(remoteFeature);
                                _featureRepositoryLogger.LogDebug($"Added remote feature flag '{remoteFeature.Name}' with value '{remoteFeature.IsEnabled}'.");
                            }
                        }
                    }
                }
            }
            catch (Exception e)
            {
                _featureRepositoryLogger.LogException("while listing FeatureEnablementAttribute", e);
            }

            return features;
        }

        /// <summary>
        /// Rebuilds the full list on each call, reloading licence and flags, then matches the enum
        /// name lower-cased. An unknown or missing feature gives false.
        /// </summary>
        public async Task<bool> GetFeatureEnablement(FeatureFlags feature)
        {
            IEnumerable<FeatureEnablementInfo> features = await GetFeatureEnablement().ConfigureAwait(false);
            string featureName = feature.ToString().ToLower(CultureInfo.InvariantCulture);
            // Returns the first match; a local entry comes before any remote one of the same name,
            // and the merge already drops same-name duplicates.
            return features.FirstOrDefault(f => string.Equals(f.Name, featureName, StringComparison.OrdinalIgnoreCase))?.IsEnabled ?? false;
        }

        /// <summary>
        ///     Sets the full preview features registry.
        /// </summary>
        /// <param name="enablePreviewFeatures">if set to <c>true</c> [enable preview features].</param>
        public async Task PreviewFeatures(bool enablePreviewFeatures)
        {
            if (enablePreviewFeatures)
            {
                _featureRepositoryLogger.LogInformation("Enabling preview features for the Feature Manager Repository.");
                _registryProvider.SetRegistryValue("AllowPreviewFeatures", "true", RegistryBaseKey.LocalMachine);
            }
            else if (!enablePreviewFeatures)
            {
                _featureRepositoryLogger.LogInformation("Disabling preview features for the Feature Manager Repository.");
                _registryProvider.DeleteRegistryValue("AllowPreviewFeatures", RegistryBaseKey.LocalMachine);
            }
        }

        /// <summary>
        /// Determines whether ARM support is license eligible, regardless of registry state.
        /// This is used to show a UI option for enabling ARM support in settings.
        /// </summary>
        /// <returns>True if ARM support is available in the license; otherwise, false.</returns>
        public async Task<bool> IsArmSupportLicenseEligible()
        {
            _customerLicense = await _licenseService.GetLicense().ConfigureAwait(false);
            return _customerLicense.SupportsArm64Applications;
        }

        #endregion Public Methods

        #region Helper Function to Find Attribute

        /// <summary>
        /// Matches ignoring case and takes the first entry with that name. A null flag list, a
        /// missing name or a disabled flag all give false.
        /// </summary>
        private bool HasRemoteFeatureFlag(string featureName)
        {
            FeatureEnablementInfo flag = _featureFlags?.FirstOrDefault(
                remoteFlag => string.Equals(remoteFlag.Name, featureName, StringComparison.OrdinalIgnoreCase));

            return flag != null && flag.IsEnabled;
        }

        /// <summary>
        /// Checks if a registry value exists and is not empty.
        /// Used to determine if optional features are enabled via registry configuration.
        /// </summary>
        /// <param name="valueName">The name of the registry value to check.</param>
        /// <returns>True if the registry value exists and is not empty; otherwise, false.</returns>
        // Keeping this helper present-based preserves the existing flow of checking the registry for any values, rather than trying to validate specific values,
        // We cannot depend on customers not screwing this up and still having the app function, if the value is missing or empty, we want to treat it the same as not existing,
        // If the value exists and is not empty, we treat the feature as enabled.
        private bool HasRegistryValue(string valueName)
        {
            try
            {
                string registryValue = _registryProvider.GetRegistryValue(valueName, RegistryBaseKey.LocalMachine);
                return !string.IsNullOrEmpty(registryValue); // Feature enabled when value is not empty
            }
            catch (Exception ex)
            {
                _featureRepositoryLogger?.LogDebug($"Unable to read registry value '{valueName}' while evaluating feature enablement: {ex.Message}");
            }

            return false;
        }

        /// <summary>
        /// Determines whether a registry-backed DWORD value is present and non-zero.
        /// </summary>
        private bool IsRegistryDwordValueEnabled(string valueName)
        {
            try
            {
                string registryValue = _registryProvider.GetRegistryValue(valueName, RegistryBaseKey.LocalMachine);
                return int.TryParse(registryValue, out int parsedValue) && parsedValue != 0;
            }
            catch (Exception ex)
            {
                _featureRepositoryLogger?.LogDebug($"Unable to read registry DWORD '{valueName}' while evaluating feature enablement: {ex.Message}");
            }

            return false;
        }

        #endregion Helper Function to Find Attribute
    }

    /// <summary>
    /// The attribute is allowed only on properties; the scan reads only properties, so it would
    /// have no effect anywhere else.
    /// </summary>
    [AttributeUsage(AttributeTargets.Property)]
    internal class FeatureEnablementAttribute : Attribute
    {
        /// <summary>
        /// With this constructor TokenName keeps the enum default, so the property would be listed
        /// under that member's name.
        /// </summary>
        public FeatureEnablementAttribute()
        { }

        public FeatureEnablementAttribute(FeatureFlags tokenName)
        {
            TokenName = tokenName;
        }

        public FeatureFlags TokenName { get; }
    }
}
