/*
 * Handles the bookkeeping around a synchronization run for the Worker background service. Intune
 * synchronization results are folded into the shared Settings and telemetry, and package lists are
 * narrowed to the run's scope and to publish-now flags. A SyncResult is built from the run summary
 * and the notifier's notifications and then persisted. Start and end entries are written to the
 * Event Log and the audit trail. Settings is shared state: tenant ids are changed in memory, then
 * saved once under the settings write lock. RecordSyncStart and RecordSyncEnd bracket a run, and
 * the end record reads its counts from the same notifier used for reporting.
 */
using Microsoft.Extensions.Hosting;
using Microsoft.Extensions.Logging;
using Newtonsoft.Json;
using AlroRex.Audit;
using AlroRex.Events;
using AlroRex.Factories;
using AlroRex.Factories.Interfaces;
using AlroRex.Net;
using AlroRex.Notifications;
using AlroRex.Reporting;
using AlroRex.Repositories.Interfaces;
using AlroRex.Services.Interfaces;
using AlroRex.Settings;
using TallaLin.Implementations;
using TallaLin.Interfaces;
using static PelbeFen.Enums;
using CylaTra;
using TordeNia;
using TordeNia.Intune;
using TordeNia.Telemetry;
using NorviNor.Publishing;
using NorviNor.Services;
using velveren.Logger;
using velveren.Logger.Extensions;
using Quartz.Impl;
using System;
using System.Collections.Generic;
using System.Diagnostics;
using System.Linq;
using System.Runtime.CompilerServices;

namespace NorviNor
{
    public partial class Worker : BackgroundService
    {
        /// <summary>
        /// Walks every result: it merges web downloads, records per-tenant errors and the last sync
        /// time on the publisher telemetry, copies a newly detected Azure tenant id onto the
        /// matching Intune tenant, and updates publisher product selections. isCloudConnected is
        /// called again for each result, so connectivity is rechecked inside the loop.
        /// </summary>
        internal void ProcessIntuneSynchronizationResults(IEnumerable<SynchronizationResult> results, Func<bool> isCloudConnected)
        {
            // Accumulates across all results, so any number of tenant id changes leads to a single
            // settings save after the loop.
            bool entraTenantIdChanged = false;
            foreach (var result in results)
            {
                WebDomainList.AddUniqueItemRange(result.WebDownloads);

                // A null or empty message makes no telemetry call for that tenant.
                if (!string.IsNullOrEmpty(result.LastIntuneAppsErrorMessage))
                {
                    _publisherTelemToPost.SetTenantErrorIntuneApps(result.TenantId, result.LastIntuneAppsErrorMessage);
                }
                if (!string.IsNullOrEmpty(result.LastIntuneUpdatesErrorMessage))
                {
                    _publisherTelemToPost.SetTenantErrorIntuneUpdates(result.TenantId, result.LastIntuneUpdatesErrorMessage);
                }

                // Only update if a new, non-empty GUID was detected
                if (result.AzureTenantId != Guid.Empty)
                {
                    // Matches on the tenant's Id. When no tenant matches, nothing is updated. When
                    // several share the id, only the first is changed.
                    var tenantToUpdate = Settings.IntuneTenants.FirstOrDefault(t => t.Id == result.TenantId);
                    // A detected id equal to the stored one changes nothing, so it cannot trigger
                    // a save.
                    if (tenantToUpdate != null && tenantToUpdate.EntraTenantId != result.AzureTenantId)
                    {
                        tenantToUpdate.EntraTenantId = result.AzureTenantId;
                        entraTenantIdChanged = true;

                        // Optional: Log the successful update for auditing
                        _logger?.LogInformation($"Updated EntraTenantId for tenant {tenantToUpdate.AuthenticationSettings.FriendlyName} to {result.AzureTenantId}");
                    }
                }

                if (isCloudConnected())
                {
                    TrySetPublisherProductSelections(result);
                }

                // The last sync time is recorded for every result, including ones that reported
                // errors.
                _publisherTelemToPost.SetTenantLastSync(result.TenantId, result.LastSync);
            }

            if (entraTenantIdChanged)
            {
                try
                {
                    // The write lock is held only for the save itself.
                    using (_settingsLockSlimProvider.EnterWriteLock(nameof(ProcessIntuneSynchronizationResults)))
                    {
                        _coreSettingsService.SaveCoreSettings(Settings);
                    }
                }
                catch (Exception ex)
                {
                    // A failed save is logged and swallowed. The new tenant ids stay in the
                    // in-memory Settings, but they are not persisted by this call.
                    _logger?.LogException("while saving settings after updating Entra Tenant IDs", ex);
                }
            }
        }

