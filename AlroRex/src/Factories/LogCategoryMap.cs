/*
 * Turns a caller-supplied category string into a LogCategory and, through Resolve, into that
 * category's log name. Resolution follows a fixed order: blank input gives Core; the trimmed name
 * is then checked against types registered in LogCategoryRegistry, then against LogCategory member
 * names, then against the built-in table; only after that is it guessed from prefixes and
 * suffixes. Every lookup ignores case. Names that reach the guessing step go, with the chosen log
 * name, to an optional callback at most once per process. That is tracked in a static concurrent
 * set shared by all threads.
 */
using AlroRex.Extensions;
using System;
using System.Collections.Concurrent;
using System.Collections.Generic;

namespace AlroRex.Factories
{
    /// <summary>
    /// Maps the free-form <c>category</c> strings still passed by legacy callers
    /// (e.g. <c>"Intune"</c>, <c>"WorkerSyncSignalRClient"</c>) onto a fixed
    /// <see cref="LogCategory"/> bucket.
    /// <para>
    /// A category that is neither registered, a <see cref="LogCategory"/> name
    /// nor in the table is resolved by name heuristics and reported once per
    /// process through the supplied callback.
    /// </para>
    /// </summary>
    public static class LogCategoryMap
    {
        /// <summary>
        /// Fallback for names that match nothing. Blank input returns LogCategory.Core directly
        /// rather than this constant, so changing Default changes only the unmatched case.
        /// </summary>
        public const LogCategory Default = LogCategory.Core;

