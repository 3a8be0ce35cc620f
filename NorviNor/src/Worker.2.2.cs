/*
 * Builds one usage telemetry payload for the worker and sends it in two phases: first as a single
 * object through the usage service, then, when usage reporting is enabled, as four separate events
 * through the usage client. SendTelemetry fills the reused _publisherTelemToPost field from
 * several sources: settings, the publisher connection, a heartbeat check, the ConfigMgr and WSUS
 * collectors, registry flags, tenant settings, a CSV file on disk, detected compressed files,
 * feature flags and optional services. Most sources sit in their own try/catch, so one failing
 * source leaves the rest of the payload intact, and an outer catch logs anything else. A JSON
 * round trip copies the payload before the first send, and the later events read that copy. The
 * sync history watermark moves forward only after the first send reports success.
 */
using Microsoft.Extensions.Hosting;
using Newtonsoft.Json;
using AlroRex.ConfigMgr;
using AlroRex.Reporting;
using AlroRex.Repositories;
using AlroRex.Services;
using PelbeFen;
using TordeNia;
using TordeNia.Telemetry;
using velveren.Logger.Extensions;
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Reflection;
using System.Text;
using System.Threading.Tasks;

namespace NorviNor
{
    public partial class Worker : BackgroundService
    {
        /// <summary>
        /// Except for the preparation step, every exception ends in a log call rather than reaching
        /// the caller. The preparation step lets an exception escape only when IsShutdownRequested
        /// returns true.
        /// </summary>
        private async Task SendTelemetry()
        {
            // The payload object is reused across runs. Its typed fields are overwritten below,
            // but AdditionalProperties and ProductSelections use Add, so they must be emptied first
            // or a second run would hit keys that already exist or resend old selections.
            if (_publisherTelemToPost == null)
            {
                // The payload is created once, from the license ID, and later runs reuse and reset
                // it. Typed fields that are set only conditionally, such as NextSync and
                // DotNetFrameworkVersion, keep the value from the previous run when their
                // condition is false.
                _publisherTelemToPost = new PublisherUsage(CustomerLicense.ID);
            }
            else if (_publisherTelemToPost.AdditionalProperties.Any())
            {
                _publisherTelemToPost.AdditionalProperties.Clear();
            }
            // This list is cleared on every run, because the tenant loop below adds every
            // selection again.
            _publisherTelemToPost.ProductSelections.Clear();

            // This stays null when the connection call throws. Later reads use null-conditional
            // access, so a null connection gives CloudAttached false and custom product counts of
            // 0.
            PublisherConnection publisherConnection = null;
            try
            {
                publisherConnection = await _velverenUsersService.GetPublisherConnectionAsync(CancellationMgr.CancellationToken).ConfigureAwait(false);
                // The settings are reloaded under the read side of the shared settings lock, and
                // the rest of the method uses this Settings value. If the connection call above
                // throws, this reload is skipped and Settings keeps its earlier value.
                using (_settingsLockSlimProvider.EnterReadLock("SendTelemetry"))
                {
                    Settings = _coreSettingsService.GetCoreSettings();
                }
            }
            catch (Exception ex) when (!IsShutdownRequested())
            {
                // The exception filter routes exceptions here only when no shutdown is requested.
                // During shutdown the exception leaves the method without reaching this log call.
                _logger?.LogException("while preparing telemetry - the publisher cloud connection could not be read, telemetry will be reported without it", ex);
            }

            try
            {
                // A trial catalog or an invalid license ID ends the run before anything is sent,
                // even though the payload has already been reset above.
                if (Settings.UseTrialCatalog || !CustomerLicense.HasValidID)
                {
                    return;
                }

                // The version reported is the version of the assembly that holds this worker. The
                // snapshot later copies it into every event.
                var assemblyVersion = Assembly.GetExecutingAssembly().GetName().Version.ToString();
                _publisherTelemToPost.VersionReported = assemblyVersion;

                try
                {
                    // NextSync is set only when a non-default schedule is configured and a next
                    // sync date is known.
                    if (Settings.ScheduleMethod != default(Enums.SyncScheduleType) && _nextSyncDate.HasValue)
                    {
                        _publisherTelemToPost.NextSync = _nextSyncDate.Value;
                    }
                }
                catch (Exception ex)
                {
                    _logger?.LogException("while sending the next Sync date to the telemetry server", ex);
                }

                var dotNetFrameworkVersion = Settings.DotNetFrameworkVersion;
                // A value of 0 or below is not copied, so the payload keeps its previous value.
                if (dotNetFrameworkVersion > 0)
                {
                    _publisherTelemToPost.DotNetFrameworkVersion = dotNetFrameworkVersion;
                }

                _publisherTelemToPost.PreviewBuild = Settings.AllowPreviewBuilds;
                _publisherTelemToPost.CloudAttached = publisherConnection != null && publisherConnection.Connected;

                // Any non-null reply counts as the config API being started. This await has no try
                // of its own, so an exception here goes to the outer catch and nothing is sent.
                var heartbeat = await _configApiHeartbeatClient.CheckHeartbeatAsync(3).ConfigureAwait(false);
                _publisherTelemToPost.ConfigApiStarted = heartbeat != null;

                // Both builds default to 0.0.0.0. They change only if the collector writes its out
                // parameters before it returns or throws. They feed the ConfigMgr site record in
                // the environment event.
                string sccmBuild = "0.0.0.0";
                string sccmConsoleBuild = "0.0.0.0";
                try
                {
                    // Besides filling the payload, the collector receives a delegate for the
                    // console admin path and a flag for whether the publisher connection is
                    // configured. The flag is false when the connection could not be read.
                    CollectConfigMgrTelemetry(Settings, _configMgrService, _publisherTelemToPost, AssemblyResolver.GetConsoleAdminPath,
                        publisherConnection?.IsConfigured ?? false, out sccmBuild, out sccmConsoleBuild);
                }
                catch (UnauthorizedAccessException ex)
                {
                    // A permission failure gets its own log call, with an extra reference
                    // argument. Any other failure falls to the general catch below.
                    _logger?.LogException("while gathering ConfigMgr Builds telemetry", ex, "https://docs.example/permissions-required-in-sccm-for-base-installation-packages");
                }
                catch (Exception ex)
                {
                    _logger?.LogException("while sending ConfigMgr Builds telemetry", ex);
                }

                _publisherTelemToPost.SyncSchedule = Settings.ScheduleMethod;

                // The mapper may set this variable through the ref parameter. It is kept in memory
                // and stored only after a successful send below. If it stays null, the watermark
                // is not moved.
                DateTime? syncHistoryReportedThroughUtc = null;
                try
                {
                    _publisherTelemToPost.SyncSchedules = SyncTelemetryMapper.MapSchedules(_syncScheduleService);
                    // History covers the window from the stored watermark up to the current UTC
                    // time. If the send fails, the watermark is not advanced, so the next run asks
                    // for the same window again.
                    _publisherTelemToPost.SyncHistory = SyncTelemetryMapper.MapHistorySince(_syncResultRepository, GetSyncHistoryReportedThroughUtc(), DateTime.UtcNow, ref syncHistoryReportedThroughUtc);
                }
                catch (Exception ex)
                {
                    _logger?.LogException("while adding sync schedules and history to the usage payload", ex);
                }

                string currentWsusVersion = "0.0.0.0";
                try
                {
                    await CollectWsusTelemetry(Settings, _wsusService, _publisherTelemToPost, UsageService.GetMachineIdentifier,
                        wsusVersion => currentWsusVersion = wsusVersion, _logger).ConfigureAwait(false);
                }
                catch (Exception ex)
                {
                    // Only the exception message is logged here, not the full exception.
                    _logger?.LogError("An error occurred while connecting to WSUS to gather telemetry: " + ex.Message);
                }

                try
                {
                    // Each flag is read as a string, with 0 as the default, and is reported only
                    // when its integer value is above 0. For example, 1 is reported and 0 is not.
                    // A non-numeric value makes Convert.ToInt32 throw; the catch below handles it,
                    // and any later check in this block is skipped.
                    if (_registryProvider.IsValueExist("IntuneAdrRestoreCompleted", Enums.RegistryBaseKey.LocalMachine))
                    {
                        var restoreCompleted = _registryProvider.GetRegistryValueOrDefault("IntuneAdrRestoreCompleted", "0", Enums.RegistryBaseKey.LocalMachine);
                        if (Convert.ToInt32(restoreCompleted) > 0)
                        {
                            _publisherTelemToPost.AdditionalProperties.Add("WIT40220-RestoreIntuneAdr", restoreCompleted);
                        }
                    }

                    if (_registryProvider.IsValueExist("IntuneAdrClassificationRestoreCompleted", Enums.RegistryBaseKey.LocalMachine))
                    {
                        var classificationRestoreCompleted = _registryProvider.GetRegistryValueOrDefault("IntuneAdrClassificationRestoreCompleted", "0", Enums.RegistryBaseKey.LocalMachine);
                        if (Convert.ToInt32(classificationRestoreCompleted) > 0)
                        {
                            _publisherTelemToPost.AdditionalProperties.Add("WIT40948-RestoreIntuneAdr", classificationRestoreCompleted);
                        }
                    }
                }
                catch (Exception ex)
                {
                    _logger?.LogException("while checking for RestoreIntuneAdr registry key to report telemetry", ex);
                }

                try
                {
                    // The reuse check runs only with more than one processed tenant. For example,
                    // three processed tenants with application IDs A, A and B give 2 distinct IDs,
                    // which differs from 3, so the value recorded is [3 tenants] [2 app reg]. When
                    // every tenant has its own ID, nothing is added.
                    if (Settings.IntuneTenants.Any()
                        && Settings.IntuneTenants.Where(x => x.ShouldProcess()).Any()
                        && Settings.IntuneTenants.Where(x => x.ShouldProcess()).Count() > 1)
                    {
                        var tenantCount = Settings.IntuneTenants.Where(x => x.ShouldProcess()).Count();
                        var appRegCount = Settings.IntuneTenants.Where(x => x.ShouldProcess())
                            .Select(x => x.AuthenticationSettings.ApplicationId)
                            .Distinct()
                            .Count();

                        if (appRegCount != tenantCount)
                        {
                            _publisherTelemToPost.AdditionalProperties.Add("WIT40418-AppRegReuse", $"[{tenantCount} tenants] [{appRegCount} app reg]");
                        }
                    }
                }
                catch (Exception ex)
                {
                    _logger?.LogException("while checking for app registration reuse in Intune tenants", ex);
                }

                // Tenants that fail ShouldProcess are skipped entirely. Each processed tenant gets
                // its values recorded under its Id.
                foreach (var tenant in Settings.IntuneTenants)
                {
                    if (!tenant.ShouldProcess())
                    {
                        continue;
                    }

                    // The counters start at 0 for each tenant and stay 0 when the matching
                    // publishing switch is off.
                    var enabledApplications = 0;
                    var enabledCustomApplications = 0;
                    var enabledUpdates = 0;
                    var enabledCustomUpdates = 0;

                    _publisherTelemToPost.SetTenantFriendlyName(tenant.Id, tenant.AuthenticationSettings.FriendlyName);
                    _publisherTelemToPost.SetTenantIntuneApplicationPublishing(tenant.Id, tenant.EnableApplicationsPublishing);

                    if (tenant.EnableApplicationsPublishing)
                    {
                        // The count covers every enabled entry, including any whose selection is
                        // dropped by the empty catch below.
                        enabledApplications = tenant.EnabledApplications.Count;
                        foreach (var application in tenant.EnabledApplications)
                        {
                            try
                            {
                                // The ProductId value is read inside the try, so an entry that
                                // throws while being built or added is left out and the loop moves
                                // on. EnvironmentId ties the selection to its tenant.
                                _publisherTelemToPost.ProductSelections.Add(new ProductSelection
                                {
                                    ProductId = application.ProductId.Value,
                                    ProductType = Enums.ProductType.IntuneApplication,
                                    EnvironmentId = tenant.Id.ToString()
                                });
                            }
                            catch
                            {
                            }
                        }
                    }

                    _publisherTelemToPost.SetTenantProductsEnabledIntuneApplications(tenant.Id, enabledApplications);

                    // Custom applications are counted only when application publishing is on and
                    // the publisher connection reports that it is configured. An unread connection
                    // gives false, so the count is 0.
                    enabledCustomApplications = tenant.EnableApplicationsPublishing && (publisherConnection?.IsConfigured).GetValueOrDefault()
                        ? tenant.EnabledCustomApplications.Count
                        : 0;
                    _publisherTelemToPost.SetTenantCustomProductsEnabledIntuneApplications(tenant.Id, enabledCustomApplications);

                    _publisherTelemToPost.SetTenantIntuneUpdatePublishing(tenant.Id, tenant.EnableUpdatesPublishing);

                    if (tenant.EnableUpdatesPublishing)
                    {
                        // The update count follows the same rule as the application count above:
                        // every enabled entry counts, even one whose selection is dropped.
                        enabledUpdates = tenant.EnabledUpdates.Count;
                        foreach (var update in tenant.EnabledUpdates)
                        {
                            try
                            {
                                _publisherTelemToPost.ProductSelections.Add(new ProductSelection
                                {
                                    ProductId = update.ProductId.Value,
                                    ProductType = Enums.ProductType.IntuneUpdate,
                                    EnvironmentId = tenant.Id.ToString()
                                });
                            }
                            catch
                            {
                            }
                        }
                    }

                    _publisherTelemToPost.SetTenantProductsEnabledIntuneUpdates(tenant.Id, enabledUpdates);

                    // This uses the same gate as the custom applications: update publishing must
                    // be on and the connection must be configured.
                    enabledCustomUpdates = tenant.EnableUpdatesPublishing && (publisherConnection?.IsConfigured).GetValueOrDefault()
                        ? tenant.EnabledCustomUpdates.Count
                        : 0;
                    _publisherTelemToPost.SetTenantCustomProductsEnabledIntuneUpdates(tenant.Id, enabledCustomUpdates);

                    _publisherTelemToPost.SetTenantIntuneCodeSigning(tenant.Id, tenant.PublishingSettings.SignDetectionScripts);
                }

                // AutoUpdate is the inverse of DisableSelfUpdate.
                _publisherTelemToPost.AutoUpdate = !Settings.DisableSelfUpdate;
                _publisherTelemToPost.SmtpAlertEnabled = Settings.SendEmailReport;
                _publisherTelemToPost.TeamsWebhookEnabled = Settings.WebhookNotifications;
                // Any proxy method other than the enum default counts as a proxy being enabled.
                _publisherTelemToPost.ProxyEnabled = Settings.ProxyMethod != default;

                // A single webhook whose URL contains the host string below is enough to set the
                // flag. This check has no try of its own, so an exception here goes to the outer
                // catch and stops the run.
                if (Settings.NotificationWebhooks.Where(x => x.WebHook.Contains("logic.azure.com")).Any())
                {
                    _publisherTelemToPost.AdditionalProperties.Add("LegacyTeamsWebHook", "True");
                }

                // The CSV is read from the application base directory while holding the shared
                // CsvWrite lock, so the read does not overlap with other code that holds the same
                // lock. A missing file leaves the content null and adds nothing.
                var overlapCsvPath = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "RallaTix-ConfigOverlapImpactDetection.csv");
                string overlapCsvContent = null;
                lock (WorkerSharedLocks.CsvWrite)
                {
                    if (File.Exists(overlapCsvPath))
                    {
                        overlapCsvContent = File.ReadAllText(overlapCsvPath);
                    }
                }

                if (overlapCsvContent != null)
                {
                    // The text is sent as Base64 of its UTF-8 bytes. For example, "ab" becomes
                    // bytes 0x61 0x62 and then "YWI=".
                    var overlapCsvBytes = Encoding.UTF8.GetBytes(overlapCsvContent);
                    var overlapCsvBase64 = Convert.ToBase64String(overlapCsvBytes);
                    _publisherTelemToPost.AdditionalProperties.Add("ConfigOverlapImpactDetectionFile", overlapCsvBase64);
                }

                try
                {
                    if (_compressedFilesDetected.Any())
                    {
                        var compressedFilesCsv = new StringBuilder();
                        compressedFilesCsv.AppendLine("File Source URL,Compression Type");
                        lock (_compressedFilesDetected)
                        {
                            foreach (var compressedFile in _compressedFilesDetected)
                            {
                                // A URL that contains a comma is wrapped in double quotes so it
                                // stays one CSV field. For example, a,b.zip with type gzip is
                                // written as "a,b.zip",gzip.
                                var sourceUrl = compressedFile.Item1.Contains(",") ? "\"" + compressedFile.Item1 + "\"" : compressedFile.Item1;
                                compressedFilesCsv.AppendLine(sourceUrl + "," + compressedFile.Item2);
                            }
                        }

                        _publisherTelemToPost.AdditionalProperties.Add("CompressedFilesDetected", compressedFilesCsv.ToString());
                        _logger?.LogDebug($"Reporting {_compressedFilesDetected.Count} compressed file(s) to telemetry");
                    }
                }
                catch (Exception ex)
                {
                    _logger?.LogException("while reporting compressed files to telemetry", ex);
                }

                // The method waits synchronously for the feature list. Each feature's name and
                // enabled state are copied into the payload.
                foreach (var feature in _featureManagerService.GetFeatureEnablement().GetAwaiter().GetResult())
                {
                    _publisherTelemToPost.SetFeatureEnablement(feature.Name, feature.IsEnabled);
                }

                try
                {
                    // Both services are optional. The null-conditional call skips one that is
                    // absent, and a failure in one does not stop the other.
                    _inboxTelemetryService?.ApplyTo(_publisherTelemToPost);
                }
                catch (Exception ex)
                {
                    _logger?.LogException("while adding inbox health to the usage payload", ex);
                }

                try
                {
                    _uiUsageTelemetryService?.ApplyTo(_publisherTelemToPost);
                }
                catch (Exception ex)
                {
                    _logger?.LogException("while adding UI usage telemetry to the usage payload", ex);
                }

                PublisherUsage snapshot = null;
                try
                {
                    // The serialize and deserialize round trip gives the events below their own
                    // copy of the payload. If it fails, snapshot stays null, which turns off the
                    // whole second phase.
                    snapshot = JsonConvert.DeserializeObject<PublisherUsage>(JsonConvert.SerializeObject(_publisherTelemToPost));
                }
                catch (Exception ex)
                {
                    _logger?.LogException("while snapshotting telemetry for the usage reports", ex);
                }

                try
                {
                    // The watermark is stored only when the send returns true and the mapper
                    // produced a value. A failed or false send leaves it in place, so the same
                    // history is included again on the next run.
                    var sent = await _usageService.SendUsageAsync(_publisherTelemToPost).ConfigureAwait(false);
                    if (sent && syncHistoryReportedThroughUtc.HasValue)
                    {
                        SetSyncHistoryReportedThroughUtc(syncHistoryReportedThroughUtc.Value);
                    }
                }
                catch (Exception ex)
                {
                    _logger?.LogException("while reporting usage information", ex);
                }

                try
                {
                    // The second phase needs both a snapshot and the enabled check to pass. The
                    // enabled check is skipped when there is no snapshot.
                    var usageEnabled = snapshot != null;
                    if (usageEnabled)
                    {
                        usageEnabled = await UsageTelemetryRegistration.IsUsageEnabledAsync(_featureManagerService).ConfigureAwait(false);
                    }

                    if (usageEnabled)
                    {
                        LogUsageTelemetryTarget();

                        try
                        {
                            // Each of the four events sits in its own try, so one failed event
                            // does not stop the others. publisher_uuid comes from
                            // UsageTelemetryPayload rather than from the snapshot.
                            var syncCompleteResult = await _usageClient.SendAsync(new
                            {
                                event_type = "sync_complete",
                                publisher_uuid = UsageTelemetryPayload.PublisherUuid,
                                version = snapshot.VersionReported,
                                published_applications = snapshot.PublishedApplications,
                                published_updates = snapshot.PublishedUpdates,
                                published_cves = snapshot.PublishedCves,
                                next_sync = snapshot.NextSync
                            }, CancellationMgr.CancellationToken).ConfigureAwait(false);
                            LogUsageReport("sync_complete", syncCompleteResult);
                        }
                        catch (Exception ex)
                        {
                            _logger?.LogException("while reporting velveren.usage.common sync_complete usage", ex);
                        }

                        try
                        {
                            object detailsPayload = UsageTelemetryPayload.BuildDetailsPayload(snapshot, snapshot.VersionReported);
                            var detailsResult = await _usageClient.SendAsync(detailsPayload, CancellationMgr.CancellationToken).ConfigureAwait(false);
                            LogUsageReport("usage_details", detailsResult);
                        }
                        catch (Exception ex)
                        {
                            _logger?.LogException("while reporting velveren.usage.common usage_details usage", ex);
                        }

                        try
                        {
                            // Unlike the other events, the configuration payload is built from the
                            // live Settings, not from the snapshot.
                            object configurationPayload = UsageTelemetryPayload.BuildConfigurationPayload(Settings, snapshot.VersionReported);
                            var configurationResult = await _usageClient.SendAsync(configurationPayload, CancellationMgr.CancellationToken).ConfigureAwait(false);
                            LogUsageReport("configuration", configurationResult);
                        }
                        catch (Exception ex)
                        {
                            _logger?.LogException("while reporting velveren.usage.common configuration usage", ex);
                        }

                        try
                        {
                            // The site list stays empty unless application publishing is enabled.
                            // When it is enabled, the list holds one entry for the configured
                            // site.
                            var configMgrSites = new List<UsageTelemetryPayload.ConfigMgrSiteTelemetry>();
                            if (ConfigMgrConnectionPolicy.IsApplicationPublishingEnabled(Settings))
                            {
                                int? supCertificateManagement = null;
                                try
                                {
                                    // If this lookup fails, the value stays null and only a debug
                                    // line is written, so the site record is still sent.
                                    supCertificateManagement = _configMgrService.GetSupCertManagementValue();
                                }
                                catch (Exception ex)
                                {
                                    _logger?.LogDebug("Could not resolve SUP certificate management value for usage: " + ex.Message);
                                }

                                // The usage entry is matched by comparing SupportId with the
                                // encrypted site ID. With no match, both device counts are null.
                                var configMgrUsage = snapshot.ConfigMgrUsageData?.FirstOrDefault(c => c.SupportId == Settings.SmsSiteIdEncrypted);
                                configMgrSites.Add(new UsageTelemetryPayload.ConfigMgrSiteTelemetry
                                {
                                    SiteId = Settings.SmsSiteIdEncrypted,
                                    SccmBuild = sccmBuild,
                                    SccmConsoleBuild = sccmConsoleBuild,
                                    ApplicationsEnabled = Settings.EnableSccmApplications,
                                    ProductsEnabledSccm = Settings.InstallableApplications?.Count ?? 0,
                                    SupCertificateManagement = supCertificateManagement,
                                    ConfigMgrDeviceCountActive = configMgrUsage?.ConfigMgrDeviceCountActive,
                                    ConfigMgrDeviceCountRaw = configMgrUsage?.ConfigMgrDeviceCountRaw
                                });
                            }

                            // If the collector never invoked the callback, the marker is still
                            // 0.0.0.0. Both the WSUS version and the database type are then sent
                            // as null.
                            var hasWsus = !string.Equals(currentWsusVersion, "0.0.0.0", StringComparison.Ordinal);
                            var wsusVersion = hasWsus ? currentWsusVersion : null;
                            var wsusDatabaseType = hasWsus ? snapshot.WsusDatabaseType.ToString() : null;

                            int? intuneDeviceCountActive = null;
                            int? intuneDeviceCountRaw = null;
                            var intuneUsage = snapshot.IntuneUsageData;
                            // Null per-tenant counts are summed as 0. For example, active counts
                            // of 10 and null give a total of 10. With no entries, the totals stay
                            // null rather than becoming 0.
                            if (intuneUsage != null && intuneUsage.Count > 0)
                            {
                                intuneDeviceCountActive = intuneUsage.Sum(t => t.IntuneDeviceCountActive.GetValueOrDefault());
                                intuneDeviceCountRaw = intuneUsage.Sum(t => t.IntuneDeviceCountRaw.GetValueOrDefault());
                            }

                            // The per-tenant list is null when the snapshot has no usage data.
                            // Otherwise it keeps each tenant's own nullable counts.
                            object environmentPayload = UsageTelemetryPayload.BuildEnvironmentPayload(Settings, snapshot.VersionReported, wsusVersion, wsusDatabaseType,
                                configMgrSites, intuneDeviceCountActive, intuneDeviceCountRaw,
                                intuneUsage?.Select(t => new UsageTelemetryPayload.IntuneTenantDeviceCount
                                {
                                    TenantId = t.TenantID,
                                    TenantFriendlyName = t.TenantFriendlyName,
                                    DeviceCountActive = t.IntuneDeviceCountActive,
                                    DeviceCountRaw = t.IntuneDeviceCountRaw
                                }));
                            var environmentResult = await _usageClient.SendAsync(environmentPayload, CancellationMgr.CancellationToken).ConfigureAwait(false);
                            LogUsageReport("environment", environmentResult);
                        }
                        catch (Exception ex)
                        {
                            _logger?.LogException("while reporting velveren.usage.common environment usage", ex);
                        }
                    }
                    else
                    {
                        // The message lists the reasons that lead to this branch: the feature
                        // check failed, or the snapshot failed.
                        _logger?.LogDebug("velveren.usage.common usage reporting skipped: the 'usage_telem' license feature is disabled, AllowLimitedTelemetry is set, or the telemetry snapshot failed.");
                    }
                }
                catch (Exception ex)
                {
                    _logger?.LogException("while reporting velveren.usage.common usage", ex);
                }
            }
            catch (Exception ex)
            {
                // This catches anything not handled by the inner blocks, including failures in the
                // unguarded steps. It logs a fixed resource message.
                _logger?.LogException(My.Resources.Resources.Err_Reporting, ex);
            }
        }
    }
}