        /// <summary>
        /// The ref overload replaces the caller's variable with a new list and leaves the list
        /// object the caller passed in unchanged.
        /// </summary>
        private void ApplyScopeToPackages(ref List<Package> packages, SyncScope scope, SyncRunSummary summary, PublishingTarget target, PublishTargets targetFlags = PublishTargets.None)
        {
            // The cast to IEnumerable selects the list-returning overload rather than recursing
            // into one of the List overloads.
            packages = ApplyScopeToPackages((IEnumerable<Package>)packages, scope, summary, target, targetFlags);
        }

        /// <summary>
        /// Rewrites the given list in place, so every holder of this same List reference sees the
        /// scoped result.
        /// </summary>
        private void ApplyScopeToPackages(List<Package> packages, SyncScope scope, SyncRunSummary summary, PublishingTarget target, PublishTargets targetFlags = PublishTargets.None)
        {
            var scopedPackages = ApplyScopeToPackages((IEnumerable<Package>)packages, scope, summary, target, targetFlags);

            // Clearing is possible only because the filtered result was built from a copy taken
            // before this point. Filtering the source list lazily would be emptied by this Clear.
            packages.Clear();
            packages.AddRange(scopedPackages);
        }

        private List<Package> ApplyScopeToPackages(IEnumerable<Package> packages, SyncScope scope, SyncRunSummary summary, PublishingTarget target, PublishTargets targetFlags = PublishTargets.None)
        {
            // A null input becomes an empty list and null entries are dropped. This count is what
            // is recorded as the candidate total.
            List<Package> discoveredPackages = packages?.Where(package => package != null).ToList() ?? new List<Package>();
            // With no flags given, permission is checked for the single target. When flags are
            // given, only the flags decide permission, but target is still used below for the
            // affected-only filter and for recording.
            var targetAllowed = targetFlags == PublishTargets.None
                ? SyncRunScopePolicy.ShouldProcessTarget(scope, target)
                : SyncRunScopePolicy.ShouldProcessTargets(scope, targetFlags);
            // A disallowed target yields an empty list. Otherwise filtering uses
            // _currentRunPriorityOptions, which must already be set for the current run.
            var scopedPackages = targetAllowed
                ? SyncScopePackageFilter.Instance.Filter(discoveredPackages, scope, _currentRunPriorityOptions, _logger)
                : new List<Package>();

            // A run with no specific target that does not need full-scope maintenance keeps only
            // packages that IsAffected accepts.
            if (target == PublishingTarget.None && !SyncRunScopePolicy.ShouldRunFullScopeMaintenance(scope))
            {
                scopedPackages = scopedPackages.Where(IntuneSynchronizationService.IsAffected).ToList();
            }

            // For example, 10 non-null packages of which 3 survive the scope are recorded as
            // (target, 10, 3). A null summary records nothing.
            summary?.RecordCandidatePackages(target, discoveredPackages.Count, scopedPackages.Count);

            return scopedPackages;
        }

        /// <summary>
        /// Blocks synchronously on the asynchronous feature lookup.
        /// </summary>
        private bool IsMultiScheduleEnabledForRun()
        {
            try
            {
                // Comparing with true turns a missing feature service (a null result) into false.
                return _featureManagerService?.GetFeatureEnablement(FeatureFlags.MultiSchedule).GetAwaiter().GetResult() == true;
            }
            catch (Exception ex)
            {
                _logger?.LogDebug($"Unable to evaluate MultiSchedule feature flag for this sync run: {ex.Message}");
                // Any failure during evaluation disables MultiSchedule for this run rather than
                // aborting it.
                return false;
            }
        }

        /// <summary>
        /// Returns null when building or writing fails, so callers must handle a null result. With
        /// no repository, the result is built and returned but not stored.
        /// </summary>
        private SyncResult PersistSyncResult(DateTime startUtc, DateTime endUtc, string trigger, SyncScope scope, SyncRunSummary summary, Notificator notifier, bool isSyncFailed)
        {
            try
            {
                var syncResult = BuildSyncResult(startUtc, endUtc, trigger, scope, summary, notifier, isSyncFailed);
                _syncResultRepository?.Write(syncResult);
                return syncResult;
            }
            catch (Exception ex)
            {
                _logger?.LogWarning($"Failed to persist the sync result for reporting: {ex.Message}");
                return null;
            }
        }

