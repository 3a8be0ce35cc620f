/*
 * Builds the dependency-injection registrations for three hosts of the same program: the
 * background worker, the interactive UI and an integration-test harness, each as an extension
 * method on IServiceCollection. Each host first sets up logging the same way: the default
 * framework providers are replaced by the velveren logger, two framework categories are muted,
 * logger options receive a log folder, and a factory delegate builds one logger per category. The
 * worker's log folder is the registry value when set, else a Logs folder beside the install. The
 * UI write-probes its folder and falls back to per-user folders. After logging, each method
 * registers its own mix of services, hosted background services and HTTP clients, and the UI uses
 * API-backed repositories where the worker uses local ones.
 */
using velveren.Logger;
using velveren.Logger.Extensions;
using Microsoft.Extensions.Configuration;
using Microsoft.Extensions.Logging;
using TallaLin.Implementations;
using AlroRex;
using AlroRex.ConfigApi;
using AlroRex.ConfigApi.Client;
using AlroRex.ConfigApi.Client.Interfaces;
using AlroRex.ConfigApi.Server;
using AlroRex.ConfigMgr;
using AlroRex.Crypto;
using AlroRex.Diagnostics;
using AlroRex.Events;
using AlroRex.Extensions;
using AlroRex.Factories;
using AlroRex.Factories.Interfaces;
using AlroRex.Intune;
using AlroRex.Net;
using AlroRex.Net.Reachability;
using AlroRex.Providers;
using AlroRex.Repositories;
using AlroRex.Repositories.Interfaces;
using AlroRex.Resiliency;
using AlroRex.Resiliency.Interfaces;
using AlroRex.Resiliency.Migration;
using AlroRex.Services;
using AlroRex.Services.Interfaces;
using AlroRex.Settings;
using TallaLin.Interfaces;
using Microsoft.Extensions.DependencyInjection;
using AlroRex.Audit;
using AlroRex.Jobs;
using System;
using System.Net;
using System.Threading;
using System.ServiceProcess;
using System.IO;
using System.Reflection;
using Microsoft.Extensions.Hosting;
using CylaTra;
using IxnoVik;
using NorviNor;
using NorviNor.Publishing;
using MelviLio;
using Factories = AlroRex.Factories;

namespace SelviNo
{
    /// <summary>
    /// Holds only constants, private helpers and extension methods. No field keeps state between
    /// calls, so each host method can run against its own service collection.
    /// </summary>
    public static class DependencyInjectionConfig
    {
        /// <summary>
        /// Used as MaxLogFileSize in the framework logger options and in every per-category logger
        /// configuration that all three hosts build.
        /// </summary>
        private const int DefaultMaxLogFileSizeMb = 10;
        /// <summary>
        /// Used as MaxLogFileCount in the same places as the size limit above, so every log written
        /// by these hosts shares both limits.
        /// </summary>
        private const int DefaultMaxLogFileCount = 10;

        /// <summary>
        /// Returns the Logs subfolder of the install directory reported by FileSystem, or of the
        /// executing assembly's folder when that report is blank. For example, an install directory
        /// of C:\App gives C:\App\Logs. Only a path is built here. No folder is created, and
        /// nothing is probed.
        /// </summary>
        private static string GetDefaultLogPath()
        {
            var basePath = FileSystem.GetInstallDirectory();
            // A null, empty or whitespace-only result counts as no install directory, which sends
            // the lookup to the assembly location.
            if (string.IsNullOrWhiteSpace(basePath))
            {
                // Assembly.Location is the file path of the loaded assembly, so its directory is
                // the folder that holds the running binaries.
                basePath = Path.GetDirectoryName(Assembly.GetExecutingAssembly().Location);
            }

            return Path.Combine(basePath, "Logs");
        }

        // Two noisy framework categories are silenced completely:
        //   * System.Net.Http.HttpClient — per-request "Request starting" /
        //     "Request finished" lines for every outbound HTTP call.
        //   * Microsoft.Hosting.Lifetime — host start / shutdown messages.
        private static void SuppressNoisyFrameworkLogCategories(ILoggingBuilder builder)
        {
            // LogLevel.None lets no level through for these categories. Framework filters match by
            // category prefix, so subcategories such as the named HttpClient loggers are muted as
            // well.
            builder.AddFilter("System.Net.Http.HttpClient", Microsoft.Extensions.Logging.LogLevel.None);
            builder.AddFilter("Microsoft.Hosting.Lifetime", Microsoft.Extensions.Logging.LogLevel.None);
        }

        /// <summary>
        /// Prefers the log path stored in the registry, read through
        /// LoggingConfigurationSynchronizer. A null, empty or whitespace value falls through to the
        /// default Logs folder. The worker host always uses this result. The UI host uses it only
        /// when the service is found installed on the same machine.
        /// </summary>
        private static string ResolveConfiguredLogPath()
        {
            var registryPath = LoggingConfigurationSynchronizer.GetRegistryLogPath();
            if (!string.IsNullOrWhiteSpace(registryPath))
            {
                return registryPath;
            }

            return GetDefaultLogPath();
        }

        /// <summary>
        /// Picks the UI log folder in stages. It starts from the configured path if the service is
        /// installed here, or the default path if not. That folder is write-probed. If the probe
        /// fails, the first per-user candidate that passes its own probe is used.
        /// </summary>
        private static string ResolveUiLogPath()
        {
            // Localhost installs share one configured folder between the service
            // and interactive UI. Workstation-only installs cannot write to
            // ProgramData, so keep UI diagnostics in a writable local folder.
            var isServiceInstalled = IsServiceInstalledLocally();
            // On a workstation without the service, the registry is never read. The default Logs
            // folder beside the binaries is probed instead.
            var configuredLogPath = isServiceInstalled
                ? ResolveConfiguredLogPath()
                : GetDefaultLogPath();

            // A failed probe, which includes a blank path, moves the search to the per-user
            // candidates. This keeps the UI from logging to a folder the current user cannot write
            // to.
            if (!CanWriteToLogDirectory(configuredLogPath))
            {
                return GetUserWritableLogPath();
            }

            return configuredLogPath;
        }

        /// <summary>
        /// Walks the candidates from PublisherUiLogPaths in the order they are returned and takes
        /// the first one that passes CanWriteToLogDirectory. When the list is empty or every probe
        /// fails, it returns the default Logs folder without probing it.
        /// </summary>
        private static string GetUserWritableLogPath()
        {
            foreach (var candidate in PublisherUiLogPaths.GetWriteProbeCandidates())
            {
                try
                {
                    if (CanWriteToLogDirectory(candidate))
                    {
                        return candidate;
                    }
                }
                catch
                {
                    // Try the next per-user candidate.
                }
            }

            // Reached only when there are no candidates or none of them passed the write probe.
            return GetDefaultLogPath();
        }