        /// <summary>
        /// Explicit assignments for category names passed by callers.
        /// </summary>
        private static readonly IReadOnlyDictionary<string, LogCategory> ExplicitMap =
            new Dictionary<string, LogCategory>(StringComparer.OrdinalIgnoreCase)
            {
                // Intune and the worker/sync flow.
                ["Intune"] = LogCategory.Intune,
                ["IntuneCacheService"] = LogCategory.Intune,
                ["IntunePackageMetadataSynchronizer"] = LogCategory.Sync,
                ["IntuneProxy"] = LogCategory.Intune,
                ["IntuneRepository"] = LogCategory.Intune,
                ["TenantMismatchCheckerViewModel"] = LogCategory.Intune,
                ["Worker"] = LogCategory.Sync,
                ["TenantSynchronizer"] = LogCategory.Sync,
                ["IntuneSynchronizationManager"] = LogCategory.Sync,
                ["RepublishedUpdateManager"] = LogCategory.Sync,
                ["SyncScheduleService"] = LogCategory.Sync,
                ["WorkerSyncSignalRClient"] = LogCategory.Sync,

                // ConfigMgr / WMI.
                ["ConfigMgrContentDownloader"] = LogCategory.ConfigMgr,
                ["ConfigMgrController"] = LogCategory.ConfigMgr,
                ["ConfigMgrProductContentResolver"] = LogCategory.ConfigMgr,
                ["ConfigMgrService"] = LogCategory.ConfigMgr,
                ["BaseWmiRepository"] = LogCategory.ConfigMgr,
                ["SMS_Category_LocalizedProperties"] = LogCategory.ConfigMgr,
                ["SMS_CategoryInstance"] = LogCategory.ConfigMgr,
                ["SMS_DistributionPoint"] = LogCategory.ConfigMgr,
                ["SMS_ObjectContainerNode"] = LogCategory.ConfigMgr,
                ["SMS_SecuredCategory"] = LogCategory.ConfigMgr,
                ["SMS_SecuredCategoryMembership"] = LogCategory.ConfigMgr,

                // Publisher-side WSUS.
                ["WsusController"] = LogCategory.WSUS,
                ["WsusOptionsViewModel"] = LogCategory.WSUS,
                ["SdkWsusRepository"] = LogCategory.WSUS,
                ["WsusAdministrationToolsChecker"] = LogCategory.WSUS,
                ["UnreferencedFoldersViewModel"] = LogCategory.WSUS,
                ["UpdatesModificationWizardViewModel"] = LogCategory.WSUS,

                // Local publishing and content composition.
                ["PublishingDispatcher"] = LogCategory.Publishing,
                ["SeverityCvePriorityStrategy"] = LogCategory.Publishing,
                ["WsusPublisher"] = LogCategory.Publishing,
                ["ConfigMgrPublisher"] = LogCategory.Publishing,
                ["IntunePublisher"] = LogCategory.Publishing,
                ["CabPreparationService"] = LogCategory.Publishing,

                // Diagnostics and reachability.
                ["DiagnosticsService"] = LogCategory.Diagnostics,
                ["DiagnosticsController"] = LogCategory.Diagnostics,
                ["DiagnosticsClient"] = LogCategory.Diagnostics,
                ["EndpointReachabilityService"] = LogCategory.Diagnostics,
                ["EndpointReachabilityBackgroundService"] = LogCategory.Diagnostics,
                ["NetworkReachabilityController"] = LogCategory.Diagnostics,
                ["NetworkReachabilityClient"] = LogCategory.Diagnostics,

                // Audit service.
                ["AuditDelegatingHandler"] = LogCategory.Audit,
                ["EventLogAuditService"] = LogCategory.Audit,

                // Certificates and signing.
                ["CertManager"] = LogCategory.Certificate,
                ["CertificateBindingManager"] = LogCategory.Certificate,
                ["CertificateController"] = LogCategory.Certificate,
                ["CertificateValidationManager"] = LogCategory.Certificate,
                ["CertificateValidationService"] = LogCategory.Certificate,
                ["FileSigner"] = LogCategory.Certificate,
                ["VelverenSecurity"] = LogCategory.Certificate,
                ["VelverenCrypto"] = LogCategory.Certificate,

                // Local Config API boundary.
                ["ConfigApiBackgroundService"] = LogCategory.ConfigApi,
                ["ConfigApiHttpClient"] = LogCategory.ConfigApi,
                ["AuthorizeLocalAdminAttribute"] = LogCategory.ConfigApi,
                ["AuthorizeLocalGroupMemberAttribute"] = LogCategory.ConfigApi,
                ["PermissionsService"] = LogCategory.ConfigApi,
                ["ReadOnlyUiSessionAuthorizationFilter"] = LogCategory.ConfigApi,
                ["HeartbeatController"] = LogCategory.ConfigApi,
                ["HeartbeatService"] = LogCategory.ConfigApi,
                ["HeartbeatClient"] = LogCategory.ConfigApi,
                ["ServiceActionController"] = LogCategory.ConfigApi,
                ["ServiceActionClient"] = LogCategory.ConfigApi,
                ["OperationLockController"] = LogCategory.ConfigApi,
                ["VelverenOperationLockService"] = LogCategory.ConfigApi,
                ["ServiceAvailabilityChecker"] = LogCategory.ConfigApi,
                ["ConfigApiProbe"] = LogCategory.ConfigApi,
                ["HttpClientExtensions"] = LogCategory.ConfigApi,
                ["PermissionsController"] = LogCategory.ConfigApi,
                ["PermissionsClient"] = LogCategory.ConfigApi,
                ["RemoteAccessGuardMiddleware"] = LogCategory.ConfigApi,
                ["RemoteUiProxyFactory"] = LogCategory.ConfigApi,
                ["RemoteUiProxyStore"] = LogCategory.ConfigApi,

                // Cloud API, storage and customer portal.
                ["CatalogApiClient"] = LogCategory.Cloud,
                ["ChunkedFileUploadClient"] = LogCategory.Cloud,
                ["CloudConnectionController"] = LogCategory.Cloud,
                ["CloudFileUploadBackgroundService"] = LogCategory.Cloud,
                ["VelverenStorageService"] = LogCategory.Cloud,
                ["StorageApiClient"] = LogCategory.Cloud,
                ["UsersApiClient"] = LogCategory.Cloud,
                ["GeoApiClient"] = LogCategory.Cloud,
                ["VelverenGeoService"] = LogCategory.Cloud,
                ["CustomerPortalApiClient"] = LogCategory.Cloud,
                ["CloudConnectionApiClient"] = LogCategory.Cloud,
                ["ApiClient"] = LogCategory.Cloud,

                // Self-update and UI session channel.
                ["SelfUpdateController"] = LogCategory.SelfUpdate,
                ["SelfUpdateHub"] = LogCategory.SelfUpdate,
                ["SelfUpdateHubClient"] = LogCategory.SelfUpdate,
                ["SelfUpdateService"] = LogCategory.SelfUpdate,
                ["UiSessionController"] = LogCategory.UiSession,
                ["UiSessionHub"] = LogCategory.UiSession,
                ["UiSessionHubClient"] = LogCategory.UiSession,
                ["UiSessionService"] = LogCategory.UiSession,

                // UI engines, window coordinators, shared services.
                ["ThemeService"] = LogCategory.UI,
                ["ViewPreferenceService"] = LogCategory.UI,
                ["UpdateDetailsViewModel"] = LogCategory.UI,
                ["ProductTreeBindingViewModelBase"] = LogCategory.UI,
                ["ProductTreeContextMenuService"] = LogCategory.UI,
                ["IconCacheService"] = LogCategory.UI,
                ["RallaTix-UI"] = LogCategory.UI,
                ["UI"] = LogCategory.UI,
                ["UiUsageController"] = LogCategory.UI,
                ["UiUsageTelemetryService"] = LogCategory.UI,
                ["UiUsageClient"] = LogCategory.UI,
                ["MainSettingsWindow"] = LogCategory.UI,
                ["SubFormFactory"] = LogCategory.UI,
                ["RightClickOptionsResolver"] = LogCategory.UI,
                ["CustomProductsDataLoader"] = LogCategory.UI,
                ["PublicCatalogDataLoader"] = LogCategory.UI,

                // Download and content management.
                ["DownloadManager"] = LogCategory.Download,
                ["FileDownloader"] = LogCategory.Download,
                ["FileRetriever"] = LogCategory.Download,
                ["FileCacheManager"] = LogCategory.Download,
                ["LocalContentManager"] = LogCategory.Download,
                ["LocalContentManagerFactory"] = LogCategory.Download,
                ["LocalContentClient"] = LogCategory.Download,
                ["LocalContentController"] = LogCategory.Download,
                ["LocalContentRepository"] = LogCategory.Download,
                ["LocalContentUploadService"] = LogCategory.Download,
                ["AdditionalContentClient"] = LogCategory.Download,
                ["AdditionalContentController"] = LogCategory.Download,
                ["AdditionalContentRepository"] = LogCategory.Download,
                ["AdditionalContentUploadService"] = LogCategory.Download,
                ["QueueManager"] = LogCategory.Download,

                // Auth and notifications.
                ["VelverenAadTokenProvider"] = LogCategory.Auth,
                ["VelverenUserTokenProvider"] = LogCategory.Auth,
                ["VelverenPublisherTokenProvider"] = LogCategory.Auth,
                ["VelverenUserAuthSettingsService"] = LogCategory.Auth,
                ["GraphMailService"] = LogCategory.Notifications,
                ["GraphMailTokenProvider"] = LogCategory.Notifications,
                ["NotificationMailService"] = LogCategory.Notifications,
                ["SmtpMailService"] = LogCategory.Notifications,
                ["Notificator"] = LogCategory.Notifications,
                ["WorkerReportGenerator"] = LogCategory.Notifications,
                ["SyncDigestReportService"] = LogCategory.Notifications,
                ["SyncReportDigestBackgroundService"] = LogCategory.Notifications,

                // Products, vendors, catalogs and filters.
                ["ApiPackageRepository"] = LogCategory.Products,
                ["ApplicableArchitectureService"] = LogCategory.Products,
                ["PackageController"] = LogCategory.Products,
                ["PackageClient"] = LogCategory.Products,
                ["PackageService"] = LogCategory.Products,
                ["TenantIconClient"] = LogCategory.Products,
                ["TenantIconController"] = LogCategory.Products,
                ["VelverenCatalogService"] = LogCategory.Products,
                ["CustomCatalogService"] = LogCategory.Products,
                ["ProductCopyService"] = LogCategory.Products,
                ["ProductMatchingService"] = LogCategory.Products,
                ["ProductSelectionsController"] = LogCategory.Products,
                ["ProductSelectionsClient"] = LogCategory.Products,
                ["SupportedProductsController"] = LogCategory.Products,
                ["SupportedProductsService"] = LogCategory.Products,
                ["SupportedProductsClient"] = LogCategory.Products,
                ["SupportedVendorsRepository"] = LogCategory.Products,
                ["FilterClient"] = LogCategory.Products,

                // Licensing and usage.
                ["LicenseController"] = LogCategory.License,
                ["LicenseRepository"] = LogCategory.License,
                ["LicenseClient"] = LogCategory.License,
                ["UsageService"] = LogCategory.License,
                ["UsageDebugClient"] = LogCategory.License,
                ["UsageDebugController"] = LogCategory.License,
                ["UsageSessionClient"] = LogCategory.License,
                ["UsageSessionController"] = LogCategory.License,

                // Jobs, settings, resiliency and assemblies.
                ["JobManagerBackgroundService"] = LogCategory.Jobs,
                ["JobsController"] = LogCategory.Jobs,
                ["JobsClient"] = LogCategory.Jobs,
                ["SyncResultRepository"] = LogCategory.Sync,
                ["InboxRepository"] = LogCategory.Resiliency,
                ["InboxReceiver"] = LogCategory.Resiliency,
                ["InboxProcessorService"] = LogCategory.Resiliency,
                ["InboxTelemetryService"] = LogCategory.Resiliency,
                ["CoreSettings"] = LogCategory.Settings,
                ["CoreSettingsController"] = LogCategory.Settings,
                ["CoreSettingsService"] = LogCategory.Settings,
                ["XmlCoreSettingsRepository"] = LogCategory.Settings,
                ["SettingsApiClient"] = LogCategory.Settings,
                ["SettingsConfigApiClient"] = LogCategory.Settings,
                ["FlagHelper"] = LogCategory.Settings,
                ["FeatureManagerController"] = LogCategory.Settings,
                ["FeatureManagerRepository"] = LogCategory.Settings,
                ["FeatureManagerClient"] = LogCategory.Settings,
                ["ModelsLog"] = LogCategory.Libraries,
                ["FileSystemLog"] = LogCategory.Libraries,
                ["SqlLog"] = LogCategory.Libraries,
                ["MsiReaderLog"] = LogCategory.Libraries,
                ["DependencyProvidersLog"] = LogCategory.Libraries,
                ["ControlsLog"] = LogCategory.Libraries,
                ["AppMigrationService"] = LogCategory.Migration,
                ["AppMigrationSignalRClient"] = LogCategory.Migration,
                ["AppMigrationHub"] = LogCategory.Migration,
                ["AppMigrationHubClient"] = LogCategory.Migration,
                ["CloudMigrationSignalRClient"] = LogCategory.Migration,
                ["MigrationApiClient"] = LogCategory.Migration,
                ["VelverenMigrationService"] = LogCategory.Migration,
                ["MigrationViewModel"] = LogCategory.Migration,
                ["MigrationUploadService"] = LogCategory.Migration,
                ["EventAggregator"] = LogCategory.Core,
                ["ProxyFactory"] = LogCategory.Core,
                ["CvePatchService"] = LogCategory.Core,
                ["Program"] = LogCategory.Core,
                ["StartupPerf"] = LogCategory.Core,
                ["ReaderWriterLockSlimProvider"] = LogCategory.Core,
            };

