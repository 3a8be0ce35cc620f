using System;
using System.Collections.Generic;
using System.IO;
using System.IO.Compression;
using System.Linq;
using System.Net;
using System.Net.Http;
using System.Threading;
using System.Threading.Tasks;
using LiteDB;
using Newtonsoft.Json;
using AlroRex.Events;
using AlroRex.Factories;
using AlroRex.Factories.Interfaces;
using AlroRex.Helpers;
using AlroRex.Intune;
using static AlroRex.Intune.RequestFilter;
using AlroRex.Net;
using AlroRex.Repositories.Interfaces;
using AlroRex.Services.Interfaces;
using TallaLin.Interfaces;
using PelbeFen;
using CylaTra;
using TordeNia;
using TordeNia.ApplicationDiscovery;
using TordeNia.Intune;
using velveren.Logger.Extensions;
using static PelbeFen.Enums;
using UrlFactory = AlroRex.Intune.UrlFactory;
using MobileAppCollection = CyraTia.MobileAppCollection;
using JsonSerializer = Newtonsoft.Json.JsonSerializer;

namespace AlroRex.Repositories
{
    public class IntuneReportRepository : IntuneRepositoryBase, IIntuneReportRepository
    {
        private const string AppInstallStatusSuffix = "AppInstallStatus_";
        private const string AppInventoryDevicesSuffix = "AppInventoryDevices_";
        private const string AppInventorySuffix = "AppInventory_";
        private const string AppInventoryAppsSuffix = "AppInventoryApps_";
        private const string AppInventoryAppsDevicesSuffix = "AppInventoryAppsDevices_";
        private const string AppInventoryUpdatesSuffix = "AppInventoryUpdates_";
        private const string AppInventoryUpdatesDevicesSuffix = "AppInventoryUpdatesDevices_";
        private readonly Dictionary<string, CachedReportInfo> _cachedReports = new Dictionary<string, CachedReportInfo>();
        private readonly IRegistry _registryProvider;
        private readonly LiteDBHelper _liteDbHelper;
        private readonly IIntuneReportDatabaseFactory _databaseFactory;
        private readonly IEventAggregator _eventAggregator;

        public IntuneReportRepository(ICoreSettingsService coreSettingsService,
                                      IFactory<IWebProxy> webProxyFactory,
                                      ILicenseService licenseService,
                                      IRegistry registryProvider,
                                      ILoggerFactory loggerFactory,
                                      IEventAggregator eventAggregator,
                                      IIntuneReportDatabaseFactory databaseFactory) : base(coreSettingsService, webProxyFactory, loggerFactory, licenseService)
        {
            _registryProvider = registryProvider;
            _liteDbHelper = new LiteDBHelper("IntuneReportRepository", loggerFactory);
            _eventAggregator = eventAggregator;
            _databaseFactory = databaseFactory;

            // Map AggregatedAppInventoryEntry to use ApplicationKey as the LiteDB _id directly.
            // Without this, LiteDB would use a disconnected BsonDocument as _id (auto-generated ObjectId).
            BsonMapper.Global.Entity<AggregatedAppInventoryEntry>()
                .Id(x => x.ApplicationKey, autoId: true);
        }

        /// <summary>
        /// This method clears the repository cache of all reports that were requested so far.
        /// </summary>
        public void ClearCache()
        {
            _intuneRepositoryLogger.LogInformation($"Clearing cache for {_intuneProxy.Authority}");
            _cachedReports.Clear();
        }

        /// <summary>
        /// Gets all apps from local supported catalog merged with detection data from Intune.
        /// </summary>
        /// <param name="tenantId">The tenant ID to retrieve app data from.</param>
        /// <param name="productType">The <see cref="ProductType"/> to query: IntuneApp (apps) or IntuneUpdate (updates).</param>
        /// <returns>
        /// A list of <see cref="ManagedApp"/>.
        /// </returns>
        public async Task<List<ManagedApp>> GetAllSupportedAppsWithDetectionStatus(Guid tenantId, ProductType productType = ProductType.Unknown)
        {
            // The cache is always allowed here. If the local store is missing or empty,
            // GetDetectedApps may block while a full tenant report is generated.
            var detectedApps = await GetDetectedApps(true, tenantId, productType).ConfigureAwait(false);

            // Request the supported apps catalog via GetSupportedProductsRequest event
            List<ManagedApp> supportedAppsCatalog;
            try
            {
                var request = new GetSupportedProductsRequest(productType);
                _eventAggregator.Publish(request);
                supportedAppsCatalog = await request.Completion.Task.ConfigureAwait(false);
            }
            catch (Exception ex)
            {
                _intuneRepositoryLogger.LogException($"while requesting supported products for tenant {tenantId}.", ex);

                // Fall back to detected apps only if catalog request fails
                return detectedApps;
            }

            // An empty or null catalogue is treated the same as a failed request.
            if (supportedAppsCatalog == null || !supportedAppsCatalog.Any())
            {
                return detectedApps;
            }

            // Build a lookup of detected apps by application name
            var lookup = new Dictionary<string, ManagedApp>(StringComparer.OrdinalIgnoreCase);
            // When detected names differ only by case, the last one wins, because the lookup
            // ignores case. For example, "Zoom" and "zoom" collapse into a single entry.
            foreach (var app in detectedApps)
            {
                lookup[app.ApplicationName] = app;
            }

            // Add supported apps that aren't already in the detected list
            foreach (var supported in supportedAppsCatalog)
            {
                // Catalogue entries never replace detected ones. A detected app keeps its own
                // vendor and selection state, and only undetected catalogue apps are added, with a
                // count of 0.
                if (!lookup.ContainsKey(supported.ApplicationName))
                {
                    lookup[supported.ApplicationName] = new ManagedApp
                    {
                        ApplicationName = supported.ApplicationName,
                        VendorName = supported.VendorName,
                        Count = 0,
                        IsSelected = supported.IsSelected,
                        DeviceInstances = new List<TordeNia.ApplicationDiscovery.DeviceAppInstance>(),
                        DetectedApps = new List<TordeNia.Intune.DetectedApp>()
                    };
                }
            }

            return lookup.Values.ToList();
        }

