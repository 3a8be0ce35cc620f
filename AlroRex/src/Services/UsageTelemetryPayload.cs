/*
 * Builds the anonymous objects sent as usage telemetry: a configuration snapshot taken from
 * CoreSettings, an environment snapshot built from infrastructure data the caller supplies, and a
 * usage-details record copied from PublisherUsage. Each payload carries a Type tag, the caller's
 * version string and PublisherUuid, which is computed once per process and then reused.
 * EnumerateEnabledProductsWithPlatform walks the settings lists in a fixed order and tags each
 * product with a platform and tenant. The configuration payload counts customizations over that
 * sequence, and BuildProductCustomizations turns the same sequence into per-product flag records
 * through GetCustomizationFlags. Content repository roots are classified as UNC or not and matched
 * against one compliance evaluation; any failure is logged at debug level and reported as false.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using Newtonsoft.Json;
using Newtonsoft.Json.Serialization;
using velveren.Logger;
using velveren.Logger.Extensions;
using AlroRex.Settings;
using TordeNia;
using TordeNia.Intune;
using TordeNia.Telemetry;

namespace AlroRex.Services
{
    /// <summary>
    /// Builds payloads for usage telemetry and exposes settings-derived customization flags and publisher UUID.
    /// </summary>
    public static class UsageTelemetryPayload
    {
        /// <summary>
        /// Stable anonymous publisher identifier.
        /// </summary>
        public static string PublisherUuid => _publisherUuid.Value;

        /// <summary>
        /// The Lazy&lt;T&gt;(Func&lt;T&gt;) constructor uses ExecutionAndPublication mode, so the
        /// machine identifier is computed on the first read of PublisherUuid and only once, even
        /// under concurrent reads. If the factory throws, Lazy caches that exception and rethrows
        /// it on every later access.
        /// </summary>
        private static readonly Lazy<string> _publisherUuid = new Lazy<string>(AlroRex.Telemetry.Telemetry.GetMachineIdentifier);

        /// <summary>
        /// Returns enabled update/install products (base, custom, Intune); empty when settings are null.
        /// </summary>
        public static IEnumerable<SearchPattern> EnumerateEnabledProducts(CoreSettings settings)
        {
            // The projection drops platform and tenant. A product that sits in several lists, or
            // in several tenants, is returned once for each occurrence. Null entries from the
            // lists are passed through as they are.
            return EnumerateEnabledProductsWithPlatform(settings).Select(c => c.Product);
        }

        /// <summary>
        /// An enabled product with the platform (and Intune tenant) it is enabled for.
        /// </summary>
        public sealed class EnabledProductContext
        {
            /// <summary>
            /// Can be null, because Safe replaces only a null list and does not filter null items
            /// inside a list.
            /// </summary>
            public SearchPattern Product { get; set; }

            /// <summary>
            /// Set from the fixed list-to-platform mapping in EnumerateEnabledProductsWithPlatform,
            /// not from anything stored on the product.
            /// </summary>
            public UsagePublishPlatform Platform { get; set; }

            /// <summary>Intune tenant when <see cref="Platform"/> is Intune app or Intune updates.</summary>
            public Guid? TenantId { get; set; }
        }

        /// <summary>
        /// This is an iterator, so nothing is read from settings until enumeration starts, and each
        /// new enumeration walks the lists again. The order is: updatable, custom updatable,
        /// installable, custom installable, then for each tenant its apps, custom apps, updates and
        /// custom updates. For example, two updatable products, one installable product and one
        /// tenant with one enabled update yield four contexts: WsusUpdate, WsusUpdate,
        /// ConfigMgrApp, then IntuneUpdate carrying the tenant's Id.
        /// </summary>
        public static IEnumerable<EnabledProductContext> EnumerateEnabledProductsWithPlatform(CoreSettings settings)
        {
            // Inside an iterator this check runs on the first MoveNext, not at the call. A null
            // settings object therefore produces an empty sequence instead of an exception.
            if (settings == null)
                yield break;

            // Both the base and the custom updatable lists map to WsusUpdate with no tenant.
            foreach (var p in Safe(settings.UpdatableApplications))
                yield return Ctx(p, UsagePublishPlatform.WsusUpdate, null);
            foreach (var p in Safe(settings.CustomUpdatableApplications))
                yield return Ctx(p, UsagePublishPlatform.WsusUpdate, null);
            // Both installable lists map to ConfigMgrApp with no tenant.
            foreach (var p in Safe(settings.InstallableApplications))
                yield return Ctx(p, UsagePublishPlatform.ConfigMgrApp, null);
            foreach (var p in Safe(settings.CustomInstallableApplications))
                yield return Ctx(p, UsagePublishPlatform.ConfigMgrApp, null);

            // A null tenant list adds no Intune entries. The non-Intune entries above have already
            // been yielded.
            if (settings.IntuneTenants != null)
            {
                foreach (var tenant in settings.IntuneTenants)
                {
                    // Null tenant entries are skipped, so tenant.Id is read only from real
                    // tenants.
                    if (tenant == null) continue;
                    // Applications, base and custom, map to IntuneApp and carry this tenant's Id.
                    foreach (var p in Safe(tenant.EnabledApplications))
                        yield return Ctx(p, UsagePublishPlatform.IntuneApp, tenant.Id);
                    foreach (var p in Safe(tenant.EnabledCustomApplications))
                        yield return Ctx(p, UsagePublishPlatform.IntuneApp, tenant.Id);
                    // Updates, base and custom, map to IntuneUpdate and carry this tenant's Id.
                    foreach (var p in Safe(tenant.EnabledUpdates))
                        yield return Ctx(p, UsagePublishPlatform.IntuneUpdate, tenant.Id);
                    foreach (var p in Safe(tenant.EnabledCustomUpdates))
                        yield return Ctx(p, UsagePublishPlatform.IntuneUpdate, tenant.Id);
                }
            }
        }

        /// <summary>
        /// Creates a new context for every yielded item, so callers never share a mutable instance
        /// between entries.
        /// </summary>
        private static EnabledProductContext Ctx(SearchPattern p, UsagePublishPlatform platform, Guid? tenantId) => new EnabledProductContext
        {
            Product = p,
            Platform = platform,
            TenantId = tenantId
        };

        /// <summary>
        /// Turns a null list into an empty sequence so the foreach loops above need no separate
        /// null checks.
        /// </summary>
        private static IEnumerable<SearchPattern> Safe(IEnumerable<SearchPattern> source)
        {
            return source ?? Enumerable.Empty<SearchPattern>();
        }

        /// <summary>
        /// Returns in-scope customization flag names for a product that is enabled in settings.
        /// Only true when the customization is in effect (e.g. prePublishScripts only when scripts exist).
        /// </summary>
        public static List<string> GetCustomizationFlags(SearchPattern p)
        {
            // The flags are appended in the order of the checks below, so the names always come
            // out in that fixed order.
            var flags = new List<string>();
            // A null product returns an empty list, and BuildProductCustomizations treats that as
            // having no customizations.
            if (p == null)
                return flags;

            // A pre command for either install or uninstall raises the same single flag. NotEmpty
            // counts a whitespace-only string as present.
            if (NotEmpty(p.PreCommand) || NotEmpty(p.PreCommandUninstall))
                flags.Add("prePublishScripts");
            if (NotEmpty(p.PostCommand) || NotEmpty(p.PostCommandUninstall))
                flags.Add("postPublishScripts");
            // Any returns false for a null or empty collection, so only a collection with at least
            // one item raises the flag.
            if (Any(p.AdditionalFiles) || Any(p.AdditionalFolders))
                flags.Add("additionalFilesOrFolders");
            if (NotEmpty(p.CustomName))
                flags.Add("customNamingConvention");
            if (NotEmpty(p.TransformFile) || NotEmpty(p.CabTransformFile))
                flags.Add("transforms");
            if (NotEmpty(p.CommandLineOverride))
                flags.Add("commandLineOverride");
            if (NotEmpty(p.AdditionalArg))
                flags.Add("additionalArguments");
            if (Any(p.ReturnCodes))
                flags.Add("customReturnCodes");
            // Both process lists are tested as strings, so any non-empty text counts as a
            // customization.
            if (NotEmpty(p.CustomizedKillProcessList))
                flags.Add("customKillProcessList");
            if (NotEmpty(p.CustomizedSkipProcessList))
                flags.Add("customSkipProcessList");
            // MetaData and IsDeleteShortCutEnabled are plain booleans and raise their flags
            // whenever they are true.
            if (p.MetaData)
                flags.Add("metadataOnly");
            if (p.IsDeleteShortCutEnabled)
                flags.Add("deleteShortcut");
            if (NotEmpty(p.SccmFolder))
                flags.Add("customSccmFolder");
            if (Any(p.SccmAdminCategories) || Any(p.SccmUserCategories))
                flags.Add("sccmCategories");
            if (NotEmpty(p.IntuneNamingConvention))
                flags.Add("intuneNamingConvention");
            // The enforce switch alone raises the flag, even with no assignment items. The ?.
            // operator makes a null IntuneAssignments count as no items.
            if (p.EnforceIntuneAssignments || Any(p.IntuneAssignments?.Items))
                flags.Add("intuneAssignments");
            if (Any(p.IntuneCategoryIDs))
                flags.Add("intuneCategories");
            // Any non-null override object counts, whatever it contains.
            if (p.PublishingOptionsOverride != null)
                flags.Add("publishingOptionsOverride");

            // Worked example: a product with PostCommand "x" and a TransformFile set returns
            // ["postPublishScripts", "transforms"].
            return flags;
        }

        /// <summary>
        /// Builds the configuration telemetry payload.
        /// </summary>
        public static object BuildConfigurationPayload(CoreSettings s, string version, VelverenLogger logger = null)
        {
            // Null products are removed here so that the Count lambdas below can dereference p. A
            // product listed in several places is counted once per occurrence.
            var enabledProductsList = EnumerateEnabledProducts(s).Where(p => p != null).ToList();
            var totalEnabledProducts = enabledProductsList.Count;
            // Each predicate below mirrors one check in GetCustomizationFlags. If a rule changes
            // in one place and not the other, these counts will disagree with the per-product
            // flags.
            var productsWithPreScripts = enabledProductsList.Count(p => NotEmpty(p.PreCommand) || NotEmpty(p.PreCommandUninstall));
            var productsWithPostScripts = enabledProductsList.Count(p => NotEmpty(p.PostCommand) || NotEmpty(p.PostCommandUninstall));
            var productsWithAdditionalFilesOrFolders = enabledProductsList.Count(p => Any(p.AdditionalFiles) || Any(p.AdditionalFolders));
            var productsWithCustomNamingConvention = enabledProductsList.Count(p => NotEmpty(p.CustomName));
            var productsWithTransforms = enabledProductsList.Count(p => NotEmpty(p.TransformFile) || NotEmpty(p.CabTransformFile));
            var productsWithCommandLineOverride = enabledProductsList.Count(p => NotEmpty(p.CommandLineOverride));
            var productsWithAdditionalArguments = enabledProductsList.Count(p => NotEmpty(p.AdditionalArg));
            var productsWithCustomReturnCodes = enabledProductsList.Count(p => Any(p.ReturnCodes));
            var productsWithCustomKillProcessList = enabledProductsList.Count(p => NotEmpty(p.CustomizedKillProcessList));
            var productsWithCustomSkipProcessList = enabledProductsList.Count(p => NotEmpty(p.CustomizedSkipProcessList));
            var productsWithMetadataOnly = enabledProductsList.Count(p => p.MetaData);
            var productsWithDeleteShortcut = enabledProductsList.Count(p => p.IsDeleteShortCutEnabled);
            var productsWithCustomSccmFolder = enabledProductsList.Count(p => NotEmpty(p.SccmFolder));
            var productsWithSccmCategories = enabledProductsList.Count(p => Any(p.SccmAdminCategories) || Any(p.SccmUserCategories));
            var productsWithIntuneNamingConvention = enabledProductsList.Count(p => NotEmpty(p.IntuneNamingConvention));
            // This uses the same rule as the intuneAssignments flag: either the enforce switch is
            // on or at least one assignment item exists.
            var productsWithIntuneAssignments = enabledProductsList.Count(p => p.EnforceIntuneAssignments || Any(p.IntuneAssignments?.Items));
            var productsWithIntuneCategories = enabledProductsList.Count(p => Any(p.IntuneCategoryIDs));
            var productsWithPublishingOptionsOverride = enabledProductsList.Count(p => p.PublishingOptionsOverride != null);
            // tenantCount counts null entries too. The configured count excludes null tenants and
            // tenants that have neither publishing switch on. Example: [tenant with apps on, null,
            // tenant with both off] gives 3 and 1.
            var tenantCount = s.IntuneTenants?.Count ?? 0;
            var tenantsWithIntuneEnabled = s.IntuneTenants?.Count(t => t != null && (t.EnableApplicationsPublishing || t.EnableUpdatesPublishing)) ?? 0;

            // Compliance is evaluated once, and the result is shared by both root checks below.
            var compliance = EvaluateComplianceSafely(s, logger);
            // The display names passed here must match RepositoryDisplayName exactly, with ordinal
            // case, or the non-compliant flag stays false.
            var additionalStatus = EvaluateContentRootStatus(s?.AdditionalContentRepository, "Additional Content", compliance, logger);
            var stagedStatus = EvaluateContentRootStatus(s?.LocalContentRepository, "Staged Content", compliance, logger);

            // Each Enable* value is the enable switch ANDed with the matching Disable*Feature
            // switch; the Intune value comes from the configured-tenant count, not from a setting.
            // The per-list counts are raw list sizes that include nulls, unlike
            // TotalEnabledProducts. ProxyEnabled is true unless the ProxyMethod name equals
            // "NoProxy", compared ignoring case. EnableSyncPriorityScheduling is true only when
            // some entry has EnableSyncPriority equal to true. ProductCustomizations walks the
            // settings again. These property names are what a serializer emits as keys.
            return new
            {
                Type = "post_sync_telemetry",
                Version = version,
                PublisherUuid = UsageTelemetryPayload.PublisherUuid,
                EnableWsusUpdates = s.EnableWsusUpdates && !s.DisableWsusFeature,
                EnableSccmApplications = s.EnableSccmApplications && !s.DisableSccmFeature,
                EnableIntuneApplications = tenantsWithIntuneEnabled > 0 && !s.DisableIntuneFeature,
                DisableWsusFeature = s.DisableWsusFeature,
                DisableSccmFeature = s.DisableSccmFeature,
                DisableIntuneFeature = s.DisableIntuneFeature,
                UpdatableProductsEnabled = s.UpdatableApplications?.Count ?? 0,
                CustomUpdatableProductsEnabled = s.CustomUpdatableApplications?.Count ?? 0,
                SccmProductsEnabled = s.InstallableApplications?.Count ?? 0,
                CustomSccmProductsEnabled = s.CustomInstallableApplications?.Count ?? 0,

                IntuneAppsTenantCount = tenantCount,
                IntuneAppsConfiguredTenants = tenantsWithIntuneEnabled,
                TotalEnabledProducts = totalEnabledProducts,
                ScheduleMethod = s.ScheduleMethod.ToString(),
                ScheduleEntryCount = s.SyncSchedules?.Count ?? 0,
                ScheduleEntryEnabledCount = s.SyncSchedules?.FindAll(e => e != null && e.Enabled).Count ?? 0,
                RunMissedSyncOnStartup = s.RunMissedSyncOnStartup,
                AddOffsetDay = s.AddOffsetDay,
                EnableSyncPriorityScheduling = s.SyncSchedules?.Any(entry => entry?.Recurrence?.EnableSyncPriority == true) == true,
                UseSequentialMethod = s.UseSequentialMethod,
                LaunchConfigManagerSupSync = s.LaunchConfigManagerSupSync,
                SignDetectionScripts = s.SignDetectionScripts,
                UseDefaultTimestampServer = s.UseDefaultTimestampServer,
                EnforceTimestamping = s.EnforceTimestamping,
                EnableAutomaticCleanup = s.EnableAutomaticCleanup,
                DeleteUnneededUpdateFiles = s.DeleteUnneededUpdateFiles,
                DeleteOnlyVELVERENUpdates = s.DeleteOnlyVELVERENUpdates,
                RepublishedUpdatesAppendDatetime = s.RepublishedUpdatesAppendDatetime,
                ScanSccmConnectionMethod = s.ScanSccmConnectionMethod.ToString(),
                AutoEnrollUpdatesBasedOnSCCM = s.AutoEnrollUpdatesBasedOnSCCM,
                AutoEnrollApplicationsBasedOnSCCM = s.AutoEnrollApplicationsBasedOnSCCM,
                AutoEnrollUnderThresholdAsMetadataOnly = s.AutoEnrollUnderThresholdAsMetadataOnly,
                AllowAppTaskSequence = s.AllowAppTaskSequence,
                RemoveAdminCategoriesFromRetainedApps = s.RemoveAdminCategoriesFromRetainedApps,
                RemoveAppVersion = s.RemoveAppVersion,
                AllowDPFromSiteDefaultBoundary = s.AllowDPFromSiteDefaultBoundary,
                SmsImpersonation = s.SmsImpersonation,
                DistributeToAllDPs = s.DistributeToAllDPs,
                MoveApplications = s.MoveApplications,
                EnableAppRetention = s.EnableAppRetention,
                AppRetentionDeleteDeployments = s.AppRetentionDeleteDeployments,
                RetainIntuneEncryptionInfo = s.RetainIntuneEncryptionInfo,
                SendEmailReport = s.SendEmailReport,
                NoEmailForManualSync = s.NoEmailForManualSync,
                SmtpAuthMethod = s.SmtpAuthMethod.ToString(),
                WebhookNotifications = s.WebhookNotifications,
                ProxyMethod = s.ProxyMethod.ToString(),
                ProxyEnabled = !string.Equals(s.ProxyMethod.ToString(), "NoProxy", StringComparison.OrdinalIgnoreCase),
                SelfUpdateEnabled = !s.DisableSelfUpdate,
                AllowPreviewBuilds = s.AllowPreviewBuilds,
                UseLocalContentRepositoryAsPrimarySource = s.UseLocalContentRepositoryAsPrimarySource,
                DeleteLocalContentFile = s.DeleteLocalContentFile,
                IsAdditionalContentRootUnc = additionalStatus.IsUnc,
                AdditionalContentRootNonCompliant = additionalStatus.NonCompliant,
                IsStagedContentRootUnc = stagedStatus.IsUnc,
                StagedContentRootNonCompliant = stagedStatus.NonCompliant,
                UseSystemAccount = s.UseSystemAccount,
                AllowKillingProcessesThatBlockInstallation = s.IsScriptrunnerMsiMaxRuntimeEnabled,
                ShowUpdates = s.ShowUpdates,
                MigrationEnabled = s.MigrationEnabled,
                CloudConnectionAutoCleared = s.CloudConnectionAutoCleared,
                ProductCustomizationCounts = new
                {
                    ProductsWithPrePublishScripts = productsWithPreScripts,
                    ProductsWithPostPublishScripts = productsWithPostScripts,
                    ProductsWithAdditionalFilesOrFolders = productsWithAdditionalFilesOrFolders,
                    ProductsWithCustomNamingConvention = productsWithCustomNamingConvention,
                    ProductsWithTransforms = productsWithTransforms,
                    ProductsWithCommandLineOverride = productsWithCommandLineOverride,
                    ProductsWithAdditionalArguments = productsWithAdditionalArguments,
                    ProductsWithCustomReturnCodes = productsWithCustomReturnCodes,
                    ProductsWithCustomKillProcessList = productsWithCustomKillProcessList,
                    ProductsWithCustomSkipProcessList = productsWithCustomSkipProcessList,
                    ProductsWithMetadataOnly = productsWithMetadataOnly,
                    ProductsWithDeleteShortcut = productsWithDeleteShortcut,
                    ProductsWithCustomSccmFolder = productsWithCustomSccmFolder,
                    ProductsWithSccmCategories = productsWithSccmCategories,
                    ProductsWithIntuneCustomNaming = productsWithIntuneNamingConvention,
                    ProductsWithIntuneAssignments = productsWithIntuneAssignments,
                    ProductsWithIntuneCategories = productsWithIntuneCategories,
                    ProductsWithPublishingOptionsOverride = productsWithPublishingOptionsOverride
                },
                ProductCustomizations = BuildProductCustomizations(s)
            };
        }

        /// <summary>
        /// Passes both repository roots and a null third argument to
        /// ContentRepositoryPathCompliance.Evaluate. Any exception becomes an empty result, so both
        /// roots then report as compliant and the payload is still built.
        /// </summary>
        private static IReadOnlyList<ContentRepositoryPathComplianceResult> EvaluateComplianceSafely(CoreSettings s, VelverenLogger logger)
        {
            try
            {
                return ContentRepositoryPathCompliance.Evaluate(
                    s?.AdditionalContentRepository,
                    s?.LocalContentRepository,
                    null);
            }
            catch (Exception ex)
            {
                // The logger is optional; when it is null, the failure is dropped without logging.
                logger?.LogDebug($"Could not evaluate content repository root compliance for usage telemetry: {ex.Message}");
                return Array.Empty<ContentRepositoryPathComplianceResult>();
            }
        }

        /// <summary>
        /// Pairs the two booleans reported for one content root. It is immutable once constructed.
        /// </summary>
        private readonly struct ContentRootTelemetryStatus
        {
            public ContentRootTelemetryStatus(bool isUnc, bool nonCompliant)
            {
                IsUnc = isUnc;
                NonCompliant = nonCompliant;
            }

            public bool IsUnc { get; }
            public bool NonCompliant { get; }
        }

        /// <summary>
        /// Returns (false, false) for a root that is not configured. Otherwise IsUnc comes from
        /// ContentPathResolver, and NonCompliant is true when any compliance result carries
        /// displayName. Example: a root classified as UNC, with a result named "Staged Content",
        /// gives (true, true) for the staged root.
        /// </summary>
        private static ContentRootTelemetryStatus EvaluateContentRootStatus(
            string configuredRoot,
            string displayName,
            IReadOnlyList<ContentRepositoryPathComplianceResult> complianceResults,
            VelverenLogger logger)
        {
            // A null, empty or whitespace-only root is treated as not configured, and the resolver
            // is not called.
            if (string.IsNullOrWhiteSpace(configuredRoot))
                return new ContentRootTelemetryStatus(false, false);

            try
            {
                var isUnc = ContentPathResolver.IsUncRoot(configuredRoot);
                // Non-compliance is matched only by display name, not by path. A null results list
                // gives false.
                var nonCompliant = complianceResults != null && complianceResults.Any(r =>
                    string.Equals(r.RepositoryDisplayName, displayName, StringComparison.Ordinal));
                return new ContentRootTelemetryStatus(isUnc, nonCompliant);
            }
            catch (Exception ex)
            {
                // Any exception from the resolver or the matching is reduced to (false, false)
                // after a debug log.
                logger?.LogDebug($"Could not evaluate the {displayName} root for usage telemetry: {ex.Message}");
                return new ContentRootTelemetryStatus(false, false);
            }
        }

        /// <summary>
        /// One customization record per enabled product and platform that has at least one customization.
        /// </summary>
        public static List<object> BuildProductCustomizations(CoreSettings s)
        {
            // Produces one record per enabled product and platform, so a product enabled for
            // WsusUpdate and for an Intune tenant gives two records.
            var list = new List<object>();
            foreach (var ctx in EnumerateEnabledProductsWithPlatform(s))
            {
                var p = ctx.Product;
                // Skips null products and products whose nullable ProductId has no value, because
                // the record needs ProductId.Value.
                if (p?.ProductId == null)
                    continue;

                // This is the same object as p, so the flags describe the product being recorded.
                var flags = GetCustomizationFlags(ctx.Product);
                // Products with no customizations are left out entirely rather than sent with an
                // empty flag list.
                if (flags.Count == 0)
                    continue;

                // The keys here are lower camel case, unlike the other payloads. The platform is
                // sent as the enum's integer value, so renumbering UsagePublishPlatform changes
                // what is reported. tenantId is null for the WSUS and ConfigMgr platforms.
                list.Add(new
                {
                    productId = p.ProductId.Value,
                    platform = (int)ctx.Platform,
                    tenantId = ctx.TenantId,
                    flags
                });
            }
            // The list is empty when settings are null or when no enabled product has a ProductId
            // and at least one flag.
            return list;
        }

        /// <summary>
        /// Aggregated infrastructure data for one ConfigMgr site.
        /// </summary>
        public sealed class ConfigMgrSiteTelemetry
        {
            /// <summary>
            /// Filled in by the caller. BuildEnvironmentPayload copies this value unchanged, and
            /// passes both build strings through NormalizeVersion.
            /// </summary>
            public string SiteId { get; set; }
            public string SccmBuild { get; set; }
            public string SccmConsoleBuild { get; set; }
            public bool ApplicationsEnabled { get; set; }
            /// <summary>
            /// Copied into the payload as given; nothing in this class checks it against the
            /// settings lists.
            /// </summary>
            public int ProductsEnabledSccm { get; set; }
            /// <summary>
            /// Nullable, and passed through to the payload without any conversion.
            /// </summary>
            public int? SupCertificateManagement { get; set; }

            /// <summary>
            /// Count of active ConfigMgr clients, null if unavailable for this site.
            /// </summary>
            public int? ConfigMgrDeviceCountActive { get; set; }

            /// <summary>
            /// Raw ConfigMgr device count, null if unavailable for this site.
            /// </summary>
            public int? ConfigMgrDeviceCountRaw { get; set; }
        }

        /// <summary>
        /// Aggregated Intune device counts for one tenant.
        /// </summary>
        public sealed class IntuneTenantDeviceCount
        {
            /// <summary>
            /// Copied as given; nothing here checks it against the Ids in settings.IntuneTenants.
            /// </summary>
            public Guid TenantId { get; set; }
            public string TenantFriendlyName { get; set; }

            /// <summary>Active device count, null if unavailable.</summary>
            public int? DeviceCountActive { get; set; }

            /// <summary>Raw device count, null if unavailable.</summary>
            public int? DeviceCountRaw { get; set; }
        }

        /// <summary>
        /// Builds the environment snapshot. The caller supplies WSUS version/type and the aggregated
        /// ConfigMgr and Intune infrastructure data, so the payload builder stays free of DB/SDK calls.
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
            // A null collection becomes empty and null items are dropped. The four fields are
            // copied into new anonymous objects, and ToList evaluates them once, so later changes
            // to the caller's instances do not affect the payload.
            var intuneTenantDevices = (intuneTenantDeviceCounts ?? Enumerable.Empty<IntuneTenantDeviceCount>())
                .Where(t => t != null)
                .Select(t => new
                {
                    TenantId = t.TenantId,
                    TenantFriendlyName = t.TenantFriendlyName,
                    DeviceCountActive = t.DeviceCountActive,
                    DeviceCountRaw = t.DeviceCountRaw
                })
                .ToList();

            // Uses the same null handling as the tenant list. Both build strings are normalized,
            // so a blank or all-zero build becomes null.
            var sccmSitesPayload = (configMgrSites ?? Enumerable.Empty<ConfigMgrSiteTelemetry>())
                .Where(site => site != null)
                .Select(site => new
                {
                    SiteId = site.SiteId,
                    SccmBuild = NormalizeVersion(site.SccmBuild),
                    SccmConsoleBuild = NormalizeVersion(site.SccmConsoleBuild),
                    ApplicationsEnabled = site.ApplicationsEnabled,
                    ProductsEnabledSccm = site.ProductsEnabledSccm,
                    SupCertificateManagement = site.SupCertificateManagement,
                    ConfigMgrDeviceCountActive = site.ConfigMgrDeviceCountActive,
                    ConfigMgrDeviceCountRaw = site.ConfigMgrDeviceCountRaw
                })
                .ToList();

            // DotNetFrameworkVersion falls back to 0 when settings are null. The OS values come
            // from the running process's Environment. An empty WsusDatabaseType becomes null. The
            // Intune totals are sent as given and are not summed from the per-tenant list.
            return new
            {
                Type = "environment_telemetry",
                Version = version,
                PublisherUuid = UsageTelemetryPayload.PublisherUuid,
                DotNetFrameworkVersion = s?.DotNetFrameworkVersion ?? 0,
                OsVersion = Environment.OSVersion.Version.ToString(),
                OsIs64Bit = Environment.Is64BitOperatingSystem,
                ProcessorCount = Environment.ProcessorCount,
                WsusVersion = NormalizeVersion(wsusVersion),
                WsusDatabaseType = string.IsNullOrEmpty(wsusDatabaseType) ? null : wsusDatabaseType,
                IntuneDeviceCountActive = intuneDeviceCountActive,
                IntuneDeviceCountRaw = intuneDeviceCountRaw,
                IntuneTenantDevices = intuneTenantDevices,
                ConfigMgrSites = sccmSitesPayload
            };
        }

        /// <summary>
        /// Builds the usage-details telemetry payload.
        /// </summary>
        public static object BuildDetailsPayload(PublisherUsage u, string version)
        {
            // Unlike the other builders, a null input throws here instead of producing a default
            // payload.
            if (u == null)
                throw new ArgumentNullException(nameof(u));

            // Every field is copied one to one from PublisherUsage, with no filtering or
            // conversion.
            return new
            {
                Type = "usage_details",
                Version = version,
                PublisherUuid = UsageTelemetryPayload.PublisherUuid,
                CloudAttached = u.CloudAttached,
                ConfigApiStarted = u.ConfigApiStarted,
                ConfigApiAccessible = u.ConfigApiAccessible,
                CertValidationErrors = u.CertValidationErrors,
                CertPinningError = u.CertPinningError,
                SignatureValidationError = u.SignatureValidationError,
                ErrorSccmApps = u.ErrorSccmApps,
                ErrorWsusUpdates = u.ErrorWsusUpdates,
                ConfigmgrSourceInvalid = u.ConfigmgrSourceInvalid,
                IntuneAdr = u.IntuneAdr,
                SmtpAlertEnabled = u.SmtpAlertEnabled,
                TeamsWebhookEnabled = u.TeamsWebhookEnabled,
                ProjectedUpdateDate = u.ProjectedUpdateDate,
                WsusUpdatesDeletedDb = u.WsusUpdatesDeletedDb,
                WsusUpdatesFoldersDeleted = u.WsusUpdatesFoldersDeleted,
                WsusUpdatesFoldersDeletedSize = u.WsusUpdatesFoldersDeletedSize,
                FeaturesInProgress = u.FeaturesInProgress,
                ProductSelections = u.ProductSelections,
                AdditionalProperties = u.AdditionalProperties,
                IntuneUsageData = u.IntuneUsageData,
                ConfigMgrUsageData = u.ConfigMgrUsageData
            };
        }

        private static string NormalizeVersion(string version)
        {
            if (string.IsNullOrWhiteSpace(version))
                return null;
            return System.Version.TryParse(version, out var parsed) && parsed == new System.Version(0, 0, 0, 0)
                ? null
                : version;
        }

        /// <summary>
        /// Returns false for null or "", but true for whitespace-only text.
        /// </summary>
        private static bool NotEmpty(string value) => !string.IsNullOrEmpty(value);

        /// <summary>
        /// Returns false for null. Otherwise it enumerates at most the first element to decide.
        /// </summary>
        private static bool Any<T>(IEnumerable<T> source) => source != null && source.Any();
    }
}