        /// <summary>
        /// Tests writability by actually writing. The configured path is mapped to its effective
        /// directory, that directory is created, and one byte is written to a uniquely named
        /// temporary file that the OS deletes on close. Any exception, such as access denied, an
        /// invalid path or a full disk, yields false. A null or blank path yields false without
        /// touching the disk.
        /// </summary>
        private static bool CanWriteToLogDirectory(string configuredLogPath)
        {
            if (string.IsNullOrWhiteSpace(configuredLogPath))
            {
                return false;
            }

            try
            {
                // The probe runs in the directory PublisherUiLogPaths derives from the configured
                // path, not in the raw configured string itself.
                var logDirectory = PublisherUiLogPaths.GetEffectiveLogDirectory(configuredLogPath);
                // CreateDirectory does nothing when the folder already exists and creates any
                // missing parents otherwise. Lacking the right to create it throws, and the catch
                // turns that into false.
                Directory.CreateDirectory(logDirectory);

                // A new GUID in N format (32 hex digits, no dashes) gives each probe its own name,
                // so probes from several processes at once do not collide.
                var probePath = Path.Combine(logDirectory, $".write-probe-{Guid.NewGuid():N}.tmp");
                // CreateNew throws if the name already exists, so an existing file is never
                // overwritten. A buffer size of 1 turns off buffering. DeleteOnClose removes the
                // file when the stream is disposed, so a successful probe leaves nothing behind.
                using (var stream = new FileStream(probePath, FileMode.CreateNew, FileAccess.Write, FileShare.None, 1, FileOptions.DeleteOnClose))
                {
                    // Writing a byte makes the check cover write access, not only the right to
                    // create an empty file.
                    stream.WriteByte(0);
                }

                return true;
            }
            catch
            {
                return false;
            }
        }

        /// <summary>
        /// Returns true when a Windows service named "EvtaLor" is registered on this
        /// machine. Any error during the lookup, including access denied, gives false.
        /// </summary>
        private static bool IsServiceInstalledLocally()
        {
            try
            {
                // Creating a ServiceController does not contact the service manager. Reading
                // Status does, and it throws when no such service exists, so the read below is
                // what performs the check.
                using var controller = new ServiceController("EvtaLor");
                var _ = controller.Status;
                return true;
            }
            catch
            {
                return false;
            }
        }

        /// <summary>
        /// Fills the options that the framework logging provider reads. Callers pass the event-log
        /// source, the log file name and the folder. Everything else is fixed: the event log name,
        /// the size and count limits from the constants, a Debug minimum severity, and
        /// SplitLogByService turned off.
        /// </summary>
        private static void ConfigureFrameworkLoggerOptions(
            VelverenLoggerConfiguration opts,
            string eventLogSource,
            string logName,
            string logPath)
        {
            opts.LogPath = logPath;
            opts.LogName = logName;
            opts.EventLogName = "RallaTix Publishing Service";
            opts.EventLogSource = eventLogSource;
            opts.MaxLogFileSize = DefaultMaxLogFileSizeMb;
            opts.MaxLogFileCount = DefaultMaxLogFileCount;
            opts.MinimumSeverity = Microsoft.Extensions.Logging.LogLevel.Debug;
            opts.SplitLogByService = false;
        }

        /// <summary>
        /// Ties six concrete classes to log categories with AssignLogCategory: three to Intune, two
        /// to Sync and one to ConfigMgr. All three hosts call it right after registering
        /// Factories.LoggerFactory. It returns the collection, so it can be chained.
        /// </summary>
        private static IServiceCollection RegisterLogCategoryAssignments(this IServiceCollection services)
        {
            return services.AssignLogCategory<IntuneRepository>(LogCategory.Intune)
                .AssignLogCategory<IntuneProxy>(LogCategory.Intune)
                .AssignLogCategory<IntuneCacheService>(LogCategory.Intune)
                .AssignLogCategory<SyncScheduleService>(LogCategory.Sync)
                .AssignLogCategory<IntunePackageMetadataSynchronizer>(LogCategory.Sync)
                .AssignLogCategory<ConfigMgrService>(LogCategory.ConfigMgr);
        }

        /// <summary>
        /// Registers the WSUS administration tools checker as a singleton. All three hosts share
        /// this registration through this helper.
        /// </summary>
        private static IServiceCollection RegisterWsusAdministrationToolsChecker(this IServiceCollection services)
        {
            return services.AddSingleton<IWsusAdministrationToolsChecker, WsusAdministrationToolsChecker>();
        }

