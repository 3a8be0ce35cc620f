/*
 * Builds three telemetry payloads as anonymous objects, each stamped with a type string, the
 * caller's version and the same lazily computed machine identifier. The configuration payload
 * collects the enabled products from the settings lists and from each Intune tenant, filters them
 * once, and counts how many use each customisation, next to a copy of the setting flags. The
 * environment payload reads host facts from Environment and projects optional ConfigMgr site and
 * Intune tenant inputs, blanking empty or all-zero version strings. The details payload copies a
 * PublisherUsage field by field. None of these builders depends on another having run first.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using AlroRex.Settings;
using TordeNia;
using TordeNia.Intune;
using TordeNia.Telemetry;

namespace AlroRex.Services
{
    /// <summary>
    /// Builds the tiered telemetry payloads the Publisher posts to the
    /// VELVEREN usage service: a rich configuration snapshot, environment and
    /// inventory figures, and diagnostic details.
    /// </summary>
    public static class UsageTelemetryPayload
    {
        /// <summary>Pseudonymous per-machine identifier shared by every payload.</summary>
        public static string PublisherUuid
        {
            // The first read runs UsageService.GetMachineIdentifier and later reads return the
            // cached string. Lazy<T> is thread-safe by default, so concurrent first reads compute
            // it only once, and an exception from the factory is cached and rethrown on every
            // later read.
            get { return _publisherUuid.Value; }
        }

        private static readonly Lazy<string> _publisherUuid = new Lazy<string>(UsageService.GetMachineIdentifier);

        /// <summary>
        /// Enumerates the enabled products across every source the
        /// Publisher supports (WSUS, SCCM and Intune, including custom entries)
        /// so configuration counts are not blind to Intune-only deployments.
        /// </summary>
        public static IEnumerable<SearchPattern> EnumerateEnabledProducts(CoreSettings settings)
        {
            // Because this is an iterator, the null check and all the list reads run only when the
            // sequence is enumerated, not when the method is called. A null settings yields an
            // empty sequence.
            if (settings == null) yield break;

            // The four settings lists come first, then each tenant's lists. A pattern object that
            // appears in more than one list is yielded once per list, so the counts built from
            // this sequence include it each time.
            foreach (SearchPattern p in Safe(settings.UpdatableApplications)) yield return p;
            foreach (SearchPattern p in Safe(settings.CustomUpdatableApplications)) yield return p;
            foreach (SearchPattern p in Safe(settings.InstallableApplications)) yield return p;
            foreach (SearchPattern p in Safe(settings.CustomInstallableApplications)) yield return p;

            if (settings.IntuneTenants != null)
            {
                foreach (Tenant tenant in settings.IntuneTenants)
                {
                    // Null tenant entries are skipped, so one bad entry does not stop the other
                    // tenants from being enumerated.
                    if (tenant == null) continue;
                    foreach (SearchPattern p in Safe(tenant.EnabledApplications)) yield return p;
                    foreach (SearchPattern p in Safe(tenant.EnabledCustomApplications)) yield return p;
                    foreach (SearchPattern p in Safe(tenant.EnabledUpdates)) yield return p;
                    foreach (SearchPattern p in Safe(tenant.EnabledCustomUpdates)) yield return p;
                }
            }
        }

        /// <summary>
        /// Turns a null list into an empty sequence, so the foreach loops above never need their
        /// own null checks.
        /// </summary>
        private static IEnumerable<SearchPattern> Safe(IEnumerable<SearchPattern> source)
            => source ?? Enumerable.Empty<SearchPattern>();

        /// <summary>Tier 1 core configuration snapshot, enriched with counts.</summary>
        public static object BuildConfigurationPayload(CoreSettings s, string version)
        {
            // The sequence is materialised once, so the many Count passes below do not re-run the
            // iterator. Null entries are dropped here. Although enumeration tolerates a null s,
            // the property reads further down dereference s, so s must not be null.
            List<SearchPattern> products = EnumerateEnabledProducts(s).Where(p => p != null).ToList();
            int enabled = products.Count;

            // Each counter counts products, not occurrences. For example, if one product has only
            // PreCommand and another has both PreCommand and PreCommandUninstall, withPre is 2.
            int withPre = products.Count(p => Has(p.PreCommand) || Has(p.PreCommandUninstall));
            int withPost = products.Count(p => Has(p.PostCommand) || Has(p.PostCommandUninstall));
            int withFiles = products.Count(p => Any(p.AdditionalFiles) || Any(p.AdditionalFolders));
            int withCustomName = products.Count(p => Has(p.CustomName));
            int withTransform = products.Count(p => Has(p.TransformFile) || Has(p.CabTransformFile));
            int withCmdOverride = products.Count(p => Has(p.CommandLineOverride));
            int withAdditionalArg = products.Count(p => Has(p.AdditionalArg));
            int withReturnCodes = products.Count(p => Any(p.ReturnCodes));
            int withKillList = products.Count(p => Has(p.CustomizedKillProcessList));
            int withSkipList = products.Count(p => Has(p.CustomizedSkipProcessList));
            // MetaData and IsDeleteShortCutEnabled are booleans, so these two count the products
            // where the flag is set.
            int withMetaData = products.Count(p => p.MetaData);
            int deleteShortcuts = products.Count(p => p.IsDeleteShortCutEnabled);
            int withSccmFolder = products.Count(p => Has(p.SccmFolder));
            int withSccmCategories = products.Count(p => Any(p.SccmAdminCategories) || Any(p.SccmUserCategories));
            int withIntuneNaming = products.Count(p => Has(p.IntuneNamingConvention));
            // A product counts here if enforcement is set even when it has no assignments. The ?.
            // lets a null IntuneAssignments reach Any, which treats null as empty.
            int withIntuneAssignments = products.Count(p =>
                p.EnforceIntuneAssignments || Any(p.IntuneAssignments?.Items));
            int withIntuneCategories = products.Count(p => Any(p.IntuneCategoryIDs));
            int withPublishingOverride = products.Count(p => p.PublishingOptionsOverride != null);

            // tenants includes null entries, but activeTenants skips them and needs at least one
            // publishing flag. For tenants [A with applications publishing on, null, B with both
            // flags off], tenants is 3 and activeTenants is 1.
            int tenants = s.IntuneTenants?.Count ?? 0;
            int activeTenants = s.IntuneTenants?.Count(t => t != null && (t.EnableApplicationsPublishing || t.EnableUpdatesPublishing)) ?? 0;

            // intuneEnabled depends on there being an active tenant, while wsusEnabled and
            // sccmEnabled come from setting flags only. The four list counts include null entries,
            // whereas enabledProducts excludes them and also covers the tenant lists.
            // useProxyServer is true unless the ProxyMethod enum name is NoProxy, compared
            // case-insensitively.
            return new
            {
                type = "post_sync_telemetry",
                version,
                publisherUuid = PublisherUuid,

                wsusEnabled = s.EnableWsusUpdates && !s.DisableWsusFeature,
                sccmEnabled = s.EnableSccmApplications && !s.DisableSccmFeature,
                intuneEnabled = activeTenants > 0 && !s.DisableIntuneFeature,
                disableWsusFeature = s.DisableWsusFeature,
                disableSccmFeature = s.DisableSccmFeature,
                disableIntuneFeature = s.DisableIntuneFeature,

                updatableApplications = s.UpdatableApplications?.Count ?? 0,
                customUpdatableApplications = s.CustomUpdatableApplications?.Count ?? 0,
                installableApplications = s.InstallableApplications?.Count ?? 0,
                customInstallableApplications = s.CustomInstallableApplications?.Count ?? 0,
                intuneTenants = tenants,
                activeIntuneTenants = activeTenants,
                enabledProducts = enabled,

                scheduleMethod = s.ScheduleMethod.ToString(),
                syncScheduleCount = s.SyncSchedules?.Count ?? 0,
                enabledSyncScheduleCount = s.SyncSchedules?.FindAll(e => e != null && e.Enabled).Count ?? 0,
                runMissedSyncOnStartup = s.RunMissedSyncOnStartup,
                addOffsetDay = s.AddOffsetDay,
                enableSyncPriority = s.EnableSyncPriority,
                useSequentialMethod = s.UseSequentialMethod,
                launchConfigManagerSupSync = s.LaunchConfigManagerSupSync,

                signDetectionScripts = s.SignDetectionScripts,
                useDefaultTimestampServer = s.UseDefaultTimestampServer,
                enforceTimestamping = s.EnforceTimestamping,

                enableAutomaticCleanup = s.EnableAutomaticCleanup,
                deleteUnneededUpdateFiles = s.DeleteUnneededUpdateFiles,
                deleteOnlyVelverenUpdates = s.DeleteOnlyVELVERENUpdates,
                republishedUpdatesAppendDatetime = s.RepublishedUpdatesAppendDatetime,

                scanMethod = s.ScanSccmConnectionMethod.ToString(),
                autoEnrollUpdatesFromSccm = s.AutoEnrollUpdatesBasedOnSCCM,
                autoEnrollApplicationsFromSccm = s.AutoEnrollApplicationsBasedOnSCCM,
                autoEnrollUnderThresholdAsMetadataOnly = s.AutoEnrollUnderThresholdAsMetadataOnly,
                allowAppTaskSequence = s.AllowAppTaskSequence,
                removeAdminCategoriesFromRetained = s.RemoveAdminCategoriesFromRetainedApps,
                removeAppVersion = s.RemoveAppVersion,

                allowDpFromSiteDefaultBoundary = s.AllowDPFromSiteDefaultBoundary,
                smsImpersonation = s.SmsImpersonation,
                distributeToAllDps = s.DistributeToAllDPs,
                moveApplications = s.MoveApplications,
                enableAppRetention = s.EnableAppRetention,
                appRetentionDeleteDeployments = s.AppRetentionDeleteDeployments,
                retainIntuneEncryptionInfo = s.RetainIntuneEncryptionInfo,

                sendEmailReport = s.SendEmailReport,
                noEmailForManualSync = s.NoEmailForManualSync,
                smtpAuthMethod = s.SmtpAuthMethod.ToString(),
                webhookNotifications = s.WebhookNotifications,
                proxyMethod = s.ProxyMethod.ToString(),
                useProxyServer = !string.Equals(s.ProxyMethod.ToString(), "NoProxy", StringComparison.OrdinalIgnoreCase),
                selfUpdateEnabled = !s.DisableSelfUpdate,
                allowPreviewBuilds = s.AllowPreviewBuilds,

                useLocalContentRepositoryAsPrimarySource = s.UseLocalContentRepositoryAsPrimarySource,
                deleteLocalContentFile = s.DeleteLocalContentFile,
                useSystemAccount = s.UseSystemAccount,

                scriptRunnerMaxRuntimeEnabled = s.IsScriptrunnerMsiMaxRuntimeEnabled,
                showUpdates = s.ShowUpdates,
                migrationEnabled = s.MigrationEnabled,
                cloudConnectionAutoCleared = s.CloudConnectionAutoCleared,

                counts = new
                {
                    withPreCommands = withPre,
                    withPostCommands = withPost,
                    withExtraFiles = withFiles,
                    withCustomName = withCustomName,
                    withTransform = withTransform,
                    withCommandLineOverride = withCmdOverride,
                    withAdditionalArg = withAdditionalArg,
                    withReturnCodes = withReturnCodes,
                    withKillList = withKillList,
                    withSkipList = withSkipList,
                    withMetaData = withMetaData,
                    withDeleteShortcuts = deleteShortcuts,
                    withSccmFolder = withSccmFolder,
                    withSccmCategories = withSccmCategories,
                    withIntuneNaming = withIntuneNaming,
                    withIntuneAssignments = withIntuneAssignments,
                    withIntuneCategories = withIntuneCategories,
                    withPublishingOverride = withPublishingOverride,
                }
            };
        }

        /// <summary>
        /// Tier 2: environment and inventory telemetry - .NET
        /// runtime, OS architecture, ConfigMgr/WSUS versions and Intune device
        /// counts.
        /// </summary>
        public static object BuildEnvironmentPayload(
            CoreSettings s,
            string version,
            string wsusVersion = null,
            string wsusDatabaseType = null,
            IEnumerable<ConfigMgrSiteTelemetry> configMgrSites = null,
            int? intuneDeviceCountActive = null,
            int? intuneDeviceCountRaw = null,
            IEnumerable<IntuneTenantDeviceCount> intuneTenantDeviceCounts = null)
        {
            // A null input gives an empty list and null entries are dropped. The result is
            // materialised so the payload holds a fixed list rather than a deferred query.
            var intuneTenants = (intuneTenantDeviceCounts ?? Enumerable.Empty<IntuneTenantDeviceCount>())
                .Where(t => t != null)
                .Select(t => new
                {
                    tenantId = t.TenantId,
                    tenantFriendlyName = t.TenantFriendlyName,
                    deviceCountActive = t.DeviceCountActive,
                    deviceCountRaw = t.DeviceCountRaw,
                })
                .ToList();

            var configMgrSitePayloads = (configMgrSites ?? Enumerable.Empty<ConfigMgrSiteTelemetry>())
                .Where(site => site != null)
                .Select(site => new
                {
                    siteId = site.SiteId,
                    versionNumber = NormalizeVersion(site.SccmBuild),
                    configMgrVersion = NormalizeVersion(site.SccmConsoleBuild),
                    applicationsEnabled = site.ApplicationsEnabled,
                    productsEnabled = site.ProductsEnabledSccm,
                    supCertificateManagement = site.SupCertificateManagement,
                    deviceCountActive = site.ConfigMgrDeviceCountActive,
                    deviceCountRaw = site.ConfigMgrDeviceCountRaw,
                })
                .ToList();

            // Unlike the configuration payload, s may be null here, in which case dotNetVersion
            // falls back to 0. An empty wsusDatabaseType is sent as null rather than as an empty
            // string.
            return new
            {
                type = "environment_telemetry",
                version,
                publisherUuid = PublisherUuid,

                dotNetVersion = s?.DotNetFrameworkVersion ?? 0,
                operatingSystem = Environment.OSVersion.Version.ToString(),
                is64BitOperatingSystem = Environment.Is64BitOperatingSystem,
                processorCount = Environment.ProcessorCount,

                wsusVersion = NormalizeVersion(wsusVersion),
                wsusDatabaseType = string.IsNullOrEmpty(wsusDatabaseType) ? null : wsusDatabaseType,
                intuneDeviceCountActive,
                intuneDeviceCountRaw,
                intuneTenants,
                configMgrSites = configMgrSitePayloads,
            };
        }

        /// <summary>Normalises a version string, mapping the sentinel 0.0.0.0 to null.</summary>
        private static string NormalizeVersion(string version)
        {
            // Null, empty and whitespace-only strings all become null.
            if (string.IsNullOrWhiteSpace(version)) return null;
            // Only an exact four-part zero version is blanked. For example, "0.0" parses to a
            // Version whose Build and Revision are -1, so it is not equal to Version(0,0,0,0) and
            // is returned unchanged. Unparseable strings are also returned as given.
            if (Version.TryParse(version, out Version v) && v == new Version(0, 0, 0, 0)) return null;
            return version;
        }

        /// <summary>
        /// Tier 3: diagnostic and error context, flattened from the
        /// <see cref="PublisherUsage"/> into the shape the usage service expects.
        /// </summary>
        public static object BuildDetailsPayload(PublisherUsage u, string version)
        {
            // This is the only builder that throws on a missing argument; the others fall back to
            // defaults.
            if (u == null) throw new ArgumentNullException(nameof(u));

            // Fields are copied as they are, with no null or version normalisation, so the service
            // receives whatever PublisherUsage holds.
            return new
            {
                type = "usage_details",
                version,
                publisherUuid = PublisherUuid,

                cloudAttached = u.CloudAttached,
                configApiStarted = u.ConfigApiStarted,
                configApiAccessible = u.ConfigApiAccessible,
                certValidationErrors = u.CertValidationErrors,
                certPinningError = u.CertPinningError,
                signatureValidationError = u.SignatureValidationError,
                errorSccmApps = u.ErrorSccmApps,
                errorWsusUpdates = u.ErrorWsusUpdates,
                configMgrSourceInvalid = u.ConfigmgrSourceInvalid,
                intuneAdr = u.IntuneAdr,
                smtpAlertEnabled = u.SmtpAlertEnabled,
                teamsWebhookEnabled = u.TeamsWebhookEnabled,

                projectedUpdateDate = u.ProjectedUpdateDate,
                wsusUpdatesDeletedDb = u.WsusUpdatesDeletedDb,
                wsusUpdatesFoldersDeleted = u.WsusUpdatesFoldersDeleted,
                wsusUpdatesFoldersDeletedSize = u.WsusUpdatesFoldersDeletedSize,
                featuresInProgress = u.FeaturesInProgress,

                productSelections = u.ProductSelections,
                additionalProperties = u.AdditionalProperties,
                intuneUsageData = u.IntuneUsageData,
                configMgrUsageData = u.ConfigMgrUsageData,
            };
        }

        /// <summary>
        /// Has treats empty the same as null, but a whitespace-only string counts as set. Any
        /// treats a null sequence as empty.
        /// </summary>
        private static bool Has(string value) => !string.IsNullOrEmpty(value);
        private static bool Any<T>(IEnumerable<T> source) => source != null && source.Any();

        /// <summary>
        /// Input for one ConfigMgr site. BuildEnvironmentPayload sends SccmBuild as versionNumber
        /// and SccmConsoleBuild as configMgrVersion.
        /// </summary>
        public sealed class ConfigMgrSiteTelemetry
        {
            public string SiteId { get; set; }

            public string SccmBuild { get; set; }

            public string SccmConsoleBuild { get; set; }

            public bool ApplicationsEnabled { get; set; }

            public int ProductsEnabledSccm { get; set; }

            public int? SupCertificateManagement { get; set; }

            public int? ConfigMgrDeviceCountActive { get; set; }

            public int? ConfigMgrDeviceCountRaw { get; set; }
        }

        /// <summary>
        /// Input for one tenant's device counts, copied into the intuneTenants list without
        /// normalisation.
        /// </summary>
        public sealed class IntuneTenantDeviceCount
        {
            public Guid TenantId { get; set; }

            public string TenantFriendlyName { get; set; }

            public int? DeviceCountActive { get; set; }

            public int? DeviceCountRaw { get; set; }
        }
    }
}
