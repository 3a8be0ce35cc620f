/*
 * Builds one usage-telemetry payload and sends it. A reused PublisherUsage object in
 * _publisherTelemToPost is filled from the current Settings, the license, the publisher
 * connection, several services, registry values, a CSV file and the shared _compressedFiles map.
 * The filled object is first copied through a JSON round-trip. The live object is then posted by
 * _usageService, and the copy feeds up to four separate events through _usageClient when usage
 * reporting is enabled. Shared state is guarded: Settings is re-read under the settings read lock,
 * the CSV is read under WorkerSharedLocks.CsvWrite, and _compressedFiles is enumerated under its
 * own lock. The sync-history watermark moves forward only after the first send reports success.
 */
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Reflection;
using System.Text;
using System.Threading;
using System.Threading.Tasks;
using Microsoft.Extensions.Hosting;
using Microsoft.Extensions.Logging.Abstractions;
using Newtonsoft.Json;
using velveren.Logger.Extensions;
using AlroRex;
using AlroRex.Reporting;
using AlroRex.Repositories;
using AlroRex.Services;
using AlroRex.Services.Interfaces;
using AlroRex.Settings;
using PelbeFen;
using static PelbeFen.Enums;
using TordeNia;
using TordeNia.Telemetry;
using NorviNor.My;