        /// <summary>
        /// Registers everything the background worker host runs: logging, local data access (XML
        /// core settings, SQL and WMI ConfigMgr access, the SDK WSUS repository), hosted background
        /// services, cloud HTTP clients and the publishing pipeline. Several services are
        /// registered as concrete singletons and then forwarded to the host or to an interface, so
        /// one instance serves every role. It returns the same collection for chaining.
        /// </summary>
        public static IServiceCollection ConfigureWorkerServices(this IServiceCollection services)
        {
            services.AddLogging(builder =>
            {
                // Removing the default providers means only the velveren logger receives framework
                // log output, so messages are not duplicated to the console or debug providers.
                builder.ClearProviders();
                builder.AddVelverenLogger();
                SuppressNoisyFrameworkLogCategories(builder);
            });

            // The Configure delegate runs when the options are first built, not at registration
            // time. The registry-or-default folder is therefore resolved then, under the Worker
            // event source.
            services.Configure<VelverenLoggerConfiguration>(opts =>
            {
                ConfigureFrameworkLoggerOptions(opts, "Worker", "RallaTix", ResolveConfiguredLogPath());
            });
            // Resolve logger configuration for worker diagnostics paths.
            services.AddSingleton<VelverenLoggerConfiguration>(sp =>
            {
                // GetRequiredService throws if the host has not registered IConfiguration. This
                // factory runs once, on the first resolution of the singleton.
                var configuration = sp.GetRequiredService<IConfiguration>();

                // If the configuration has a "Logging:VelverenLogger" section, that section is
                // used as it is. The registry path and the defaults below then apply only when the
                // section is absent.
                var fromConfig = configuration.GetSection("Logging:VelverenLogger").Get<VelverenLoggerConfiguration>();
                // Get returns null when the section is missing or has no values. Only in that case
                // are the defaults below built.
                if (fromConfig != null)
                    return fromConfig;

                // Defaults used when no configuration section exists. The registry-or-default
                // folder is resolved again here, independently of the options delegate above.
                var loggerConfig = new VelverenLoggerConfiguration
                {
                    LogPath = ResolveConfiguredLogPath(),
                    LogName = "RallaTix",
                    MaxLogFileSize = DefaultMaxLogFileSizeMb,
                    MaxLogFileCount = DefaultMaxLogFileCount,
                    EventLogName = "RallaTix Publishing Service",
                    EventLogSource = "Worker",
                    MinimumSeverity = Microsoft.Extensions.Logging.LogLevel.Debug,
                    SplitLogByService = true,
                    EnableBaseLog = true
                };

                return loggerConfig;
            });

            // Registers a factory delegate, not a logger. Each call maps a category string through
            // LogCategoryMap to a group and builds a new VelverenLogger named after that group.
            // Every logger made this way reads the same configuration singleton through its
            // lambda, captured when the delegate is first resolved.
            services.AddSingleton<Func<string, VelverenLogger>>(sp =>
            {
                // Single shared config instance — read by every logger produced by this factory.
                var sharedConfig = sp.GetRequiredService<VelverenLoggerConfiguration>();

                // Runs once per requested category, and nothing is cached. Two calls with the same
                // category string return two separate logger instances.
                return category =>
                {
                    // The second argument is a callback that receives the raw category and the
                    // group chosen for it. The callback writes its Debug line on a separate,
                    // short-lived logger created for that group.
                    var owningAssembly = LogCategoryMap.Resolve(category, (raw, grp) =>
                    {
                        // Emit a debug line naming the unknown category so it can be
                        // added to LogCategoryMap.
                        new VelverenLogger(grp, () => sharedConfig).LogDebug(
                            $"LogCategoryMap: category '{raw}' has no explicit mapping; bucketed to '{grp}'. " +
                            "Add it to LogCategoryMap to tune.");
                    });
                    // The returned logger is named after the resolved group, not the raw category
                    // string.
                    return new VelverenLogger(owningAssembly, () => sharedConfig);
                };
            });
            // Other registrations in this file ask for Factories.ILoggerFactory and call
            // CreateInstance with a name, as the VelverenCrypto registration and the lock-provider
            // helper do.
            services.AddSingleton<Factories.ILoggerFactory, Factories.LoggerFactory>();
            services.RegisterLogCategoryAssignments();
            services.RegisterWsusAdministrationToolsChecker();

            // The generic host starts hosted services one after another in registration order, so
            // these two start before every hosted service registered later in this method.
            services.AddHostedService<TimeZoneCacheSynchronizer>();
            services.AddHostedService<LoggingConfigurationSynchronizer>();

            services.AddSingleton<IUsageService, UsageService>();
            services.AddPublisherUsageClient();
            services.AddSingleton<ISyncScheduleService, SyncScheduleService>();
            services.AddSingleton<ISyncResultRepository, SyncResultRepository>();
            services.AddSingleton<ISyncResultService, SyncResultService>();
            services.AddSingleton<ISyncScheduleConflictService, SyncScheduleConflictService>();
            services.AddSingleton<ISyncRunMonitor, SyncRunMonitor>();
            services.AddSingleton<ISyncDigestReportService, SyncDigestReportService>();
            // Registered as a concrete singleton and then added as a hosted service that resolves
            // that singleton, so the host runs the same instance that other code can inject. A
            // plain AddHostedService<T> would build a second, separate instance from the type.
            services.AddSingleton<SyncReportDigestBackgroundService>();
            services.AddHostedService(sp => sp.GetRequiredService<SyncReportDigestBackgroundService>());
            services.Configure<HeartbeatOptions>(config =>
            {
                // HeartbeatInterval used by the background interval loop.
                config.HeartbeatInterval = TimeSpan.FromHours(4);
            });
            // Added with plain AddHostedService, so the host builds HeartbeatService from its type
            // and passes it the four-hour HeartbeatOptions set above.
            services.AddHostedService<HeartbeatService>();
            services.AddSingleton<IUiSessionService, UiSessionService>();
            services.AddSingleton<IUiUsageTelemetryService, UiUsageTelemetryService>();
            services.AddSingleton<IVelverenOperationLockService, VelverenOperationLockService>();
            // This call passes ServiceLifetime.Singleton explicitly. The UI host calls the same
            // helper without a lifetime argument.
            services.AddAnonymousHttpClient<ISupportedProductsService, SupportedProductsService>(ServiceLifetime.Singleton);
            services.AddProxiedHttpClient<ICatalogIconService, CatalogIconService>(ServiceLifetime.Singleton);
            services.AddSingleton<IVelverenCatalogService, VelverenCatalogService>();
            services.AddSingleton<CustomCatalogService>();
            services.AddLicenseApiClient<ICustomerPortalApiClient, CustomerPortalApiClient>();
            services.AddSingleton<IPackageRepository, InternetPackageRepository>();
            services.AddSingleton<IPackageService, PackageService>();
            // The hosted service is resolved through the IPackageService interface, so the
            // instance the host starts is the same one that callers of IPackageService receive.
            services.AddHostedService<IPackageService>(sp => sp.GetRequiredService<IPackageService>());
            services.AddSingleton<IProductMatchingService, ProductMatchingService>();
            services.AddSingleton<IProductConfigurationService, ProductConfigurationService>();
            services.AddSingleton<IProductCopyService, ProductCopyService>();
            services.AddSingleton<ISupportedVendorsRepository, SupportedVendorsRepository>();
            // The vendor factory is created here, during registration, and the container hands out
            // this one object. Because the container does not construct it, nothing is injected
            // into it.
            services.AddSingleton<IVendorFactory>(new VelverenVendorFactory());
            services.AddConfigApiHttpClient<ISupportedProductsClient, SupportedProductsClient>();
            services.AddSingleton<IIntuneCacheService, IntuneCacheService>();
            // Transient: each resolution builds a new IntuneRepository, while the factory and the
            // cache registered around it are singletons.
            services.AddTransient<IIntuneRepository, IntuneRepository>();
            services.AddSingleton<IFactory<IIntuneRepository>, IntuneRepositoryFactory>();
            services.AddSingleton<IIntuneReportDatabaseFactory, IntuneReportDatabaseFactory>();
            services.AddSingleton<IFactory<IIntuneReportRepository>, IntuneReportFactory>();
            // The report repository is built once, by its factory, on first resolution. The
            // registered service type is whatever CreateInstance is declared to return.
            services.AddSingleton(sp =>
            {
                var intuneRepoFactory = sp.GetRequiredService<IFactory<IIntuneReportRepository>>();
                return intuneRepoFactory.CreateInstance();
            });
            services.AddSingleton<IIntuneReportBackgroundService, IntuneReportBackgroundService>();
            // The same forwarding pattern as above: the host starts the singleton that is
            // registered for IIntuneReportBackgroundService.
            services.AddHostedService(sp => sp.GetRequiredService<IIntuneReportBackgroundService>());
            services.AddSingleton<IProductConfigurationTrackingRepository, ProductConfigurationTrackingRepository>();
            services.AddSingleton<IInboxRepository, InboxRepository>();
            services.AddSingleton<IInboxTelemetryService, InboxTelemetryService>();
            services.AddSingleton<IInboxReceiver, InboxReceiver>();
            services.AddSingleton<IMigrationUploadService, MigrationUploadService>();
            // Six IInboxConsumer implementations share one interface. Resolving
            // IEnumerable<IInboxConsumer> gives all six in this order, while resolving a single
            // IInboxConsumer gives only the last one, AppsFullResyncConsumer.
            services.AddSingleton<IInboxConsumer, SingleFileUploadConsumer>();
            services.AddSingleton<IInboxConsumer, MultiFileUploadConsumer>();
            services.AddSingleton<IInboxConsumer, AdditionalFileUploadConsumer>();
            services.AddSingleton<IInboxConsumer, EnableMigrationConsumer>();
            services.AddSingleton<IInboxConsumer, ResyncMigrationConsumer>();
            services.AddSingleton<IInboxConsumer, AppsFullResyncConsumer>();
            // Added from its type, so the host builds InboxProcessorService with whatever it
            // requests, such as the consumer list above.
            services.AddHostedService<InboxProcessorService>();
            services.AddSingleton<IConfigurationDeletionService, ConfigurationDeletionService>();
            services.AddSingleton<ILocalContentManager, LocalContentManager>();
            services.AddSingleton<ILocalContentRepository, LocalContentRepository>();
            services.AddSingleton<ILocalContentUploadService, LocalContentUploadService>();
            services.AddSingleton<IAdditionalContentRepository, AdditionalContentRepository>();
            services.AddSingleton<IAdditionalContentUploadService, AdditionalContentUploadService>();
            services.AddSingleton<ITenantIconService, TenantIconService>();
            services.AddSingleton<IPermissionsService, PermissionsService>();
            services.AddSingleton<IAuditService, EventLogAuditService>();
            services.AddSingleton<IFactory<IDownloader>, DownloaderFactory>();
            // Transient: every consumer gets its own FileCacheManager, while the installer cache
            // on the next line is one shared instance.
            services.AddTransient<IFileCacheManager, FileCacheManager>();
            services.AddSingleton<ISharedInstallerCache, SharedInstallerCache>();
            services.AddSingleton<VelverenSecurity>();
            services.AddSingleton<IEventAggregator, EventAggregator>();
            services.AddConfigApiHttpClient<IHeartbeatClient, HeartbeatClient>();
            services.AddConfigApiHttpClient<IUiSessionClient, UiSessionClient>();
            services.AddConfigApiHttpClient<IUiUsageClient, UiUsageClient>();
            services.AddConfigApiHttpClient<IUsageSessionClient, UsageSessionClient>();
            services.AddConfigApiHttpClient<IUsageDebugClient, UsageDebugClient>();
            services.AddAnonymousHttpClient<Microsoft.Identity.Client.IMsalHttpClientFactory, MsalHttpClientFactory>();
            // A single CancellationTokenSource is shared by every service that injects it.
            // Cancelling it is seen by all of them at once.
            services.AddSingleton<CancellationTokenSource>();
            // Passed as a method group, so the container calls CreateCoreSettingsLockProvider
            // once, on first resolution, to build the single lock provider for CoreSettings.
            services.AddSingleton<ReaderWriterLockSlimProvider<CoreSettings>>(CreateCoreSettingsLockProvider);
            // The worker reads and writes core settings through the XML repository. The UI host
            // registers ApiCoreSettingsRepository instead, and the test host takes a repository
            // from its caller.
            services.AddSingleton<ICoreSettingsRepository, XmlCoreSettingsRepository>();
            services.AddSingleton<IRegistry, VelverenServiceRegistry>();
            services.AddSingleton<ICoreSettingsService, CoreSettingsService>();
            services.AddTransient<SentinelCryptoProvider>();
            // Transient factory: every resolution builds a new VelverenCrypto with the IRegistry
            // singleton, the flag true and a logger named VelverenCrypto. GetService with ?.
            // leaves the logger null when no Factories.ILoggerFactory is registered, whereas a
            // missing IRegistry throws.
            services.AddTransient<VelverenCrypto>(serviceProvider =>
                    new VelverenCrypto(
                        serviceProvider.GetRequiredService<IRegistry>(),
                        true,
                        serviceProvider.GetService<Factories.ILoggerFactory>()?.CreateInstance("VelverenCrypto")));
            services.AddSingleton<ICertificateValidationService, CertificateValidationService>();

            // All three hosts make these same two calls, each time right after registering the
            // certificate validation service.
            services.AddTokenProviders();
            services.AddApiClientFactories();

            services.AddSingleton<IFactory<IWebProxy>, ProxyFactory>();
            services.AddSingleton<IRemoteUiProxyStore, RemoteUiProxyStore>();
            services.AddSingleton<IRemoteUiProxyFactory, RemoteUiProxyFactory>();

            services.AddSingleton<IFactory<ICertificateValidationManager>, CertificateValidatorFactory>();
            // The validation manager is built once by the factory registered on the line above, in
            // the same way as the Intune report repository.
            services.AddSingleton(sp =>
            {
                var factory = sp.GetRequiredService<IFactory<ICertificateValidationManager>>();
                return factory.CreateInstance();
            });

            // Scoped: one ConfigMgrSqlDbRepository per DI scope, so code that needs its own
            // instance must create a scope.
            services.AddScoped<IConfigMgrDbRepository, ConfigMgrSqlDbRepository>();
            services.AddSingleton<ISmsProviderRepository, SmsProviderConfigMgrRepository>();
            services.AddSingleton<IMigrationSmsProviderRepository, MigrationSmsProviderConfigMgrRepository>();
            services.AddSingleton<IConfigMgrComponentRepository, WmiConfigMgrComponentManager>();
            services.AddSingleton<IConfigMgrService, ConfigMgrService>();
            services.AddTransient<AppMigrationHelper>();
            services.AddTransient<AppMigrationCloudHelper>();
            services.AddTransient<AppMigrationDbHelper>();
            // AddWsusHttpClient registers SdkWsusRepository for IWsusRepository. The next
            // registration depends on that object also implementing IWsusCabPublisher.
            services.AddWsusHttpClient<IWsusRepository, SdkWsusRepository>();
            // This is a direct cast. If the registered IWsusRepository does not implement
            // IWsusCabPublisher, resolution throws InvalidCastException. Transient only means the
            // lookup runs on each resolution; it returns whatever instance the IWsusRepository
            // registration yields.
            services.AddTransient<IWsusCabPublisher>(sp => (IWsusCabPublisher)sp.GetRequiredService<IWsusRepository>());
            services.AddSingleton<IWsusService, WsusService>();
            services.AddSingleton<ILicenseRepository, LicenseRepository>();
            services.AddSingleton<ILicenseService, LicenseService>();
            services.AddSingleton<IFeatureManagerRepository, FeatureManagerRepository>();
            services.AddSingleton<IFeatureManagerService, FeatureManagerService>();
            services.AddSingleton<IApplicableArchitectureService, ApplicableArchitectureService>();
            services.AddSingleton<ConfigApiBackgroundService>();
            // The same forwarding pattern: the host starts the ConfigApiBackgroundService
            // singleton rather than building a second one.
            services.AddHostedService(sp => sp.GetRequiredService<ConfigApiBackgroundService>());
            services.AddSingleton<JobManager>();
            // JobManager is one instance, reachable both as the concrete type and as IJobManager.
            // Registering IJobManager with its own implementation type would create a second,
            // separate manager.
            services.AddSingleton<IJobManager>(sp => sp.GetRequiredService<JobManager>());
            services.AddSingleton<JobManagerBackgroundService>();
            services.AddHostedService(sp => sp.GetRequiredService<JobManagerBackgroundService>());
            services.AddSingleton<AppMigrationService>();
            services.AddHostedService(sp => sp.GetRequiredService<AppMigrationService>());
            // AppMigrationService is one singleton with three roles: concrete type, hosted service
            // and IMigrationCommandService. Commands therefore reach the instance the host is
            // running.
            services.AddSingleton<IMigrationCommandService>(sp => sp.GetRequiredService<AppMigrationService>());
            services.AddSingleton<AppMigrationHubClient>();
            services.AddSingleton<WorkerSyncHubClient>();
            services.AddSingleton<UiSessionHubClient>();
            services.AddSingleton<SelfUpdateHubClient>();
            services.AddSingleton<ISelfUpdateService, SelfUpdateService>();
            services.AddSingleton<IDiagnosticsService, DiagnosticsService>();
            services.AddSingleton<SelfUpdateBackgroundService>();
            // Forwarded so that the self-update loop the host runs is the same instance anything
            // else resolves by type.
            services.AddHostedService(sp => sp.GetRequiredService<SelfUpdateBackgroundService>());
            services.AddSingleton<IEndpointProbe, EndpointProbe>();
            services.AddSingleton<IEndpointReachabilityService, EndpointReachabilityService>();
            services.AddSingleton<INetworkReachabilityDebugSender, NetworkReachabilityDebugSender>();
            services.AddSingleton<EndpointReachabilityBackgroundService>();
            services.AddHostedService(sp => sp.GetRequiredService<EndpointReachabilityBackgroundService>());
            // The next line resolves CloudMigrationSignalRClient with GetRequiredService, so this
            // helper call must register that type, or host startup throws.
            services.AddSignalRCoreHttpClient<CloudMigrationSignalRClient, VelverenPublisherTokenProvider>();
            services.AddHostedService(sp => sp.GetRequiredService<CloudMigrationSignalRClient>());

            // Register publishing strategy first (singleton), then singleton publishers that
            // use a per-startup queue factory instance and an explicit shared strategy.
            // This keeps a single policy instance and per-type queue instances while dispatching.
            services.AddSingleton<IPublishPriorityStrategy>(sp => new SeverityCvePriorityStrategy(
                sp.GetRequiredService<ICoreSettingsService>(),
                sp.GetService<Factories.ILoggerFactory>()));

            // Each publisher receives the one shared strategy and a delegate rather than a queue.
            // The publisher calls the delegate whenever it needs a new PriorityPublishingQueue.
            // The logger factory and the feature manager use GetService, so null is passed for any
            // that is not registered.
            services.AddSingleton<IWsusPublisher>(sp => new WsusPublisher(
                sp.GetRequiredService<IPublishPriorityStrategy>(),
                () => new PriorityPublishingQueue(),
                sp.GetService<Factories.ILoggerFactory>(),
                sp.GetService<IFeatureManagerService>()));

            // Wired like the WSUS publisher, but without the feature manager argument.
            services.AddSingleton<IConfigMgrPublisher>(sp => new ConfigMgrPublisher(
                sp.GetRequiredService<IPublishPriorityStrategy>(),
                () => new PriorityPublishingQueue(),
                sp.GetService<Factories.ILoggerFactory>()));

            services.AddSingleton<IIntunePublisher>(sp => new IntunePublisher(
                sp.GetRequiredService<IPublishPriorityStrategy>(),
                () => new PriorityPublishingQueue(),
                sp.GetService<Factories.ILoggerFactory>()));

            // The dispatcher receives the three publisher singletons, so it hands work to the same
            // instances that other services resolve by interface.
            services.AddSingleton<IPublishingDispatcher>(sp => new PublishingDispatcher(
                sp.GetRequiredService<IWsusPublisher>(),
                sp.GetRequiredService<IConfigMgrPublisher>(),
                sp.GetRequiredService<IIntunePublisher>(),
                sp.GetService<Factories.ILoggerFactory>()));

            services.AddSingleton<ICabPreparationService, CabPreparationService>();

            // Worker is a singleton forwarded to the host, like the background services above.
            services.AddSingleton<Worker>();
            services.AddHostedService(sp => sp.GetRequiredService<Worker>());

            services.AddAnonymousHttpClient<IVelverenAnonAuthUsersService, VelverenAnonAuthUsersService>();
            services.AddAuthenticatedHttpClient<IVelverenCloudCatalogService, VelverenCloudCatalogService>();
            services.AddAuthenticatedHttpClient<IVelverenGeoService, VelverenGeoService>();
            services.AddAuthenticatedHttpClient<IVelverenAadAuthUsersService<Guid>, VelverenAadAuthUsersService>();
            services.AddAuthenticatedHttpClient<IVelverenPublisherAuthUsersService, VelverenPublisherAuthUsersService>();
            services.AddAuthenticatedHttpClient<IVelverenStorageService, VelverenStorageService>();
            services.AddAuthenticatedHttpClient<IVelverenPublisherAuthSettingsService, VelverenPublisherAuthSettingsService>();
            services.AddAuthenticatedHttpClient<IVelverenMigrationService, VelverenMigrationService>();
            services.AddAuthenticatedHttpClient<IVelverenStorageUploadService, VelverenStorageUploadService>();

            // Ignore means an exception that escapes one BackgroundService stops only that
            // service, and the host keeps running the others. With StopHost, a single failing
            // service would shut down the whole worker.
            services.Configure<HostOptions>(hostOptions =>
            {
                hostOptions.BackgroundServiceExceptionBehavior = BackgroundServiceExceptionBehavior.Ignore;
            });

            services.AddControllersAsServices();
            services.AddConfigMgrContentDownloaderHttpClient();
            services.AddGraphMailService();

            // Enable startup timing diagnostics for all hosted services
            services.AddHostedServiceStartupTiming();

            return services;
        }