        /// <summary>
        /// This method gets the list of applications and update packages and the installation status.
        /// </summary>
        /// <param name="useCache">Tell(s) whether the query is from a cache or new</param>
        /// <param name="tenantName">Name of the tenant from which to get the report</param>
        /// <returns>
        /// Application list and their installation status
        /// </returns>
        public async Task<IEnumerable<AppInstallationStatusItem>> GetAppInstallStatus(bool useCache, string tenantName = "")
        {
            var reportRequest = new GraphReportRequest()
            {
                reportName = "AppInstallStatusAggregate",
                localizationType = "ReplaceLocalizableValues",
                format = "json",
                filter = "(Platform eq '5')", // Win32
                select = new[]
                {
                    "ApplicationId",
                    "DisplayName",
                    "Publisher",
                    "Platform",
                    "AppVersion",
                    "InstalledDeviceCount",
                    "InstalledUserCount",
                    "FailedDeviceCount",
                    "FailedUserCount",
                    "PendingInstallDeviceCount",
                    "PendingInstallUserCount",
                    "NotApplicableDeviceCount",
                    "NotApplicableUserCount",
                    "NotInstalledDeviceCount",
                    "NotInstalledUserCount",
                    "FailedDevicePercentage",
                    "AppPlatform"
                },
            };

            var content = await RequestReport<AppInstallationStatusItem>(reportRequest, useCache, tenantName);

            return content;
        }

        /// <summary>
        /// This method returns the raw data for all detected apps for Windows devices. It does not include any other 
        /// platform such as Mac, iOS or Android. Also, version numbers are not normalized.
        /// </summary>
        /// <param name="useCache">Tell(s) whether the query is from a cache or new</param>
        /// <param name="tenantName">Name of the tenant from which to get the report</param>
        /// <returns>All apps detected over the last 7 days.</returns>
        public async Task<List<TordeNia.Intune.DetectedApp>> GetAppInventoryRawData(bool useCache, string tenantName = "")
        {
            var reportRequest = new GraphReportRequest()
            {
                reportName = "AppInvRawData",
                localizationType = "ReplaceLocalizableValues",
                filter = "Platform eq 'Windows'",
                format = "json",
                select = new[]
                {
                    "ApplicationKey",
                    "ApplicationName",
                    "ApplicationVersion",
                    "DeviceName",
                    "OSVersion",
                    "Platform",
                    "EmailAddress"
                }
            };

            IEnumerable<AppInventoryRowDataItem> content;
            using (_intuneRepositoryLogger.StartPerfTimer("Querying Intune for a list of Detected Applications"))
            {
                content = await RequestReport<AppInventoryRowDataItem>(reportRequest, useCache, tenantName);
            }

            // The request already filters on Windows, and rows are filtered again here on the
            // exact, case-sensitive value "Windows". The Cast succeeds only because each row type
            // derives from DetectedApp. Otherwise it would throw an InvalidCastException when the
            // list is built.
            return content.Where(a => a.platform == "Windows").Cast<TordeNia.Intune.DetectedApp>().ToList();
        }