        private SyncResult BuildSyncResult(DateTime startUtc, DateTime endUtc, string trigger, SyncScope scope, SyncRunSummary summary, Notificator notifier, bool isSyncFailed)
        {
            // A null scope falls back to the full scope, and a null summary to an empty one with
            // no triggering schedules, so the record can always be built.
            scope = scope ?? SyncScope.Full;
            summary = summary ?? new SyncRunSummary(scope, Array.Empty<Guid>());

            // Only notifications with a Failed status count here. A null notifier gives an empty
            // list.
            var failedNotifications = notifier?.GetItems()
                .Where(notification => notification.Status == PublishingResult.Failed)
                .ToList()
                ?? new List<Notification>();

            // Succeeded requires both that the run was not flagged as failed and that no
            // notification failed. The notifier's items are read twice, once for failures and once
            // for Items.
            return new SyncResult
            {
                StartUtc = startUtc.ToUniversalTime(),
                EndUtc = endUtc.ToUniversalTime(),
                TriggerType = GetSyncResultTrigger(trigger),
                TriggeringSchedules = GetTriggeredSchedules(summary.TriggerScheduleIds),
                Scope = BuildScopeSummary(scope),
                Targets = summary.Targets.Values.Select(target => new SyncResultTargetSummary
                {
                    Target = target.Target.ToString(),
                    CandidatePackages = target.CandidatePackages,
                    ProcessedPackages = target.ProcessedPackages,
                    Published = target.Published,
                    Updated = target.Updated,
                    Failed = target.Failed,
                    FilteredPackages = target.FilteredPackages,
                    SkippedPackages = target.SkippedPackages
                }).ToList(),
                Succeeded = !isSyncFailed && failedNotifications.Count == 0,
                ErrorMessage = BuildSyncResultErrorMessage(failedNotifications),
                PublishedItemNames = GetPublishedItemNames(notifier),
                Items = SyncResultItemBuilder.Build(notifier?.GetItems())
            };
        }

        /// <summary>
        /// Maps trigger text to a report label. For example, "scheduled" becomes "Scheduled", and
        /// "Manual (selective …" becomes "Publish Now". Null or any other text becomes "Manual".
        /// </summary>
        private static string GetSyncResultTrigger(string trigger)
        {
            if (string.Equals(trigger, "Scheduled", StringComparison.OrdinalIgnoreCase))
            {
                return "Scheduled";
            }

            return trigger != null && trigger.StartsWith("Manual (selective", StringComparison.OrdinalIgnoreCase)
                ? "Publish Now"
                : "Manual";
        }

        private List<SyncResultSchedule> GetTriggeredSchedules(IEnumerable<Guid> scheduleIds)
        {
            // No ids means no schedule lookup is needed, and an empty list is returned.
            var ids = scheduleIds?.ToList() ?? new List<Guid>();
            if (ids.Count == 0)
            {
                return new List<SyncResultSchedule>();
            }

            // Grouping by Id before building the dictionary keeps the first schedule for a
            // duplicated id instead of throwing on a duplicate key.
            var schedulesById = (Settings?.SyncSchedules ?? new List<SyncScheduleEntry>())
                .GroupBy(schedule => schedule.Id)
                .ToDictionary(group => group.Key, group => group.First());

            // Keeps the order of the requested ids, including any repeats.
            return ids.Select(id =>
            {
                schedulesById.TryGetValue(id, out var schedule);
                // An id with no matching schedule, or a schedule with a blank name, is reported
                // using the id's own text as its name.
                return new SyncResultSchedule
                {
                    Id = id,
                    Name = string.IsNullOrWhiteSpace(schedule?.Name) ? id.ToString() : schedule.Name
                };
            }).ToList();
        }

        /// <summary>
        /// Expects a non-null scope. BuildSyncResult substitutes the full scope before calling it.
        /// </summary>
        private static SyncResultScopeSummary BuildScopeSummary(SyncScope scope)
        {
            return new SyncResultScopeSummary
            {
                Targets = scope.Targets.ToString(),
                Sources = scope.Sources.ToString(),
                Tenants = scope.IntuneTenantIds == null || scope.IntuneTenantIds.Count == 0
                    ? "All"
                    : string.Join(", ", scope.IntuneTenantIds),
                PriorityOnly = scope.PriorityOnly
            };
        }