        /// <summary>
        /// Registers the interactive UI host. Logging mirrors the worker but uses the UI event
        /// source and a folder chosen by ResolveUiLogPath. Most data access goes through Config API
        /// clients and Api* repositories instead of the worker's local ones, and four SignalR
        /// clients run as hosted services.
        /// </summary>
        public static IServiceCollection ConfigureUiServices(this IServiceCollection services)
        {
            services.AddLogging(builder =>
            {
                builder.ClearProviders();
                builder.AddVelverenLogger();
                SuppressNoisyFrameworkLogCategories(builder);
            });

            services.Configure<VelverenLoggerConfiguration>(opts =>
            {
                // ResolveUiLogPath runs when these options are first built, so that is when the UI
                // may create folders and write probe files.
                ConfigureFrameworkLoggerOptions(opts, "UI", "RallaTix", ResolveUiLogPath());
            });
            // Resolve logger configuration for UI diagnostics paths.
            services.AddSingleton<VelverenLoggerConfiguration>(sp =>
            {
                var configuration = sp.GetRequiredService<IConfiguration>();
                var resolvedLogPath = ResolveUiLogPath();

                // As in the worker, a present Logging:VelverenLogger section replaces the whole
                // configuration, including LogPath.
                var fromConfig = configuration.GetSection("Logging:VelverenLogger").Get<VelverenLoggerConfiguration>();
                if (fromConfig != null)
                    return fromConfig;

                // Built only when the section is absent. It differs from the worker's defaults
                // only in LogPath and EventLogSource.
                var loggerConfig = new VelverenLoggerConfiguration
                {
                    LogPath = resolvedLogPath,
                    LogName = "RallaTix",
                    MaxLogFileSize = DefaultMaxLogFileSizeMb,
                    MaxLogFileCount = DefaultMaxLogFileCount,
                    EventLogName = "RallaTix Publishing Service",
                    EventLogSource = "UI",
                    MinimumSeverity = Microsoft.Extensions.Logging.LogLevel.Debug,
                    SplitLogByService = true,
                    EnableBaseLog = true
                };

                return loggerConfig;
            });

            // The same per-category logger factory as in the worker, reading the UI configuration
            // singleton.
            services.AddSingleton<Func<string, VelverenLogger>>(sp =>
            {
                var sharedConfig = sp.GetRequiredService<VelverenLoggerConfiguration>();

                return category =>
                {
                    var owningAssembly = LogCategoryMap.Resolve(category, (raw, grp) =>
                    {
                        new VelverenLogger(grp, () => sharedConfig).LogDebug(
                            $"LogCategoryMap: category '{raw}' has no explicit mapping; bucketed to '{grp}'. " +
                            "Add it to LogCategoryMap to tune.");
                    });
                    return new VelverenLogger(owningAssembly, () => sharedConfig);
                };
            });
            services.AddSingleton<Factories.ILoggerFactory, Factories.LoggerFactory>();
            services.RegisterLogCategoryAssignments();
            services.RegisterWsusAdministrationToolsChecker();

            services.AddHostedService<TimeZoneCacheSynchronizer>();
            // The UI host also shares one CancellationTokenSource among everything that injects
            // it.
            services.AddSingleton<CancellationTokenSource>();
            services.AddLicenseApiClient<ICustomerPortalApiClient, CustomerPortalApiClient>();
            services.AddSingleton<IUsageService, UsageService>();
            services.AddPublisherUsageClient();
            services.AddSingleton<ISyncScheduleService, SyncScheduleService>();
            services.AddSingleton<ILocalContentManager, LocalContentManager>();
            services.AddSingleton<IFactory<IDownloader>, DownloaderFactory>();
            services.AddTransient<IFileCacheManager, FileCacheManager>();
            services.AddSingleton<VelverenSecurity>();
            services.AddSingleton<IEventAggregator, EventAggregator>();
            services.AddAnonymousHttpClient<Microsoft.Identity.Client.IMsalHttpClientFactory, MsalHttpClientFactory>();

            // Transient here, unlike the worker's singleton: each resolution gets a new
            // VelverenServiceRegistry.
            services.AddTransient<IRegistry, VelverenServiceRegistry>();
            services.AddSingleton<ICertificateValidationService, CertificateValidationService>();

            services.AddTokenProviders();
            services.AddApiClientFactories();

            services.AddSingleton<IFactory<IWebProxy>, ProxyFactory>();
            services.AddSingleton<IRemoteUiProxyStore, RemoteUiProxyStore>();
            services.AddSingleton<IRemoteUiProxyFactory, RemoteUiProxyFactory>();

            services.AddSingleton<IFactory<ICertificateValidationManager>, CertificateValidatorFactory>();
            services.AddSingleton(sp =>
            {
                var factory = sp.GetRequiredService<IFactory<ICertificateValidationManager>>();
                return factory.CreateInstance();
            });

            services.AddAnonymousHttpClient<IVelverenAnonAuthUsersService, VelverenAnonAuthUsersService>();
            services.AddConfigApiHttpClient<IHeartbeatClient, HeartbeatClient>();
            services.AddConfigApiHttpClient<ICloudConnectionApiClient, CloudConnectionApiClient>();
            // A single SettingsRevisionTracker is shared by every client and service that injects
            // it.
            services.AddSingleton<SettingsRevisionTracker>();

            // Client for the Config API settings endpoints.
            services.AddConfigApiHttpClient<ISettingsConfigApiClient, SettingsConfigApiClient>();
            services.AddConfigApiHttpClient<ISupportedProductsClient, SupportedProductsClient>();
            services.AddConfigApiHttpClient<IProductSelectionsClient, ProductSelectionsClient>();
            services.AddConfigApiHttpClient<IConfigMgrClient, ConfigMgrClient>();
            services.AddConfigApiHttpClient<IWsusClient, WsusClient>();
            services.AddConfigApiHttpClient<ILicenseClient, LicenseClient>();
            services.AddConfigApiHttpClient<ISyncStatusClient, SyncStatusClient>();
            services.AddConfigApiHttpClient<IFeatureManagerClient, FeatureManagerClient>();
            services.AddConfigApiHttpClient<IIntuneClient, IntuneClient>();
            services.AddConfigApiHttpClient<IPackageClient, PackageClient>();
            services.AddConfigApiHttpClient<IJobsClient, JobsClient>();
            services.AddConfigApiHttpClient<IServiceActionClient, ServiceActionClient>();
            services.AddConfigApiHttpClient<ICertificateClient, CertificateClient>();
            services.AddConfigApiHttpClient<IFilterClient, FilterClient>();
            services.AddConfigApiHttpClient<IUiSessionClient, UiSessionClient>();
            services.AddConfigApiHttpClient<IUiUsageClient, UiUsageClient>();
            services.AddConfigApiHttpClient<IUsageSessionClient, UsageSessionClient>();
            services.AddConfigApiHttpClient<IUsageDebugClient, UsageDebugClient>();
            // The self-update client is given a 15-minute timeout argument. The other Config API
            // clients in this list use the helper's default.
            services.AddConfigApiHttpClient<ISelfUpdateClient, SelfUpdateClient>(TimeSpan.FromMinutes(15));
            services.AddConfigApiHttpClient<IDiagnosticsClient, DiagnosticsClient>();
            services.AddConfigApiHttpClient<ILocalContentClient, LocalContentClient>();
            services.AddConfigApiHttpClient<IAdditionalContentClient, AdditionalContentClient>();
            services.AddConfigApiHttpClient<ITenantIconClient, TenantIconClient>();
            services.AddConfigApiHttpClient<IPermissionsClient, PermissionsClient>();
            services.AddConfigApiHttpClient<INetworkReachabilityClient, NetworkReachabilityClient>();
            services.AddAuthenticatedHttpClient<IVelverenGeoService, VelverenGeoService>();
            services.AddAuthenticatedHttpClient<IVelverenAadAuthUsersService<Guid>, VelverenAadAuthUsersService>();
            services.AddAuthenticatedHttpClient<IVelverenUserAuthUsersService, VelverenUserAuthUsersService>();
            services.AddAuthenticatedHttpClient<IVelverenUserAuthSettingsService, VelverenUserAuthSettingsService>();
            services.AddAuthenticatedHttpClient<IVelverenStorageService, VelverenStorageService>();

            // The lock provider is built by the same helper as in the worker, but here it guards
            // settings that come from ApiCoreSettingsRepository.
            services.AddSingleton<ReaderWriterLockSlimProvider<CoreSettings>>(CreateCoreSettingsLockProvider);
            services.AddSingleton<ICoreSettingsRepository, ApiCoreSettingsRepository>();
            services.AddSingleton<ICoreSettingsService, CoreSettingsService>();
            services.AddTransient<ICvePatchService, CvePatchService>();
            services.AddSingleton<ISmsProviderRepository, ApiConfigMgrRepository>();
            services.AddSingleton<IConfigMgrComponentRepository, ApiConfigMgrComponentRepository>();
            // Scoped like the worker's SQL repository, but the UI's implementation is
            // ConfigMgrApiDbRepository.
            services.AddScoped<IConfigMgrDbRepository, ConfigMgrApiDbRepository>();
            services.AddSingleton<IConfigMgrService, ConfigMgrService>();
            services.AddSingleton<IWsusRepository, ApiWsusRepository>();
            services.AddSingleton<IWsusService, WsusService>();
            services.AddSingleton<ILicenseRepository, ApiLicenseRepository>();
            services.AddSingleton<ILicenseService, LicenseService>();
            services.AddSingleton<IFeatureManagerRepository, ApiFeatureManagerRepository>();
            services.AddSingleton<IFeatureManagerService, FeatureManagerService>();
            services.AddSingleton<IApplicableArchitectureService, ApplicableArchitectureService>();
            // Registered without the explicit Singleton lifetime that the worker passes to the
            // same helper.
            services.AddAnonymousHttpClient<ISupportedProductsService, SupportedProductsService>();
            services.AddSingleton<IVelverenCatalogService, VelverenCatalogService>();
            services.AddSingleton<ISupportedVendorsRepository, SupportedVendorsRepository>();
            // As in the worker, one VelverenVendorFactory created at registration time is handed
            // out for every resolution.
            services.AddSingleton<IVendorFactory>(new VelverenVendorFactory());
            services.AddSingleton<IPackageRepository, ApiPackageRepository>();
            services.AddSingleton<IProductMatchingService, ProductMatchingService>();
            services.AddSingleton<IProductConfigurationService, ProductConfigurationService>();
            services.AddConfigApiHttpClient<IProductConfigurationClient, ProductConfigurationClient>();
            // Use API-backed implementation for config delete
            services.AddSingleton<IConfigurationDeletionService, ApiConfigurationDeletionService>();
            services.AddSingleton<IProductCopyService, ProductCopyService>();
            services.AddAnonymousHttpClient<IIconCacheService, IconCacheService>();

            // These two are registered only as their concrete types. They can be injected by class
            // name, while their interfaces resolve to the API-backed versions above.
            services.AddSingleton<SmsProviderConfigMgrRepository>();
            services.AddTransient<ConfigMgrSqlDbRepository>();

            // Each SignalR client is registered by the helper and then forwarded to the host, so
            // the started instance is the one that can be resolved by type. GetRequiredService
            // throws at startup if the helper did not register the type.
            services.AddSignalRHttpClient<AppMigrationSignalRClient>();
            services.AddHostedService(sp => sp.GetRequiredService<AppMigrationSignalRClient>());

            services.AddSignalRHttpClient<WorkerSyncSignalRClient>();
            services.AddHostedService(sp => sp.GetRequiredService<WorkerSyncSignalRClient>());

            services.AddSignalRHttpClient<UiSessionSignalRClient>();
            services.AddHostedService(sp => sp.GetRequiredService<UiSessionSignalRClient>());

            services.AddSignalRHttpClient<SelfUpdateSignalRClient>();
            services.AddHostedService(sp => sp.GetRequiredService<SelfUpdateSignalRClient>());

            services.AddConfigMgrContentDownloaderHttpClient();
            services.AddGraphMailService();

            // Enable startup timing diagnostics for all hosted services
            services.AddHostedServiceStartupTiming();

            return services;
        }