namespace NorviNor
{
    public partial class Worker : BackgroundService
    {
        /// <summary>
        /// Most data sources are wrapped in their own try/catch, so one failing source is logged
        /// and the rest of the payload is still built and sent.
        /// </summary>
        private async Task SendTelemetry()
        {
            // Prepare the telemetry messages for the publisher
            _publisherTelemToPost ??= new PublisherUsage(CustomerLicense.ID);
            // The payload object is reused across runs. Clearing the extra properties and product
            // selections keeps entries from an earlier run from being sent again.
            if (_publisherTelemToPost.AdditionalProperties.Any()) _publisherTelemToPost.AdditionalProperties.Clear();
            if (_publisherTelemToPost.ProductSelections.Any()) _publisherTelemToPost.ProductSelections.Clear();

            // Cloud-attach connection stats
            TordeNia.PublisherConnection publisherConnection = null;
            // If either call here throws, publisherConnection stays null. The payload then reports
            // CloudAttached as false, IsConfigured counts as false and custom product counts stay
            // zero. Settings also keeps the value from the previous read. The exception filter
            // lets exceptions raised during shutdown escape the whole method, because this try
            // sits outside the outer try below.
            try
            {
                publisherConnection = await _velverenUsersService.GetPublisherConnectionAsync(CancellationMgr.CancellationToken)
                    .ConfigureAwait(false);

                // The using declaration holds the read lock until the end of this try block, so
                // Settings is replaced only while no writer holds the lock.
                using var _ = _settingsLockSlimProvider.EnterReadLock("SendTelemetry");
                Settings = _coreSettingsService.GetCoreSettings();
            }
            catch (Exception ex) when (!IsShutdownRequested())
            {
                _logger?.LogException(
                    "while preparing telemetry - the publisher cloud connection could not be read, telemetry will be reported without it",
                    ex);
            }

            // Any exception not handled by an inner block ends the run here and is logged with the
            // Err_Reporting resource text. Nothing is sent after that point.
            try
            {
                // When this check fails, no send is made and the sync-history watermark is left
                // untouched.
                if (!Settings.UseTrialCatalog && CustomerLicense.HasValidID) // No telemetry to the server when in trial mode or without a licensed user
                {
                    // The version string comes from the running assembly's version, not from any
                    // settings value.
                    var localVelverenVersion = Assembly.GetExecutingAssembly().GetName().Version.ToString();
                    _publisherTelemToPost.VersionReported = localVelverenVersion;
                    try
                    {
                        // NextSync is written only for a schedule other than Never that has a
                        // known next date. Otherwise the field keeps whatever value the reused
                        // payload already had.
                        if (Settings.ScheduleMethod != SyncScheduleType.Never && _nextSyncDate != null)
                        {
                            _publisherTelemToPost.NextSync = _nextSyncDate.Value;
                        }
                    }
                    catch (Exception ex)
                    {
                        _logger?.LogException(
                            "while sending the next Sync date to the telemetry server", ex);
                    }

                    var dotNetVersion = Settings.DotNetFrameworkVersion;
                    // A zero or negative framework version leaves the field as it was.
                    if (dotNetVersion > 0)
                    {
                        _publisherTelemToPost.DotNetFrameworkVersion = dotNetVersion;
                    }

                    _publisherTelemToPost.PreviewBuild = Settings.AllowPreviewBuilds;
                    // The property pattern is false both for a null connection and for one whose
                    // Connected is false.
                    _publisherTelemToPost.CloudAttached = publisherConnection is { Connected: true };

                    // Confirm config API availability for telemetry reporting
                    var heartbeatResponse = await _configApiHeartbeatClient.CheckHeartbeatAsync(3)
                        .ConfigureAwait(false);
                    // Any non-null heartbeat response counts as the config API being started. A
                    // null response means it is not.
                    _publisherTelemToPost.ConfigApiStarted = (heartbeatResponse != null);

                    // These defaults survive when ConfigMgr collection throws, and they are later
                    // copied into the ConfigMgr site telemetry event as the build values.
                    string configMgrBuild = "0.0.0.0";
                    string configMgrConsoleBuild = "0.0.0.0";
                    try
                    {
                        // The console admin path resolver is passed as a delegate rather than a
                        // value. The two out parameters carry the site and console builds into the
                        // environment event further down.
                        CollectConfigMgrTelemetry(
                            Settings,
                            _configMgrService,
                            _publisherTelemToPost,
                            AlroRex.ConfigMgr.AssemblyResolver.GetConsoleAdminPath,
                            publisherConnection?.IsConfigured ?? false,
                            out configMgrBuild,
                            out configMgrConsoleBuild);
                    }
                    catch (UnauthorizedAccessException uaEx)
                    {
                        // Permission failures get their own log entry with a reference to the
                        // required permissions. All other failures fall to the general handler
                        // below.
                        _logger?.LogException("while gathering ConfigMgr Builds telemetry", uaEx, "https://vendor.example/permissions-required-in-sccm-for-base-installation-packages");
                    }
                    catch (Exception ex)
                    {
                        _logger?.LogException("while sending ConfigMgr Builds telemetry", ex);
                    }

                    // Determine sync schedule method
                    var completedSync = CoreSettings.GetScheduleMethodName(Settings.ScheduleMethod);
                    // The raw schedule enum goes into the payload.
                    _publisherTelemToPost.SyncSchedule = Settings.ScheduleMethod;

                    // This receives the upper bound of the history included in this payload. It
                    // stays null if mapping throws, and then the stored watermark is not advanced.
                    DateTime? syncHistoryThroughUtc = null;
                    try
                    {
                        _publisherTelemToPost.SyncSchedules = SyncTelemetryMapper.MapSchedules(_syncScheduleService);
                        // History is taken from the last reported point up to now. For example, if
                        // the stored watermark is 10:00 UTC and the run starts at 12:00 UTC, only
                        // results in that window are mapped. syncHistoryThroughUtc then reports
                        // how far the mapping reached, so the next run can continue from there.
                        _publisherTelemToPost.SyncHistory = SyncTelemetryMapper.MapHistorySince(
                            _syncResultRepository,
                            GetSyncHistoryReportedThroughUtc(),
                            DateTime.UtcNow,
                            out syncHistoryThroughUtc);
                    }
                    catch (Exception ex)
                    {
                        _logger?.LogException("while adding sync schedules and history to the usage payload", ex);
                    }

                    var currentWsusVersion = "0.0.0.0";
                    try
                    {
                        await CollectWsusTelemetry(
                            Settings,
                            _wsusService,
                            _publisherTelemToPost,
                            AlroRex.Telemetry.Telemetry.GetMachineIdentifier,
                            version => currentWsusVersion = version,
                            _logger).ConfigureAwait(false);
                    }
                    catch (Exception ex)
                    {
                        // Only the exception message is logged here, not the full exception.
                        _logger?.LogError(
                            $"An error occurred while connecting to WSUS to gather telemetry: {ex.Message}");
                    }

                    // Restore ADR flags - telemetry rollup
                    try
                    {
                        // Each value is added only when it exists and parses to a number above
                        // zero. A non-numeric value makes Convert.ToInt32 throw, which skips the
                        // remaining check in this block.
                        if (_registryProvider.IsValueExist("IntuneAdrRestoreCompleted", RegistryBaseKey.LocalMachine))
                        {
                            var restoreValue = _registryProvider.GetRegistryValueOrDefault(
                                "IntuneAdrRestoreCompleted", "0", RegistryBaseKey.LocalMachine);
                            if (Convert.ToInt32(restoreValue) > 0)
                                _publisherTelemToPost.AdditionalProperties.Add("WIT40220-RestoreIntuneAdr", restoreValue);
                        }

                        if (_registryProvider.IsValueExist("IntuneAdrClassificationRestoreCompleted", RegistryBaseKey.LocalMachine))
                        {
                            var classificationRestoreValue = _registryProvider.GetRegistryValueOrDefault(
                                "IntuneAdrClassificationRestoreCompleted", "0", RegistryBaseKey.LocalMachine);
                            if (Convert.ToInt32(classificationRestoreValue) > 0)
                                _publisherTelemToPost.AdditionalProperties.Add("WIT40948-RestoreIntuneAdr", classificationRestoreValue);
                        }
                    }
                    catch (Exception ex)
                    {
                        _logger?.LogException("while checking for RestoreIntuneAdr registry key to report telemetry", ex);
                    }

                    // App registration reuse across tenants
                    try
                    {
                        // The property is added only when more than one processed tenant exists
                        // and some tenants share an application ID. For example, three processed
                        // tenants using two distinct IDs add "[3 tenants] [2 app reg]". Three
                        // tenants with three distinct IDs add nothing.
                        if (Settings.IntuneTenants.Any())
                        {
                            if (Settings.IntuneTenants.Where(x => x.ShouldProcess()).Any())
                            {
                                if (Settings.IntuneTenants.Where(x => x.ShouldProcess()).Count() > 1)
                                {
                                    var tenantCount = Settings.IntuneTenants.Where(x => x.ShouldProcess()).Count();
                                    var distAppCount = Settings.IntuneTenants.Where(x => x.ShouldProcess()).Select(x => x.AuthenticationSettings.ApplicationId).Distinct().Count();
                                    if (distAppCount != tenantCount)
                                    {
                                        _publisherTelemToPost.AdditionalProperties.Add("WIT40418-AppRegReuse",
                                            $"[{tenantCount} tenants] [{distAppCount} app reg]");
                                    }
                                }
                            }
                        }
                    }
                    catch (Exception ex)
                    {
                        _logger?.LogException("while checking for app registration reuse in Intune tenants", ex);
                    }

                    // Tenants that fail ShouldProcess contribute no per-tenant values and no
                    // product selections. Each counter starts at zero, so a disabled feature
                    // reports zero for that tenant.
                    foreach (var intuneSettingTenant in Settings.IntuneTenants)
                    {
                        if (!intuneSettingTenant.ShouldProcess()) continue;

                        var appsCount = 0;
                        var updateCount = 0;
                        var customAppsCount = 0;
                        var customUpdateCount = 0;
                        // All per-tenant setters are keyed by the tenant Id, which ties the name,
                        // flags and counts to the same tenant entry in the payload.
                        _publisherTelemToPost.SetTenantFriendlyName(intuneSettingTenant.Id, intuneSettingTenant.AuthenticationSettings.FriendlyName);
                        _publisherTelemToPost.SetTenantIntuneApplicationPublishing(intuneSettingTenant.Id, intuneSettingTenant.EnableApplicationsPublishing);
                        if (intuneSettingTenant.EnableApplicationsPublishing)
                        {
                            // appsCount is the size of the whole enabled list. It includes entries
                            // whose selection below fails to add, for example one whose ProductId
                            // has no value, since that exception is swallowed.
                            appsCount = intuneSettingTenant.EnabledApplications.Count;
                            foreach (var setupDefinition in intuneSettingTenant.EnabledApplications)
                            {
                                try
                                {
                                    // EnvironmentId holds the tenant Id as a string, so the same
                                    // product enabled in two tenants yields two selections.
                                    _publisherTelemToPost.ProductSelections.Add(new ProductSelection
                                    {
                                        ProductId = setupDefinition.ProductId.Value,
                                        ProductType = ProductType.IntuneApp,
                                        EnvironmentId = intuneSettingTenant.Id.ToString()
                                    });
                                }
                                catch
                                {
                                }
                            }
                        }
                        _publisherTelemToPost.SetTenantProductsEnabledIntuneApplications(intuneSettingTenant.Id, appsCount);
                        if (intuneSettingTenant.EnableApplicationsPublishing)
                        {
                            // Custom application counts are reported only when the publisher
                            // connection is configured. With a null or unconfigured connection the
                            // count stays zero.
                            if (publisherConnection?.IsConfigured == true)
                            {
                                customAppsCount = intuneSettingTenant.EnabledCustomApplications.Count;
                            }
                        }
                        _publisherTelemToPost.SetTenantCustomProductsEnabledIntuneApplications(intuneSettingTenant.Id, customAppsCount);
                        _publisherTelemToPost.SetTenantIntuneUpdatePublishing(intuneSettingTenant.Id,
                            intuneSettingTenant.EnableUpdatesPublishing);
                        if (intuneSettingTenant.EnableUpdatesPublishing)
                        {
                            updateCount = intuneSettingTenant.EnabledUpdates.Count;
                            foreach (var setupDefinition in intuneSettingTenant.EnabledUpdates)
                            {
                                try
                                {
                                    // Same pattern as the application selections above, with
                                    // IntuneUpdate as the product type. A failed entry is dropped,
                                    // but it still counts in updateCount.
                                    _publisherTelemToPost.ProductSelections.Add(new ProductSelection
                                    {
                                        ProductId = setupDefinition.ProductId.Value,
                                        ProductType = ProductType.IntuneUpdate,
                                        EnvironmentId = intuneSettingTenant.Id.ToString()
                                    });
                                }
                                catch
                                {
                                }
                            }
                        }
                        _publisherTelemToPost.SetTenantProductsEnabledIntuneUpdates(intuneSettingTenant.Id, updateCount);
                        if (intuneSettingTenant.EnableUpdatesPublishing)
                        {
                            // As with custom applications, custom update counts need a configured
                            // publisher connection and are otherwise reported as zero.
                            if (publisherConnection?.IsConfigured == true)
                            {
                                customUpdateCount = intuneSettingTenant.EnabledCustomUpdates.Count;
                            }
                        }
                        _publisherTelemToPost.SetTenantCustomProductsEnabledIntuneUpdates(intuneSettingTenant.Id, customUpdateCount);
                        _publisherTelemToPost.SetTenantIntuneCodeSigning(intuneSettingTenant.Id, intuneSettingTenant.PublishingSettings.SignDetectionScripts);
                    }
                    // The payload stores the opposite of the DisableSelfUpdate setting.
                    _publisherTelemToPost.AutoUpdate = !Settings.DisableSelfUpdate;
                    _publisherTelemToPost.SmtpAlertEnabled = Settings.SendEmailReport;
                    _publisherTelemToPost.TeamsWebhookEnabled = Settings.WebhookNotifications;
                    _publisherTelemToPost.ProxyEnabled = Settings.ProxyMethod != ProxyMethods.NoProxy;
                    // A flag is added when any configured webhook URL contains this host. It is
                    // reported as the string "True", not a boolean.
                    if (Settings.NotificationWebhooks.Where(x => x.WebHook.Contains("logic.azure.com")).Any())
                    {
                        _publisherTelemToPost.AdditionalProperties.Add("LegacyTeamsWebHook", "True");
                    }
                    // The CSV is looked up next to the application's base directory, not the
                    // current working directory.
                    var configOverlapFilePath = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "RallaTix-ConfigOverlapImpactDetection.csv");
                    string configOverlapImpactDetectionCsvFileContent = null;
                    // The same lock is shared with code that writes this CSV, so the file is never
                    // read halfway through a write. Only the read happens under the lock; encoding
                    // happens after the lock is released.
                    lock (WorkerSharedLocks.CsvWrite)
                    {
                        if (File.Exists(configOverlapFilePath))
                        {
                            configOverlapImpactDetectionCsvFileContent = File.ReadAllText(configOverlapFilePath);
                        }
                    }
                    if (configOverlapImpactDetectionCsvFileContent != null)
                    {
                        // The text is turned into UTF-8 bytes and then Base64, so the CSV travels
                        // as one plain string property. A missing file adds nothing.
                        var configOverlapImpactDetectionCsvFileContentBytes = Encoding.UTF8.GetBytes(configOverlapImpactDetectionCsvFileContent);
                        var base64EncodedImpactDetectionCsvFile = Convert.ToBase64String(configOverlapImpactDetectionCsvFileContentBytes);
                        _publisherTelemToPost.AdditionalProperties.Add("ConfigOverlapImpactDetectionFile", base64EncodedImpactDetectionCsvFile);
                    }
                    try
                    {
                        // Keys are source URLs and values are compression types. Each entry
                        // becomes one CSV row under the header.
                        if (_compressedFiles.Any())
                        {
                            var compressedFilesBuilder = new System.Text.StringBuilder();
                            
                            compressedFilesBuilder.AppendLine("File Source URL,Compression Type"); // CSV header

                            // Build CSV content with thread-safe access
                            lock (_compressedFiles)
                            {
                                foreach (var fileInfo in _compressedFiles)
                                {
                                    // Escape commas in URLs
                                    var escapedUrl = fileInfo.Key.Contains(",") ? $"\"{fileInfo.Key}\"" : fileInfo.Key;
                                    // A URL containing a comma is wrapped in double quotes so it
                                    // stays one field. For example, a,b becomes "a,b", while a URL
                                    // without commas is written unchanged.
                                    compressedFilesBuilder.AppendLine($"{escapedUrl},{fileInfo.Value}");
                                }
                            }
                            
                            _publisherTelemToPost.AdditionalProperties.Add("CompressedFilesDetected", compressedFilesBuilder.ToString());
                            _logger?.LogDebug($"Reporting {_compressedFiles.Count} compressed file(s) to telemetry");
                        }
                    }
                    catch (Exception ex)
                    {
                        _logger?.LogException("while reporting compressed files to telemetry", ex);
                    }

                    // Every feature flag the manager returns is copied into the payload by name.
                    // This call blocks until the task completes.
                    var featureEnablements = _featureManagerService.GetFeatureEnablement().GetAwaiter().GetResult();
                    foreach (var item in featureEnablements)
                    {
                        _publisherTelemToPost.SetFeatureEnablement(item.Name, item.IsEnabled);
                    }
                    // Both services are optional. A null service is skipped, and a failure in one
                    // does not stop the other.
                    try { _inboxTelemetryService?.ApplyTo(_publisherTelemToPost); }
                    catch (Exception ex) { _logger?.LogException("while adding inbox health to the usage payload", ex); }
                    try { _uiUsageTelemetryService?.ApplyTo(_publisherTelemToPost); }
                    catch (Exception ex) { _logger?.LogException("while adding UI usage telemetry to the usage payload", ex); }

                    // velveren.usage.common payload snapshot.
                    var velverenUsageSnapshot = (PublisherUsage)null;
                    try
                    {
                        // Serializing and deserializing makes an independent copy. Later events
                        // read from it even though the live payload is posted next and cleared on
                        // the following run. If the copy fails, the snapshot stays null and all
                        // four events below are skipped.
                        velverenUsageSnapshot = Newtonsoft.Json.JsonConvert
                            .DeserializeObject<PublisherUsage>(Newtonsoft.Json.JsonConvert.SerializeObject(_publisherTelemToPost));
                    }
                    catch (Exception ex)
                    {
                        _logger?.LogException("while snapshotting telemetry for the usage reports", ex);
                    }

                    try
                    {
                        // The watermark moves only when the send reports success and history
                        // mapping produced an end time. After a failed send, the same history
                        // window is offered again on the next run.
                        var legacyUsageSent = await _usageService.SendUsageAsync(_publisherTelemToPost).ConfigureAwait(false);
                        if (legacyUsageSent && syncHistoryThroughUtc.HasValue)
                        {
                            SetSyncHistoryReportedThroughUtc(syncHistoryThroughUtc.Value);
                        }
                    }
                    catch (Exception ex)
                    {
                        _logger?.LogException("while reporting usage information", ex);
                    }

                    // velveren.usage.common several event reporting.
                    try
                    {
                        // All three conditions must hold: a snapshot exists, the usage feature is
                        // enabled, and limited telemetry is not allowed. The checks short-circuit,
                        // so the feature manager is not queried when the snapshot is null.
                        if (velverenUsageSnapshot != null &&
                            await UsageTelemetryRegistration.IsUsageEnabledAsync(_featureManagerService).ConfigureAwait(false) &&
                            !await _featureManagerService.GetFeatureEnablement(FeatureFlags.AllowLimitedTelemetry).ConfigureAwait(false))
                        {
                            LogUsageTelemetryTarget();

                            try
                            {
                                // The anonymous object's property names become the event's field
                                // names. The publisher identifier comes from UsageTelemetryPayload
                                // rather than from the snapshot.
                                var usageResult = await _usageClient.SendAsync(
                                    new
                                    {
                                        Event = "sync_complete",
                                        UsageTelemetryPayload.PublisherUuid,
                                        velverenUsageSnapshot.VersionReported,
                                        velverenUsageSnapshot.PublishedApplications,
                                        velverenUsageSnapshot.PublishedUpdates,
                                        velverenUsageSnapshot.PublishedCves,
                                        velverenUsageSnapshot.NextSync
                                    },
                                    CancellationMgr.CancellationToken).ConfigureAwait(false);
                                LogUsageReport("sync_complete", usageResult);
                            }
                            catch (Exception ex)
                            {
                                _logger?.LogException("while reporting velveren.usage.common sync_complete usage", ex);
                            }

                            try
                            {
                                // Each event has its own try/catch, so a failure in one of the
                                // four does not prevent the others from being sent.
                                var detailsEvent = UsageTelemetryPayload.BuildDetailsPayload(
                                    velverenUsageSnapshot, velverenUsageSnapshot.VersionReported);
                                var usageResult = await _usageClient.SendAsync(detailsEvent, CancellationMgr.CancellationToken)
                                    .ConfigureAwait(false);
                                LogUsageReport("usage_details", usageResult);
                            }
                            catch (Exception ex)
                            {
                                _logger?.LogException("while reporting velveren.usage.common usage_details usage", ex);
                            }

                            try
                            {
                                // The configuration event is built from the live Settings rather
                                // than from the snapshot, with the snapshot only supplying the
                                // version.
                                var configurationEvent = UsageTelemetryPayload.BuildConfigurationPayload(
                                    Settings, velverenUsageSnapshot.VersionReported, _logger);
                                var usageResult = await _usageClient.SendAsync(configurationEvent, CancellationMgr.CancellationToken)
                                    .ConfigureAwait(false);
                                LogUsageReport("configuration", usageResult);
                            }
                            catch (Exception ex)
                            {
                                _logger?.LogException("while reporting velveren.usage.common configuration usage", ex);
                            }

                            try
                            {
                                // Build ConfigMgr site telemetry from ConfigMgrUsage data
                                var configMgrSites = new List<UsageTelemetryPayload.ConfigMgrSiteTelemetry>();
                                // Only one ConfigMgr site entry is ever built, and only when
                                // application publishing is enabled. Otherwise an empty site list
                                // is sent.
                                if (ConfigMgrConnectionPolicy.IsApplicationPublishingEnabled(Settings))
                                {
                                    // A failure to read the SUP certificate value is logged at
                                    // debug level and reported as null instead of ending the
                                    // event.
                                    var supCertValue = (int?)null;
                                    try
                                    {
                                        supCertValue = _configMgrService.GetSupCertManagementValue();
                                    }
                                    catch (Exception scEx)
                                    {
                                        _logger?.LogDebug($"Could not resolve SUP certificate management value for usage: {scEx.Message}");
                                    }

                                    // Device counts come from the snapshot's ConfigMgr usage entry
                                    // whose SupportId matches the encrypted site ID. With no
                                    // match, both counts are null.
                                    var configMgrUsage = velverenUsageSnapshot.ConfigMgrUsageData?
                                        .FirstOrDefault(c => c.SupportId == Settings.SmsSiteIdEncrypted);
                                    configMgrSites.Add(new UsageTelemetryPayload.ConfigMgrSiteTelemetry
                                    {
                                        SiteId = Settings.SmsSiteIdEncrypted,
                                        SccmBuild = configMgrBuild,
                                        SccmConsoleBuild = configMgrConsoleBuild,
                                        ApplicationsEnabled = Settings.EnableSccmApplications,
                                        ProductsEnabledSccm = Settings.InstallableApplications?.Count ?? 0,
                                        SupCertificateManagement = supCertValue,
                                        ConfigMgrDeviceCountActive = configMgrUsage?.ConfigMgrDeviceCountActive,
                                        ConfigMgrDeviceCountRaw = configMgrUsage?.ConfigMgrDeviceCountRaw
                                    });
                                }

                                var hasWsus = !string.Equals(currentWsusVersion, "0.0.0.0", StringComparison.Ordinal);
                                var configMgrUsageData = velverenUsageSnapshot.IntuneUsageData;
                                int? intuneDeviceCountActive = null;
                                int? intuneDeviceCountRaw = null;
                                // Null per-tenant counts are summed as zero. For example, tenants
                                // reporting 10, null and 5 active devices give 15. When the list
                                // is null or empty, both totals stay null instead of zero.
                                if (configMgrUsageData != null && configMgrUsageData.Count > 0)
                                {
                                    intuneDeviceCountActive = configMgrUsageData.Sum(t => t.IntuneDeviceCountActive ?? 0);
                                    intuneDeviceCountRaw = configMgrUsageData.Sum(t => t.IntuneDeviceCountRaw ?? 0);
                                }
                                // The per-tenant list passes the raw nullable counts through
                                // unchanged. When the usage list is null, it is passed as null.
                                var environmentEvent = UsageTelemetryPayload.BuildEnvironmentPayload(
                                    Settings,
                                    velverenUsageSnapshot.VersionReported,
                                    wsusVersion: hasWsus ? currentWsusVersion : null,
                                    wsusDatabaseType: hasWsus ? velverenUsageSnapshot.WsusDatabaseType.ToString() : null,
                                    configMgrSites: configMgrSites,
                                    intuneDeviceCountActive,
                                    intuneDeviceCountRaw,
                                    intuneTenantDeviceCounts: configMgrUsageData?.Select(t => new UsageTelemetryPayload.IntuneTenantDeviceCount
                                    {
                                        TenantId = t.TenantID,
                                        TenantFriendlyName = t.TenantFriendlyName,
                                        DeviceCountActive = t.IntuneDeviceCountActive,
                                        DeviceCountRaw = t.IntuneDeviceCountRaw
                                    }));
                                var usageResult = await _usageClient.SendAsync(environmentEvent, CancellationMgr.CancellationToken)
                                    .ConfigureAwait(false);
                                LogUsageReport("environment", usageResult);
                            }
                            catch (Exception ex)
                            {
                                _logger?.LogException("while reporting velveren.usage.common environment usage", ex);
                            }
                        }
                        else
                        {
                            // Reached when any of the three conditions above fails.
                            _logger?.LogDebug("velveren.usage.common usage reporting skipped: the 'usage_telem' license feature is disabled, AllowLimitedTelemetry is set, or the telemetry snapshot failed.");
                        }
                    }
                    catch (Exception ex)
                    {
                        _logger?.LogException("while reporting velveren.usage.common usage", ex);
                    }
                }
            }
            catch (Exception ex)
            {
                _logger?.LogException(My.Resources.Resources.Err_Reporting, ex);
            }
        }

    }
}