        /// <summary>
        /// Joins at most five distinct non-blank error messages with "; ". With no failures, the
        /// result is an empty string.
        /// </summary>
        private static string BuildSyncResultErrorMessage(IEnumerable<Notification> failedNotifications)
        {
            return string.Join("; ", (failedNotifications ?? Enumerable.Empty<Notification>())
                .Select(notification => notification.ErrorMessage)
                .Where(message => !string.IsNullOrWhiteSpace(message))
                .Distinct()
                .Take(5));
        }

        /// <summary>
        /// Sums the notifier's count for each task kind with the given result. A kind passed twice
        /// is counted twice. A null notifier or null kinds gives 0.
        /// </summary>
        private static int CountNotifications(Notificator notifier, PublishingResult result, params TaskKind[] taskKinds)
        {
            if (notifier == null || taskKinds == null)
            {
                return 0;
            }

            return taskKinds.Sum(taskKind => notifier.Count(taskKind, result));
        }

        /// <summary>
        /// For each processed package, collects publish-now flags from the candidate sets whose
        /// product id, tenant and config match the package, and appends them to destination without
        /// duplicates.
        /// </summary>
        private static void AddProcessedPublishNowFlags(List<ProductFlags> destination, IEnumerable<Package> processedPackages, Guid? tenantId, params List<ProductFlags>[] candidateFlagSets)
        {
            if (destination == null || processedPackages == null || candidateFlagSets == null)
            {
                return;
            }

            foreach (var package in processedPackages)
            {
                var productId = package?.MatchingSearchPattern?.ProductId;
                // Packages without a product id cannot match any flag and are skipped.
                if (!productId.HasValue)
                {
                    continue;
                }

                var configId = package.MatchingSearchPattern.ConfigId;
                foreach (var flag in candidateFlagSets
                    .Where(flagSet => flagSet != null)
                    .SelectMany(flagSet => flagSet)
                    .Where(flag => flag != null && flag.PublishNow))
                {
                    // Under C# nullable equality, a null tenantId matches only flags with no
                    // tenant, and a null config id matches only flags with no config.
                    if (((ProductFlagBase)flag).ObjectId != productId || ((ProductFlagBase)flag).TenantId != tenantId || !Nullable.Equals(((ProductFlagBase)flag).ConfigId, configId))
                    {
                        continue;
                    }

                    // Duplicates are detected against everything in destination, including flags
                    // it held before this call.
                    if (!destination.Any(existing => IsSameProductFlag(existing, flag)))
                    {
                        destination.Add(flag);
                    }
                }
            }
        }

        /// <summary>
        /// Two flags count as the same when object id, package source, product type, tenant and
        /// config id all match. Other fields such as PublishNow are ignored.
        /// </summary>
        private static bool IsSameProductFlag(TordeNia.ProductFlags left, TordeNia.ProductFlags right)
        {
            return ((ProductFlagBase)left).ObjectId == ((ProductFlagBase)right).ObjectId
                && ((ProductFlagBase)left).PackageSource == ((ProductFlagBase)right).PackageSource
                && ((ProductFlagBase)left).ProductType == ((ProductFlagBase)right).ProductType
                && ((ProductFlagBase)left).TenantId == ((ProductFlagBase)right).TenantId
                && Nullable.Equals(((ProductFlagBase)left).ConfigId, ((ProductFlagBase)right).ConfigId);
        }

        /// <summary>
        /// WinGet packages are checked against the WinGet flags and all other sources against the
        /// customer flags. Only the product id is compared, not tenant or config. The list is
        /// rewritten in place.
        /// </summary>
        private static void FilterToFlaggedProducts(List<Package> packages, List<ProductFlags> customerFlagged, List<ProductFlags> winGetFlagged)
        {
            var flagged = packages.Where(package => IsFlaggedForPublishNow(package, package.Source == PackageSource.WinGet
                ? winGetFlagged
                : customerFlagged)).ToList();

            packages.Clear();
            packages.AddRange(flagged);
        }

        /// <summary>Narrows a selective run's packages to the products flagged publish-now for these product types (and tenant, when given).</summary>
        private void NarrowToPublishNowProducts(List<Package> packages, Guid? tenantId, params ProductType[] productTypes)
        {
            // A null tenantId accepts publish-now flags from every tenant for the given product
            // types.
            var flagged = _coreSettingsService.GetAllProductsFlags()
                .Where(flag => flag.PublishNow && productTypes.Contains(flag.ProductType) && (tenantId == null || flag.TenantId == tenantId))
                .ToList();
            // Splits the flags by source so FilterToFlaggedProducts can check each package only
            // against flags of its own kind.
            FilterToFlaggedProducts(packages, flagged.Where(flag => flag.PackageSource != PackageSource.WinGet).ToList(), flagged.Where(flag => flag.PackageSource == PackageSource.WinGet).ToList());
        }