        /// <summary>
        /// Aggregates the app inventory rows into one entry per application key, with the key's
        /// device instances and their count, for the keys whose name, version and platform match a
        /// product of the supported-products catalogue. The entry takes the name and vendor of the
        /// first matching product, which is the name the cached reads are asked for; rows that
        /// match no product are left out.
        /// </summary>
        /// <param name="inventory">The rows of <see cref="GetAppInventoryRawData"/>.</param>
        /// <param name="catalogue">The supported products of one product type.</param>
        public static List<AggregatedAppInventoryEntry> AggregateAppInventory(IEnumerable<TordeNia.Intune.DetectedApp> inventory, List<ManagedApp> catalogue)
        {
            var entries = new List<AggregatedAppInventoryEntry>();
            // Keys are grouped ignoring case, as the device instance reads match them.
            foreach (var rows in inventory.OfType<AppInventoryRowDataItem>().GroupBy(row => row.ApplicationKey, StringComparer.OrdinalIgnoreCase))
            {
                var first = rows.First();
                var product = ManagedApp.TestIsManagedApp(catalogue, first.ApplicationName, first.ApplicationVersion, first.platform).FirstOrDefault();
                if (product == null)
                {
                    continue;
                }

                var devices = rows.Select(row => new DeviceAppInstance
                {
                    ApplicationKey = rows.Key,
                    DeviceName = row.deviceName,
                    ApplicationName = row.ApplicationName,
                    ApplicationVersion = row.ApplicationVersion,
                    OSVersion = row.OSVersion,
                    EmailAddress = row.EmailAddress,
                    Platform = row.platform
                }).Distinct(new DeviceAppInstanceComparer()).ToList();

                entries.Add(new AggregatedAppInventoryEntry
                {
                    ApplicationKey = rows.Key,
                    ApplicationName = product.ApplicationName,
                    ApplicationVersion = first.ApplicationVersion,
                    VendorName = product.VendorName,
                    Platform = first.platform,
                    DeviceCount = devices.Count,
                    Devices = devices
                });
            }

            return entries;
        }

        /// <summary>
        /// Method to capture detected apps information.
        /// </summary>
        /// <param name="useCache">Indicates whether to use the cache or not.</param>
        /// <param name="tenantId">The tenant ID to retrieve app data from.</param>
        /// <param name="productType">The <see cref="ProductType"/> to query: IntuneApp (apps) or IntuneUpdate (updates).</param>
        /// <returns>Returns a list of <see cref="ManagedApp"/></returns>
        public async Task<List<ManagedApp>> GetDetectedApps(bool useCache, Guid tenantId, ProductType productType = ProductType.Unknown)
        {
            var dbPath = IntuneReportDatabaseHelper.GetTenantDatabasePath(tenantId);
            // Every ProductType other than IntuneUpdate, including Unknown, reads the application
            // collection.
            var collectionName = productType == ProductType.IntuneUpdate ? "AppInventoryUpdates" : "AppInventoryApps";

            // Try to read existing data from LiteDB
            if (useCache)
            {
                var cachedData = await ReadManagedAppsFromLiteDb(dbPath, collectionName, tenantId).ConfigureAwait(false);
                if (cachedData != null)
                {
                    return cachedData;
                }
            }

            // No data found in cache (or fresh data requested) - this should not happen if the background service is running
            // Generate a fresh report now as a fallback
            _intuneRepositoryLogger.LogInformation(useCache
                ? $"No app inventory data in LiteDB for tenant: {tenantId}. Publishing GenerateTenantReportRequest event."
                : $"Fresh report requested for tenant: {tenantId}. Publishing GenerateTenantReportRequest event.");
            try
            {
                // The event's completion is awaited, so this call blocks until the handler
                // finishes. If no handler completes the task, the await never returns.
                var request = new GenerateTenantReportRequest(tenantId, useCache);
                _eventAggregator.Publish(request);
                await request.Completion.Task.ConfigureAwait(false);
            }
            catch (Exception ex)
            {
                _intuneRepositoryLogger.LogException($"while waiting for on-demand report generation for tenant {tenantId}.", ex);
                // A generation failure is logged and turned into an empty list. Callers cannot
                // tell that apart from a tenant with no apps.
                return new List<ManagedApp>(); // Return empty list if report generation fails
            }

            // Read the data from LiteDB
            var result = await ReadManagedAppsFromLiteDb(dbPath, collectionName, tenantId).ConfigureAwait(false);
            // Generation can succeed and still leave the collection empty. In that case an empty
            // list is returned, not null.
            return result ?? new List<ManagedApp>(); // Return empty list if still no data
        }

        /// <summary>
        /// Helper method to read managed apps from LiteDB and aggregate them by application name.
        /// </summary>
        private async Task<List<ManagedApp>> ReadManagedAppsFromLiteDb(string dbPath, string collectionName, Guid tenantId)
        {
            if (!File.Exists(dbPath))
            {
                return null;
            }

            // Check data freshness
            var lastModified = File.GetLastWriteTime(dbPath);
            var age = DateTime.Now - lastModified;
            if (age > TimeSpan.FromHours(24))
            {
                _intuneRepositoryLogger.LogWarning(
                    $"LiteDB report data is stale ({age.TotalHours:F1} hours old). " +
                    "Returning cached data. Background service should refresh.");
            }

            var db = _databaseFactory.GetOrCreate(tenantId);
            var collection = _liteDbHelper.GetCollection<AggregatedAppInventoryEntry>(db, collectionName);

            var data = collection.FindAll().ToList();
            // An empty collection returns null, as a missing file does. Callers use null to decide
            // whether to generate a report.
            if (!data.Any())
            {
                return null;
            }

            _intuneRepositoryLogger.LogInformation($"Retrieved {data.Count} aggregated entries from LiteDB for tenant: {tenantId}");

            // Convert AggregatedAppInventoryEntry to ManagedApp, aggregating by ApplicationName
            var managedApps = data
                .GroupBy(e => e.ApplicationName, StringComparer.OrdinalIgnoreCase)
                .Select(group => new ManagedApp
                {
                    ApplicationName = group.Key,
                    VendorName = group.First().VendorName ?? string.Empty,
                    DetectedApps = new List<TordeNia.Intune.DetectedApp>(),
                    Count = group.Sum(e => e.DeviceCount)
                })
                .ToList();

            return managedApps;
        }