        // Each unmapped name is reported once per process.
        private static readonly ConcurrentDictionary<string, byte> UnmappedSeen =
            new ConcurrentDictionary<string, byte>(StringComparer.OrdinalIgnoreCase);

        /// <summary>
        /// Resolves a category string to its file/channel name.
        /// </summary>
        public static string Resolve(string category, Action<string, string>? onUnmapped = null)
        {
            // Wraps ResolveCategory and converts the result with the ToLogName extension, so both
            // entry points share one lookup order and the same once-per-name reporting.
            return ResolveCategory(category, onUnmapped).ToLogName();
        }

        public static LogCategory ResolveCategory(string category, Action<string, string>? onUnmapped = null)
        {
            // Null, empty and white-space-only names return Core at once; they are never looked
            // up, never guessed and never reported.
            if (string.IsNullOrWhiteSpace(category))
                return LogCategory.Core;

            // Trimming first means " Intune " and "Intune" resolve alike, and both the unmapped
            // set and the callback receive the trimmed form. The registry step that follows takes
            // precedence over the enum check and the table, so a type registered under a table key
            // such as CertManager overrides that table entry.
            category = category.Trim();

            // Assignments registered for a type take precedence.
            if (LogCategoryRegistry.TryResolve(category, out var declared))
                return declared;

            // A caller passing a category name directly is not a miss to report.
            if (Enum.TryParse<LogCategory> (category, ignoreCase: true, out var explicitCategory)
                && Enum.IsDefined (typeof (LogCategory), explicitCategory))
                return explicitCategory;

            // The enum step above accepts any member name in any case. Enum.TryParse also accepts
            // digit strings, and IsDefined then keeps only those equal to a defined member, so an
            // undefined number falls through to this table and to the guess. Table keys that are
            // also member names, such as "Intune" and "UI", are answered by the enum step first,
            // with the same result; the table itself ignores case, so "intuneproxy" matches
            // IntuneProxy.
            if (ExplicitMap.TryGetValue(category, out var mapped))
                return mapped;

            // Only names missed by every earlier step get here. The guess is recomputed on each
            // call, even for names already reported, since only the reporting is remembered.
            var resolved = ResolveByHeuristic(category);

            // TryAdd runs only when a callback is given, so a call without one leaves the name
            // unrecorded and a later call with a callback still reports it. The name is marked
            // before the callback runs, so a callback that throws is not retried for that name.
            // Names that differ only in case count as one.
            if (onUnmapped is not null && UnmappedSeen.TryAdd(category, 0))
                onUnmapped(category, resolved.ToLogName());

            return resolved;
        }