        /// <summary>
        /// A package without a product id, or a null flag list, is never treated as flagged.
        /// </summary>
        private static bool IsFlaggedForPublishNow(Package package, List<ProductFlags> flaggedProducts)
        {
            var productId = package.MatchingSearchPattern?.ProductId;
            return productId.HasValue
                && flaggedProducts != null
                && flaggedProducts.Any(flag => ((ProductFlagBase)flag).ObjectId.HasValue
                    && ((ProductFlagBase)flag).ObjectId.Value == productId.Value);
        }

        /// <summary>
        /// Only logs the prerequisite status. It cancels nothing itself, and any exception from the
        /// check is logged and swallowed so startup continues.
        /// </summary>
        private void LogWsusAdministrationToolsPrerequisite()
        {
            try
            {
                var status = _wsusAdministrationToolsChecker.Check();
                // A missing installation is the blocking case and is logged as an error with the
                // checker's summary.
                if (!status.IsInstalled)
                {
                    _logger?.LogError($"Synchronization will be cancelled until this is resolved. {AlroRex.Services.WsusAdministrationToolsChecker.CreateBlockingFailureLogSummary(status)}");
                    return;
                }

                // Missing schema files are non-blocking and are logged only at debug level.
                if (status.HasWarnings)
                {
                    _logger?.LogDebug($"WSUS administration tools prerequisite check passed at service startup with {status.MissingWarningFiles.Count} non-blocking schema file(s) missing.");
                    return;
                }

                _logger?.LogDebug("WSUS administration tools prerequisite check passed at service startup.");
            }
            catch (Exception ex)
            {
                _logger?.LogException("while checking the WSUS administration tools prerequisite at service startup", ex);
            }
        }

        /// <summary>
        /// Uses a dedicated notifier for this one notification and disposes it only after the
        /// reports have been generated from it.
        /// </summary>
        private void ReportWsusAdministrationToolsFailure(string errorMessage)
        {
            using (var notifier = new Notificator(Settings, new Uploader(_proxyFactory.CreateInstance()), _loggerFactory))
            {
                AddWsusAdministrationToolsNotification(notifier, errorMessage, "WSUS Administration Tools Prerequisite Failed", PublishingResult.Failed);
                GenerateReports(notifier, false, null);
            }
        }

        private void AddWsusAdministrationToolsNotification(Notificator notifier, string message, string title, PublishingResult result)
        {
            // The notification is always added. The webhook alert below is sent only when webhook
            // notifications are enabled in Settings.
            notifier.Add(new Notification(TaskKind.EnvironmentWarning, title, result, Causes.Other, message));

            if (Settings.WebhookNotifications)
            {
                notifier.SendAlert(title, message, result);
            }
        }

        /// <summary>
        /// Records the start of a synchronization run in the Windows Event Log and in the audit trail.
        /// </summary>
        private void RecordSyncStart(string actor, string trigger, string correlationId)
        {
            // The Event Log entry is written before the audit record, and both use the
            // start-of-sync event id.
            WriteEventLog("Start of synchronization", EventLogEntryType.Information, VelverenEventIds.StartOfSync);
            RecordAudit(new AuditRecord(
                action: "Synchronization started",
                actor: actor,
                eventId: VelverenEventIds.StartOfSync,
                outcome: AuditOutcome.Information,
                targetType: "Sync",
                targetId: null,
                correlationId: correlationId,
                details: "Trigger=" + trigger));
        }