        /// <summary>
        /// Gets device instances for a specific application from the AppInventory_Devices report.
        /// </summary>
        /// <param name="tenantId">The tenant ID to retrieve data from.</param>
        /// <param name="applicationName">The application name to filter by.</param>
        /// <returns>List of device instances where the application is installed.</returns>
        public async Task<List<DeviceAppInstance>> GetDeviceInstancesAsync(Guid tenantId, string applicationName, ProductType productType = ProductType.Unknown)
        {
            var dbPath = IntuneReportDatabaseHelper.GetTenantDatabasePath(tenantId);

            // The file check comes before opening the database, so that querying a tenant with no
            // report does not create an empty database through GetOrCreate.
            if (!File.Exists(dbPath))
            {
                return new List<DeviceAppInstance>();
            }

            var inventoryCollectionName = productType == ProductType.IntuneUpdate ? "AppInventoryUpdates" : "AppInventoryApps";
            var devicesCollectionName = productType == ProductType.IntuneUpdate ? "AppInventoryUpdatesDevices" : "AppInventoryAppsDevices";

            try
            {
                var db = _databaseFactory.GetOrCreate(tenantId);
                var devicesCollection = _liteDbHelper.GetCollection<DeviceAppInstance>(db, devicesCollectionName);
                var appCollection = _liteDbHelper.GetCollection<AggregatedAppInventoryEntry>(db, inventoryCollectionName);

                // Find matching application keys
                var matchingKeys = new HashSet<string>(
                    appCollection.FindAll()
                        .Where(e => string.Equals(e.ApplicationName, applicationName, StringComparison.OrdinalIgnoreCase))
                        .Select(e => e.ApplicationKey),
                    StringComparer.OrdinalIgnoreCase);

                // An unknown application name returns an empty list without scanning the devices
                // collection.
                if (!matchingKeys.Any())
                {
                    return new List<DeviceAppInstance>();
                }

                // Find device instances with matching keys
                var deviceInstances = devicesCollection.FindAll()
                    .Where(d => d.ApplicationKey != null && matchingKeys.Contains(d.ApplicationKey))
                    .ToList();

                _intuneRepositoryLogger.LogInformation(
                    $"Retrieved {deviceInstances.Count} device instances for application '{applicationName}' from tenant {tenantId}.");

                return deviceInstances;
            }
            catch (Exception ex)
            {
                _intuneRepositoryLogger.LogException(
                    $"while querying device instances for application '{applicationName}' in tenant {tenantId}.", ex);
                return new List<DeviceAppInstance>();
            }
        }

        /// <summary>
        /// Method to capture application installation status from cached database.
        /// If report is not available, will create a fresh report first.
        /// </summary>
        /// <param name="useCache">Tell(s) whether the cached data may be used or a fresh report is requested</param>
        /// <param name="tenantId">The tenant ID to retrieve data from.</param>
        /// <returns>
        /// Returns a list of <see cref="AppInstallationStatusItem"/>
        /// </returns>
        public async Task<List<AppInstallationStatusItem>> GetCachedAppInstallStatus(bool useCache, Guid tenantId)
        {
            var dbPath = IntuneReportDatabaseHelper.GetTenantDatabasePath(tenantId);
            const string collectionName = "AppInstallStatus";

            // Try to read existing data from LiteDB
            if (useCache)
            {
                var cachedData = await ReadAppInstallStatusFromLiteDb(dbPath, collectionName, tenantId).ConfigureAwait(false);
                if (cachedData != null)
                {
                    return cachedData;
                }
            }

            // No data found in cache - generate a fresh report as a fallback
            _intuneRepositoryLogger.LogInformation(useCache
                ? $"No app install status data in LiteDB for tenant: {tenantId}. Publishing GenerateTenantReportRequest event."
                : $"Fresh report requested for tenant: {tenantId}. Publishing GenerateTenantReportRequest event.");
            try
            {
                var request = new GenerateTenantReportRequest(tenantId, useCache);
                _eventAggregator.Publish(request);
                await request.Completion.Task.ConfigureAwait(false);
            }
            catch (Exception ex)
            {
                _intuneRepositoryLogger.LogException($"while waiting for on-demand report generation for tenant {tenantId}.", ex);
                return new List<AppInstallationStatusItem>(); // Return empty list if report generation fails
            }

            // Read the data from LiteDB
            var result = await ReadAppInstallStatusFromLiteDb(dbPath, collectionName, tenantId).ConfigureAwait(false);
            return result ?? new List<AppInstallationStatusItem>(); // Return empty list if still no data
        }