        /// <summary>
        /// The caller supplies the core settings repository, so tests can choose where settings are
        /// read from. The logger writes under "RallaTix-Testing" in the default log folder.
        /// </summary>
        public static IServiceCollection ConfigureIntegrationTestServices(
            this IServiceCollection services,
            ICoreSettingsRepository coreSettingsRepository)
        {
            // Unlike the other two hosts, no VelverenLoggerConfiguration singleton is registered.
            // The framework options and every per-category logger both point at the default Logs
            // folder under the RallaTix-Testing name.
            services.AddLogging(builder =>
            {
                builder.ClearProviders();
                builder.AddVelverenLogger();
                SuppressNoisyFrameworkLogCategories(builder);
            });

            services.Configure<VelverenLoggerConfiguration>(opts =>
            {
                ConfigureFrameworkLoggerOptions(opts, "Testing", "RallaTix-Testing", GetDefaultLogPath());
            });

            services.AddSingleton<Func<string, VelverenLogger>>(sp =>
            {
                // Each call builds a new configuration object for its logger, so loggers here do
                // not share a config instance and no configuration section is read. Resolve is
                // called without a callback for unmapped categories.
                return category =>
                {
                    var loggerConfig = new VelverenLoggerConfiguration
                    {
                        LogPath = GetDefaultLogPath(),
                        LogName = "RallaTix-Testing",
                        MaxLogFileSize = DefaultMaxLogFileSizeMb,
                        MaxLogFileCount = DefaultMaxLogFileCount,
                        EventLogName = "RallaTix Publishing Service",
                        EventLogSource = "Testing",
                        MinimumSeverity = Microsoft.Extensions.Logging.LogLevel.Debug,
                        SplitLogByService = true,
                        EnableBaseLog = true,
                    };
                    return new VelverenLogger(LogCategoryMap.Resolve(category), () => loggerConfig);
                };
            });
            services.AddSingleton<Factories.ILoggerFactory, Factories.LoggerFactory>();
            services.RegisterLogCategoryAssignments();
            services.RegisterWsusAdministrationToolsChecker();

            services.AddSingleton<IUsageService, UsageService>();
            services.AddPublisherUsageClient();
            services.AddSingleton<ISyncScheduleService, SyncScheduleService>();
            // The same four-hour heartbeat as the worker.
            services.Configure<HeartbeatOptions>(config =>
            {
                config.HeartbeatInterval = TimeSpan.FromHours(4);
            });
            services.AddHostedService<HeartbeatService>();
            services.AddSingleton<ILocalContentManager, LocalContentManager>();
            services.AddSingleton<IFactory<IDownloader>, DownloaderFactory>();
            services.AddTransient<IFileCacheManager, FileCacheManager>();
            services.AddSingleton<VelverenSecurity>();
            services.AddSingleton<IEventAggregator, EventAggregator>();
            services.AddConfigApiHttpClient<IHeartbeatClient, HeartbeatClient>();
            services.AddAnonymousHttpClient<Microsoft.Identity.Client.IMsalHttpClientFactory, MsalHttpClientFactory>();
            services.AddSingleton<CancellationTokenSource>();
            // The caller's repository object is registered as the ICoreSettingsRepository
            // singleton, and the container hands out that exact object.
            services.AddSingleton(coreSettingsRepository);
            services.AddSingleton<ICoreSettingsService, CoreSettingsService>();

            services.AddTransient<IRegistry, VelverenServiceRegistry>();
            services.AddSingleton<ICertificateValidationService, CertificateValidationService>();

            services.AddTokenProviders();
            services.AddApiClientFactories();

            services.AddWsusHttpClient<IWsusRepository, SdkWsusRepository>();
            // The same direct cast as in the worker: the registered IWsusRepository must also
            // implement IWsusCabPublisher, or resolution throws.
            services.AddTransient<IWsusCabPublisher>(sp => (IWsusCabPublisher)sp.GetRequiredService<IWsusRepository>());
            services.AddScoped<IConfigMgrDbRepository, ConfigMgrSqlDbRepository>();
            services.AddSingleton<ISmsProviderRepository, SmsProviderConfigMgrRepository>();
            services.AddSingleton<IMigrationSmsProviderRepository, MigrationSmsProviderConfigMgrRepository>();
            services.AddSingleton<IConfigMgrComponentRepository, WmiConfigMgrComponentManager>();
            services.AddSingleton<IConfigMgrService, ConfigMgrService>();
            services.AddSingleton<IWsusService, WsusService>();
            services.AddTransient<AppMigrationHelper>();
            services.AddTransient<AppMigrationCloudHelper>();
            services.AddTransient<AppMigrationDbHelper>();
            services.AddSingleton<ConfigApiBackgroundService>();
            services.AddHostedService(sp => sp.GetRequiredService<ConfigApiBackgroundService>());
            services.AddSingleton<JobManager>();
            services.AddSingleton<IJobManager>(sp => sp.GetRequiredService<JobManager>());
            // Added with plain AddHostedService, so the host builds JobManagerBackgroundService
            // from its type rather than from a registered singleton.
            services.AddHostedService<JobManagerBackgroundService>();
            services.AddSingleton<AppMigrationService>();
            services.AddHostedService(sp => sp.GetRequiredService<AppMigrationService>());
            services.AddSingleton<AppMigrationHubClient>();
            services.AddSingleton<WorkerSyncHubClient>();
            services.AddSingleton<UiSessionHubClient>();
            services.AddSingleton<SelfUpdateHubClient>();
            services.AddSingleton<ISelfUpdateService, SelfUpdateService>();
            services.AddSingleton<SelfUpdateHubClient>();
            services.AddSingleton<ISelfUpdateService, SelfUpdateService>();
            services.AddSingleton<IUiSessionService, UiSessionService>();
            services.AddSingleton<IUiUsageTelemetryService, UiUsageTelemetryService>();
            services.AddSingleton<IVelverenOperationLockService, VelverenOperationLockService>();
            services.AddSingleton<IDiagnosticsService, DiagnosticsService>();
            services.AddSingleton<IEndpointProbe, EndpointProbe>();
            services.AddSingleton<IEndpointReachabilityService, EndpointReachabilityService>();
            services.AddSingleton<INetworkReachabilityDebugSender, NetworkReachabilityDebugSender>();
            services.AddAnonymousHttpClient<ISupportedProductsService, SupportedProductsService>();
            services.AddSingleton<IVelverenCatalogService, VelverenCatalogService>();
            services.AddSingleton<CustomCatalogService>();
            services.AddLicenseApiClient<ICustomerPortalApiClient, CustomerPortalApiClient>();
            services.AddSingleton<IPackageRepository, InternetPackageRepository>();
            services.AddSingleton<IPackageService, PackageService>();
            services.AddHostedService<IPackageService>(sp => sp.GetRequiredService<IPackageService>());
            services.AddSingleton<IIntuneCacheService, IntuneCacheService>();
            services.AddTransient<IIntuneRepository, IntuneRepository>();
            services.AddSingleton<IFactory<IIntuneRepository>, IntuneRepositoryFactory>();
            services.AddSingleton<IIntuneReportDatabaseFactory, IntuneReportDatabaseFactory>();
            services.AddSingleton<IFactory<IIntuneReportRepository>, IntuneReportFactory>();
            services.AddSingleton(sp =>
            {
                var intuneRepoFactory = sp.GetRequiredService<IFactory<IIntuneReportRepository>>();
                return intuneRepoFactory.CreateInstance();
            });
            services.AddSingleton<IProductConfigurationTrackingRepository, ProductConfigurationTrackingRepository>();
            services.AddSingleton<ICabPreparationService, CabPreparationService>();
            // Worker is transient but forwarded through GetRequiredService. The host resolves its
            // hosted services once when it starts, so one Worker instance runs.
            services.AddTransient<Worker>();
            services.AddHostedService(sp => sp.GetRequiredService<Worker>());

            services.AddSingleton<IFactory<IWebProxy>, ProxyFactory>();
            services.AddSingleton<IRemoteUiProxyStore, RemoteUiProxyStore>();
            services.AddSingleton<IRemoteUiProxyFactory, RemoteUiProxyFactory>();

            services.AddSingleton<IFactory<ICertificateValidationManager>, CertificateValidatorFactory>();
            services.AddSingleton(sp =>
            {
                var factory = sp.GetRequiredService<IFactory<ICertificateValidationManager>>();
                return factory.CreateInstance();
            });

            services.AddSingleton<ILicenseRepository, LicenseRepository>();
            services.AddSingleton<IFeatureManagerRepository, FeatureManagerRepository>();
            // The lock provider is registered later here than in the other two hosts. Order does
            // not matter for a type registered only once.
            services.AddSingleton<ReaderWriterLockSlimProvider<CoreSettings>>(CreateCoreSettingsLockProvider);

            services.AddAnonymousHttpClient<IVelverenAnonAuthUsersService, VelverenAnonAuthUsersService>();
            services.AddAuthenticatedHttpClient<IVelverenCloudCatalogService, VelverenCloudCatalogService>();
            services.AddAuthenticatedHttpClient<IVelverenGeoService, VelverenGeoService>();
            services.AddAuthenticatedHttpClient<IVelverenAadAuthUsersService<Guid>, VelverenAadAuthUsersService>();
            services.AddAuthenticatedHttpClient<IVelverenPublisherAuthUsersService, VelverenPublisherAuthUsersService>();
            services.AddAuthenticatedHttpClient<IVelverenStorageService, VelverenStorageService>();
            services.AddAuthenticatedHttpClient<IVelverenPublisherAuthSettingsService, VelverenPublisherAuthSettingsService>();
            services.AddAuthenticatedHttpClient<IVelverenMigrationService, VelverenMigrationService>();
            services.AddSingleton<IFeatureManagerService, FeatureManagerService>();
            services.AddSingleton<IApplicableArchitectureService, ApplicableArchitectureService>();
            services.AddSingleton<ILicenseService, LicenseService>();
            services.AddConfigMgrContentDownloaderHttpClient();
            services.AddGraphMailService();
            services.AddControllersAsServices();
            return services;
        }

        /// <summary>
        /// Builds the lock provider for CoreSettings, passing 60000 as its second argument in both
        /// branches. When a logger exists, it also passes a callback that forwards the provider's
        /// messages to that logger. With no logger factory, or a factory that returns null, null is
        /// passed instead of the callback.
        /// </summary>
        private static ReaderWriterLockSlimProvider<CoreSettings> CreateCoreSettingsLockProvider(IServiceProvider serviceProvider)
        {
            var factory = serviceProvider.GetService<Factories.ILoggerFactory>();
            var logger = factory?.CreateInstance("ReaderWriterLockSlimProvider");
            if (logger == null)
            {
                return new ReaderWriterLockSlimProvider<CoreSettings>(null, 60000);
            }

            return new ReaderWriterLockSlimProvider<CoreSettings>(
                (message, entryType, eventId) =>
                {
                    // The callback receives a message, an entry type and an integer event id from
                    // the provider. It passes them to LogEvent, wrapping the id in an EventId.
                    logger.LogEvent(message, entryType, new EventId(eventId));
                },
                60000);
        }
    }
}