        /// <summary>
        /// Records the end of a synchronization run in the Windows Event Log and in the audit trail,
        /// together with the published and changed item counts.
        /// </summary>
        private void RecordSyncEnd(string actor, string trigger, string correlationId, bool isSyncFailed, Notificator notifier, TimeSpan elapsed)
        {
            // Counts default to zero, so a failure while collecting them still lets the end of the
            // run be recorded. Counts read before the failure are kept.
            var publishedApps = 0;
            var publishedUpdates = 0;
            var publishedCves = 0;
            var intuneApps = 0;
            var intuneUpdates = 0;
            try
            {
                publishedApps = notifier?.GetPublishedAppCount() ?? 0;
                publishedUpdates = notifier?.GetPublishedUpdateCount() ?? 0;
                publishedCves = notifier?.GetPublishedCveCount() ?? 0;
                intuneApps = notifier?.GetSuccessfullyChangedIntuneAppNotifications()?.Count ?? 0;
                intuneUpdates = notifier?.GetSuccessfullyChangedIntuneUpdateNotifications()?.Count ?? 0;
            }
            catch (Exception ex)
            {
                _logger?.LogException("while collecting sync counts for the audit record", ex);
            }

            // The Intune Event Log entry is written whatever the counts turned out to be.
            WriteIntuneSyncEventLog(notifier);

            // A separate Intune audit record is written only when something actually changed.
            if (intuneApps > 0)
            {
                RecordAudit(new AuditRecord(
                    action: "Intune applications changed",
                    actor: actor,
                    eventId: VelverenEventIds.SuccessfullyChangedIntuneApp,
                    outcome: AuditOutcome.Information,
                    targetType: "IntuneApp",
                    targetId: null,
                    correlationId: correlationId,
                    details: $"{intuneApps} Intune application(s) changed."));
            }
            if (intuneUpdates > 0)
            {
                RecordAudit(new AuditRecord(
                    action: "Intune updates changed",
                    actor: actor,
                    eventId: VelverenEventIds.SuccessfullyChangedIntuneUpdate,
                    outcome: AuditOutcome.Information,
                    targetType: "IntuneUpdate",
                    targetId: null,
                    correlationId: correlationId,
                    details: $"{intuneUpdates} Intune update(s) changed."));
            }

            (string message, EventLogEntryType logType, EventId eventId) = BuildSyncEndEventLogEntry(isSyncFailed, elapsed, publishedApps, publishedUpdates, publishedCves, intuneApps, intuneUpdates);
            // The end-of-sync Event Log entry comes before the final audit record. A failed run is
            // logged as an Error entry.
            WriteEventLog(message, logType, eventId);

            // The audit outcome mirrors isSyncFailed. The details include the trigger and the same
            // counts used in the Event Log message.
            RecordAudit(new AuditRecord(
                action: "Synchronization ended",
                actor: actor,
                eventId: VelverenEventIds.EndOfSync,
                outcome: isSyncFailed ? AuditOutcome.Error : AuditOutcome.Information,
                targetType: "Sync",
                targetId: null,
                correlationId: correlationId,
                details: BuildSyncEndAuditDetails(trigger, isSyncFailed, elapsed, publishedApps, publishedUpdates, publishedCves, intuneApps, intuneUpdates)));
        }

        /// <summary>
        /// Builds the Event Log line for the end of a synchronization run — message text, entry
        /// type, and event ID.
        /// </summary>
        public static (string Message, EventLogEntryType LogType, EventId EventId) BuildSyncEndEventLogEntry(bool isSyncFailed, TimeSpan elapsed, int publishedApps, int publishedUpdates, int publishedCves, int intuneApps, int intuneUpdates)
        {
            // Uses the same metric formatter as the audit details, with ": " and readable labels
            // instead of "=" and compact keys, so both entries carry the same figures.
            var message = "End of synchronization. " + FormatSyncEndMetrics(elapsed, publishedApps, publishedUpdates, publishedCves, intuneApps, intuneUpdates,
                ": ", "Duration", "Published apps", "Published updates", "Published CVEs", "Intune apps changed", "Intune updates changed");
            return (message,
                isSyncFailed ? EventLogEntryType.Error : EventLogEntryType.Information,
                VelverenEventIds.EndOfSync);
        }

        /// <summary>
        /// Builds the audit-log line for the end of a synchronization run as key=value pairs.
        /// </summary>
        public static string BuildSyncEndAuditDetails(string trigger, bool isSyncFailed, TimeSpan elapsed, int publishedApps, int publishedUpdates, int publishedCves, int intuneApps, int intuneUpdates)
        {
            // Starts with, for example, "Trigger=Scheduled; Outcome=Failed; " followed by the
            // metric pairs. A null trigger leaves nothing after "Trigger=".
            return "Trigger=" + trigger
                + "; Outcome=" + (isSyncFailed ? "Failed" : "Succeeded") + "; "
                + FormatSyncEndMetrics(elapsed, publishedApps, publishedUpdates, publishedCves, intuneApps, intuneUpdates,
                    "=", "Duration", "PublishedApps", "PublishedUpdates", "PublishedCves", "IntuneAppsChanged", "IntuneUpdatesChanged");
        }
    }
}