        /// <summary>Fallback for categories that arrive as runtime type names.</summary>
        private static LogCategory ResolveByHeuristic(string category)
        {
            // Tests run top to bottom and the first hit wins, so order decides overlaps:
            // "IntuneAppPublisher" lands in Publishing because the Publisher suffix is tested
            // before the Intune prefix.
            if (EndsWith (category, "Publisher") || StartsWith (category, "Publishing"))
                return LogCategory.Publishing;

            // Any name containing "Synchroniz" counts as Sync, and this test precedes the Intune
            // prefix, so "IntuneTenantSynchronizer" resolves to Sync, not Intune.
            if (string.Equals (category, "Worker", StringComparison.OrdinalIgnoreCase)
                || StartsWith (category, "Sync")
                || EndsWith (category, "Synchronizer")
                || category.IndexOf ("Synchroniz", StringComparison.OrdinalIgnoreCase) >= 0)
                return LogCategory.Sync;

            // Reached only by Intune-prefixed names without Publisher or sync wording, e.g.
            // "IntuneGraphHelper".
            if (StartsWith (category, "Intune"))
                return LogCategory.Intune;

            // Tested before ConfigMgr; both share the "Config" start, but "ConfigMgrService" does
            // not match "ConfigApi" and falls through to the next test.
            if (StartsWith (category, "ConfigApi")
                || StartsWith (category, "RemoteUi")
                || StartsWith (category, "RemoteAccess")
                || StartsWith (category, "Permissions")
                || StartsWith (category, "Heartbeat")
                || StartsWith (category, "ServiceAction"))
                return LogCategory.ConfigApi;

            // Prefix tests ignore case, so "Sms" already covers "SMS_" names. Any WMI-prefixed
            // name such as "WmiQueryRunner" also lands here.
            if (StartsWith (category, "ConfigMgr")
                || StartsWith (category, "Sms")
                || StartsWith (category, "SMS_")
                || StartsWith (category, "Wmi"))
                return LogCategory.ConfigMgr;

            // Only the Wsus prefix counts; a name that merely ends in Wsus falls through.
            if (StartsWith (category, "Wsus"))
                return LogCategory.WSUS;

            // The short "Cert" prefix also catches names like "CertStore". Because this test
            // precedes the Migration test, "CertMigrationTool" resolves to Certificate.
            if (StartsWith (category, "Cert")
                || StartsWith (category, "FileSigner")
                || StartsWith (category, "VelverenSecurity")
                || StartsWith (category, "VelverenCrypto"))
                return LogCategory.Certificate;

            if (StartsWith (category, "SelfUpdate"))
                return LogCategory.SelfUpdate;

            // SelfUpdate and UiSession are matched only as prefixes; "UiSettings" matches neither,
            // has no ViewModel suffix and ends at Default.
            if (StartsWith (category, "UiSession"))
                return LogCategory.UiSession;

            // Migration matches anywhere in the name, but only after the earlier tests:
            // "TenantMigrationRunner" is Migration, while "IntuneMigration" was already taken as
            // Intune.
            if (category.IndexOf ("Migration", StringComparison.OrdinalIgnoreCase) >= 0)
                return LogCategory.Migration;

            // Storage counts as either a prefix or a suffix, so "BlobStorage" and "StorageQueue"
            // both go to Cloud.
            if (StartsWith (category, "Cloud")
                || StartsWith (category, "Storage")
                || StartsWith (category, "CustomerPortal")
                || EndsWith (category, "Storage"))
                return LogCategory.Cloud;

            // License prefix only; a new name such as "UsageReporter" does not match here and ends
            // at Default.
            if (StartsWith (category, "License"))
                return LogCategory.License;

            if (StartsWith (category, "Diagnostics"))
                return LogCategory.Diagnostics;

            // Audit prefix, or an AuditService suffix such as "EventLogAuditService".
            if (StartsWith (category, "Audit") || EndsWith (category, "AuditService"))
                return LogCategory.Audit;

            // Only the two content-store prefixes count; a download name like "FileDownloader"
            // resolves to Download only through the table and otherwise falls to Default.
            if (StartsWith (category, "AdditionalContent") || StartsWith (category, "LocalContent"))
                return LogCategory.Download;

            // Product-prefixed names go to Products except those starting with ProductTree, which
            // continue down. "ProductTreeViewModel" ends up UI through its suffix, and
            // "ProductTreeService" ends at Default.
            if (StartsWith (category, "Package")
                || (StartsWith (category, "Product") && !StartsWith (category, "ProductTree"))
                || StartsWith (category, "SupportedProducts")
                || StartsWith (category, "SupportedVendors"))
                return LogCategory.Products;

            // The singular prefix also matches "Jobs..." and "JobManager...".
            if (StartsWith (category, "Job"))
                return LogCategory.Jobs;

            // CoreSettings and FeatureManager prefixes only; "SettingsApiClient" does not match
            // and falls to Default.
            if (StartsWith (category, "CoreSettings") || StartsWith (category, "FeatureManager"))
                return LogCategory.Settings;

            // Every TokenProvider suffix counts as Auth here, although the table sends
            // GraphMailTokenProvider to Notifications. An unlisted "SmtpMailTokenProvider" would
            // therefore resolve to Auth.
            if (EndsWith (category, "TokenProvider"))
                return LogCategory.Auth;

            // A name ending in MailService ends in Service, not Mail, so both suffixes are tested:
            // "GraphMail" and "NotificationMailService" both match.
            if (EndsWith (category, "Mail") || EndsWith (category, "MailService"))
                return LogCategory.Notifications;

            // UI comes last, so a ViewModel whose prefix matched earlier keeps that category:
            // "LicenseViewModel" is License, while "OrdersViewModel" is UI.
            if (EndsWith (category, "ViewModel") || StartsWith (category, "Theme") || StartsWith (category, "ViewPreference"))
                return LogCategory.UI;

            // Nothing matched, so the name falls back to Default, which is Core.
            return Default;
        }

        /// <summary>
        /// Ordinal, case-insensitive comparison, so results do not depend on the current culture.
        /// </summary>
        private static bool StartsWith(string value, string prefix) =>
            value.StartsWith(prefix, StringComparison.OrdinalIgnoreCase);

        private static bool EndsWith(string value, string suffix) =>
            value.EndsWith(suffix, StringComparison.OrdinalIgnoreCase);
    }
}