        /// <summary>
        /// Method to capture application list from cached database presented as an application list.
        /// If report is not available, will create a fresh report first.
        /// </summary>
        /// <param name="useCache">Tell(s) whether the query is from a cache or new</param>
        /// <param name="tenantId">The tenant ID to retrieve data from.</param>
        /// <returns>
        /// Returns a list of the application list.
        /// </returns>
        public async Task<List<Win32LoBApp>> GetCachedApplicationListAsync(bool useCache, Guid tenantId)
        {
            var dbPath = IntuneReportDatabaseHelper.GetTenantDatabasePath(tenantId);
            // The application list is built from the install-status collection and not from a
            // separate one. It stays in step with GetCachedAppInstallStatus.
            const string collectionName = "AppInstallStatus";

            // Try to read existing data from LiteDB
            if (useCache)
            {
                var cachedData = await ReadAppInstallStatusFromLiteDb(dbPath, collectionName, tenantId).ConfigureAwait(false);
                if (cachedData != null)
                {
                    return ReshapeToApplicationList(cachedData);
                }
            }

            // No data found in cache - generate a fresh report as a fallback
            _intuneRepositoryLogger.LogInformation(useCache
                ? $"No application list data in LiteDB for tenant: {tenantId}. Publishing GenerateTenantReportRequest event."
                : $"Fresh application list requested for tenant: {tenantId}. Publishing GenerateTenantReportRequest event.");
            try
            {
                var request = new GenerateTenantReportRequest(tenantId, useCache);
                _eventAggregator.Publish(request);
                await request.Completion.Task.ConfigureAwait(false);
            }
            catch (Exception ex)
            {
                _intuneRepositoryLogger.LogException($"while waiting for on-demand report generation for tenant {tenantId}.", ex);
                return new List<Win32LoBApp>(); // Return empty list if report generation fails
            }

            // Read the data from LiteDB
            var result = await ReadAppInstallStatusFromLiteDb(dbPath, collectionName, tenantId).ConfigureAwait(false);
            return result != null ? ReshapeToApplicationList(result) : new List<Win32LoBApp>();
        }

        /// <summary>
        /// Method to reshape AppInstallationStatusItem to Win32LoBApp.
        /// </summary>
        private static List<Win32LoBApp> ReshapeToApplicationList(List<AppInstallationStatusItem> statusItems)
        {
            // Only the listed fields are copied. Any other Win32LoBApp members keep their
            // defaults.
            return statusItems.Select(item => new Win32LoBApp
            {
                id = item.ApplicationId,
                displayName = item.DisplayName,
                description = item.Description,
                publisher = item.Publisher,
                notes = item.Notes,
                isAssigned = item.IsAssigned,
                createdDateTime = item.CreatedDateTime,
                lastModifiedDateTime = item.LastModifiedDateTime
            }).ToList();
        }

        /// <summary>
        /// Method to capture all packages from the application list.
        /// </summary>
        /// <param name="requestFilter">Filter for the request query</param>
        /// <returns>
        /// A list of applications
        /// </returns>
        public async Task<List<Win32LoBApp>> GetApplicationListAsync(string requestFilter)
        {
            List<Win32LoBApp> allApplications = new List<Win32LoBApp>();

            // Paging starts with the configured page size and follows NextLink until Graph stops
            // returning one. The filter text is appended as given, without encoding.
            string url = $"{_urlFactory.GetUrl(UrlFactory.Perimeter.AppManagement, string.Empty)}?{new Top(_coreSettingsService.GetCoreSettings().GraphItemsPerPage)}&{requestFilter}";
            while (!string.IsNullOrWhiteSpace(url))
            {
                _intuneRepositoryLogger.LogDebug("Getting Intune Applications: " + NetUtil.GetSanitizedUrl(url));
                string apps = await _intuneProxy.GetFromIntuneAsync(url, IntuneProxy.ConsistencyLevel.Default, false).ConfigureAwait(false);
                var mobileAppCollection = JsonConvert.DeserializeObject<MobileAppCollection>(apps, _jsonSettings);

                allApplications.AddRange(mobileAppCollection.Items);
                url = mobileAppCollection.NextLink;

                // give some breathing room for Graph and avoid 429/503/504
                await Task.Delay(20).ConfigureAwait(false);
            }

            return allApplications;
        }

        /// <summary>
        /// This methods download a report from a URL.
        /// </summary>
        /// <param name="url">URL that points to a Graph report</param>
        /// <param name="filePath">Local file path in which put the result</param>
        /// <param name="maxWaitingTime">Maximum amount of time to wait for the download</param>
        /// <returns>
        /// True if the report was downloaded successfully, otherwise false.
        /// </returns>
        private async Task<bool> DownloadReport(string url, string filePath, TimeSpan maxWaitingTime)
        {
            _intuneRepositoryLogger.LogInformation("Downloading report from: " + NetUtil.GetSanitizedUrl(url));
            using (var ctSource = new CancellationTokenSource(maxWaitingTime))
            {
                await _intuneProxy.DownloadFile(url, filePath, ctSource.Token);
                // A false result means the token's time ran out; it is not a check of the file's
                // contents. The outcome depends on how DownloadFile reacts to cancellation. If it
                // throws, the exception reaches the caller before this line runs.
                return !ctSource.IsCancellationRequested;
            }
        }

        /// <summary>
        /// This helper method gets a report from a URL to get the report, download it, unzip it and return a
        /// list of request content.
        /// </summary>
        /// <param name="url">URL in Azure to get the report.</param>
        /// <param name="id">Id of the report</param>
        /// <returns>
        /// A list of values from the report encapsulated inside a generic list.
        /// </returns>
        private async Task<IEnumerable<T>> GetReportFromAzure<T>(string url, string id, string reportName) where T : class
        {
            var zipReport = new DisposableFile();
            var unzipFolder = new DisposableFolder();
            try
            {
                // Give more breathing room for very large reports
                var downloadSuccess = await DownloadReport(url, zipReport.FullName, TimeSpan.FromMinutes(5));
                if (downloadSuccess)
                {
                    await UnzipReport(zipReport.FullName, unzipFolder.FullName);
                    // The unzipped file is expected to be named after the report id with a ".json"
                    // extension. Any other name makes ParseReport fail to open it.
                    var content = await ParseReport<T>(Path.Combine(unzipFolder.FullName, id + ".json"));
                    _intuneRepositoryLogger.LogInformation($"Retrieved {content.values.Count} items");

                    return content.values;
                }

                throw new InvalidOperationException("Failed to download the report in the allotted time. Url: " + NetUtil.GetSanitizedUrl(url));
            }
            finally
            {
                zipReport.Dispose();
                unzipFolder.Dispose();
            }
        }

        /// <summary>
        /// The timeout can be overridden by a machine-wide registry value in minutes. It governs
        /// only how long to wait for the export job to finish.
        /// </summary>
        private TimeSpan GetReportRequestTimeout()
        {
            var fallback = TimeSpan.FromMinutes(30);
            const string keyName = "IntuneReportsRequestTimeout";

            try
            {
                // The fallback is passed as a string such as "30". When the value is missing, it
                // therefore parses like a configured value.
                var value = _registryProvider.GetRegistryValueOrDefault(keyName, fallback.TotalMinutes.ToString(), RegistryBaseKey.LocalMachine);
                // Only a positive whole number of minutes is accepted. For example, "45" gives 45
                // minutes, while "0", "-5" or "1.5" are logged and the 30-minute fallback is used.
                // A registry read that throws also ends at the fallback.
                if (int.TryParse(value, out var parsedValue) && parsedValue > 0)
                {
                    return TimeSpan.FromMinutes(parsedValue);
                }
                else
                {
                    _intuneRepositoryLogger.LogInformation($"Invalid value for {keyName}: {value}. Using default value of {fallback}.");
                }
            }
            catch (Exception ex)
            {
                _intuneRepositoryLogger.LogException($"An error occurred while trying to read the registry value {keyName}.", ex);
            }

            return fallback;
        }

        /// <summary>
        /// Helper method to read application install status from LiteDB.
        /// </summary>
        private async Task<List<AppInstallationStatusItem>> ReadAppInstallStatusFromLiteDb(string dbPath, string collectionName, Guid tenantId)
        {
            // A missing file or an empty collection both return null. Callers treat either as "no
            // data yet".
            if (!File.Exists(dbPath))
            {
                return null;
            }

            var db = _databaseFactory.GetOrCreate(tenantId);
            var collection = _liteDbHelper.GetCollection<AppInstallationStatusItem>(db, collectionName);

            var data = collection.FindAll().ToList();
            if (!data.Any())
            {
                return null;
            }

            _intuneRepositoryLogger.LogInformation($"Retrieved {data.Count} app install status entries from LiteDB for tenant: {tenantId}");
            return data;
        }

        /// <summary>
        /// This helper method read the report downloaded on local disk.
        /// </summary>
        /// <param name="filePath">File path from which to read the report.</param>
        /// <returns>
        /// A Graph report encapsulated inside a GraphReportContent.
        /// </returns>
        private async Task<GraphReportContent<T>> ParseReport<T>(string filePath) where T : class
        {
            _intuneRepositoryLogger.LogInformation("Parsing report: " + filePath);
            // Deserialization runs on a pool thread and streams from the file, so a large report
            // is not first read into one string.
            var result = await Task.Run(() =>
            {
                JsonSerializer serializer = new JsonSerializer();
                using (StreamReader sr = new StreamReader(filePath))
                using (JsonTextReader reader = new JsonTextReader(sr))
                {
                    return serializer.Deserialize<GraphReportContent<T>>(reader);
                }
            });

            return result;
        }

        /// <summary>
        /// This method requests a report for the Graph API if the cache is disabled
        /// If it is enabled, will first check if there is a valid cached report and returns it if there is.
        /// Otherwise, request a new report and return after querying Graph.
        /// </summary>
        /// <param name="reportRequest">The report to request</param>
        /// <returns>
        /// The report as <see cref="GraphReportContent"/>
        /// </returns>
        private async Task<IEnumerable<T>> RequestReport<T>(GraphReportRequest reportRequest, bool useCache, string tenantName = "") where T : class
        {
            _intuneRepositoryLogger.LogInformation("Processing a report request for " + _intuneProxy.Authority);

            // defining unique name for the report file to support the display of tenant name to user
            string sanitizedTenantName = string.Concat(tenantName.Split(Path.GetInvalidFileNameChars()));
            string reportName = sanitizedTenantName + "-" + reportRequest.reportName;

            if (!useCache)
            {
                return await RequestReportFromGraph<T>(reportRequest, reportName);
            }

            // The in-memory cache is keyed by the report name from the request, such as
            // "AppInstallStatusAggregate", and not by tenant. ClearCache is the only way to drop
            // every entry at once.
            if (_cachedReports.ContainsKey(reportRequest.reportName))
            {
                // check if the report is still valid, with 5 minutes as a safe guard
                if (_cachedReports[reportRequest.reportName].ExpiresOn.AddMinutes(-5) > DateTime.UtcNow)
                {
                    // if any error occurs while retrieving the report from the cache, let's request from Graph
                    try
                    {
                        return await RequestReportFromCache<T>(_cachedReports[reportRequest.reportName], reportName);
                    }
                    catch (Exception ex)
                    {
                        _intuneRepositoryLogger.LogException("while trying to retrieve a report from cache, sending the request to Graph", ex);
                    }
                }
            }

            return await RequestReportFromGraph<T>(reportRequest, reportName);
        }

        private async Task<IEnumerable<T>> RequestReportFromCache<T>(CachedReportInfo cachedReport, string reportName = "") where T : class
        {
            _intuneRepositoryLogger.LogInformation("Retrieving report from cache: " + cachedReport.ReportName);
            var content = await GetReportFromAzure<T>(cachedReport.Url, cachedReport.Id, reportName);

            return content;
        }

        private async Task<IEnumerable<T>> RequestReportFromGraph<T>(GraphReportRequest reportRequest, string reportName = "") where T : class
        {
            // The timeout below relate to the job creation
            _intuneRepositoryLogger.LogInformation("Sending a report request for: " + reportRequest.reportName);
            string url = _urlFactory.GetUrl(UrlFactory.Perimeter.ExportReports, string.Empty);
            string jsonContent = JsonConvert.SerializeObject(reportRequest, _jsonSettings);

            var postResult = await _intuneProxy.PostToIntuneAsync(url, jsonContent);
            var resultContent = await postResult.Content.ReadAsStringAsync();
            // The body is read before the status check, so Graph's error text is included in the
            // exception message.
            if (!postResult.IsSuccessStatusCode)
            {
                throw new InvalidOperationException("An error occurred while requesting a report: " + resultContent);
            }

            _intuneRepositoryLogger.LogInformation("Report request sent successfully for: " + reportRequest.reportName);
            _intuneRepositoryLogger.LogInformation("Report request URL: " + NetUtil.GetSanitizedUrl(url));
            _intuneRepositoryLogger.LogInformation($"Report request payload: {jsonContent}");
            var reportResponse = JsonConvert.DeserializeObject<GraphReportResponse>(resultContent, _jsonSettings);

            // The timeout below relate to the job completion
            var waitOperation = await WaitForReportCompletion(reportResponse.id, GetReportRequestTimeout(), TimeSpan.FromSeconds(5));

            // The timeout below relate to the report download
            var cachedReport = new CachedReportInfo(waitOperation.reportName, waitOperation.id, waitOperation.requestDateTime, waitOperation.expirationDateTime, waitOperation.url);
            // Any earlier entry under the same name is removed first, because Dictionary.Add
            // throws on a duplicate key. Without this, the second export of the same report would
            // fail after the job had already completed.
            if (_cachedReports.ContainsKey(waitOperation.reportName))
            {
                _cachedReports.Remove(waitOperation.reportName);
            }
            // The entry is recorded before the download. A download that fails still leaves a
            // reusable entry for the next call that allows the cache.
            _cachedReports.Add(waitOperation.reportName, cachedReport);

            var content = await GetReportFromAzure<T>(waitOperation.url, waitOperation.id, reportName);

            return content;
        }

        /// <summary>
        /// This method uncompress a downloaded report zipped file.
        /// </summary>
        /// <param name="zipFilePath">Location of the zipped file on local disk</param>
        /// <param name="destinationFolder">Location on local disk where to write the uncompressed file</param>
        private async Task UnzipReport(string zipFilePath, string destinationFolder)
        {
            _intuneRepositoryLogger.LogInformation("Uncompressing report: " + zipFilePath + " to " + destinationFolder);
            await Task.Run(() =>
            {
                // ExtractToDirectory throws if an extracted file already exists. A new temporary
                // folder is therefore needed for each call.
                ZipFile.ExtractToDirectory(zipFilePath, destinationFolder);
            });
        }

        /// <summary>
        /// This method waits for a report to move to completed status on Azure side so that it can be retrieved.
        /// </summary>
        /// <param name="reportId">Id of the report given by Microsoft Graph upon creating the report request.</param>
        /// <param name="maxWaitingTime">Maximum amount of time to wait for the report to expire.</param>
        /// <param name="throttleTime">Time to wait between requests to Microsoft Graph.</param>
        /// <returns>
        /// An instance of <see cref="GraphReportResponse"/> once the report is in the completed status.
        /// </returns>
        private async Task<GraphReportResponse> WaitForReportCompletion(string reportId, TimeSpan maxWaitingTime, TimeSpan throttleTime)
        {
            _intuneRepositoryLogger.LogInformation("Waiting for report to be ready. ReportId: " + reportId);
            string url = _urlFactory.GetUrl(UrlFactory.Perimeter.ExportReports, reportId);
            var startingTime = DateTime.Now;

            // The delay comes before each status check. This gives a job that was just created
            // time to start, and it keeps the polling rate at one request per throttle interval.
            // The loop always makes at least one check, even when maxWaitingTime is zero.
            do
            {
                await Task.Delay(throttleTime);
                string report = await _intuneProxy.GetFromIntuneAsync(url, IntuneProxy.ConsistencyLevel.Default, true);
                var reportOperation = JsonConvert.DeserializeObject<GraphReportResponse>(report, _jsonSettings);

                _intuneRepositoryLogger.LogInformation("Current report status: " + reportOperation.status + " [" + reportId + "]");
                // Only the exact lowercase status "completed" ends the wait. Any other status,
                // including a failed one, keeps polling until the timeout expires and the
                // exception below is thrown.
                if (reportOperation.status == "completed")
                {
                    return reportOperation;
                }
            } while (DateTime.Now - startingTime < maxWaitingTime);

            throw new InvalidOperationException($"Unable to get report from Graph in the allotted time: {maxWaitingTime.TotalMinutes} minutes. Report Id: {reportId}");
        }

        private class CachedReportInfo
        {
            public CachedReportInfo(string reportName, string id, DateTime generatedOn, DateTime expiresOn, string url)
            {
                ReportName = reportName;
                Id = id;
                GeneratedOn = generatedOn;
                ExpiresOn = expiresOn;
                Url = url;
            }

            public DateTime ExpiresOn { get; }

            public DateTime GeneratedOn { get; }

            public string Id { get; }

            public string ReportName { get; }

            public string Url { get; }
        }

        /// <summary>
        /// Custom equality comparer for DeviceAppInstance to handle case-insensitive comparisons.
        /// </summary>
        private class DeviceAppInstanceComparer : IEqualityComparer<DeviceAppInstance>
        {
            public bool Equals(DeviceAppInstance x, DeviceAppInstance y)
            {
                if (ReferenceEquals(x, y))
                {
                    return true;
                }

                if (x == null || y == null)
                {
                    return false;
                }

                return string.Equals(x.DeviceName, y.DeviceName, StringComparison.OrdinalIgnoreCase)
                    && string.Equals(x.ApplicationName, y.ApplicationName, StringComparison.OrdinalIgnoreCase)
                    && string.Equals(x.ApplicationVersion, y.ApplicationVersion, StringComparison.OrdinalIgnoreCase);
            }

            public int GetHashCode(DeviceAppInstance obj)
            {
                if (obj == null)
                {
                    return 0;
                }

                // Each field is lower-cased before hashing, so values that are equal ignoring case
                // hash alike, which Equals requires. Unchecked lets the arithmetic wrap on
                // overflow instead of throwing.
                unchecked
                {
                    int hash = 17;
                    hash = (hash * 23) + (obj.DeviceName?.ToLowerInvariant().GetHashCode() ?? 0);
                    hash = (hash * 23) + (obj.ApplicationName?.ToLowerInvariant().GetHashCode() ?? 0);
                    hash = (hash * 23) + (obj.ApplicationVersion?.ToLowerInvariant().GetHashCode() ?? 0);
                    return hash;
                }
            }
        }
    }
}
