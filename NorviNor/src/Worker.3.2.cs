/*
 * Runs the worker's scheduling loop and its shutdown sequence. WaitForNextRun polls in
 * SLEEP_TIME_SLICE steps until a run is requested, the next sync date is due, or the loop is
 * cancelled. While it waits it also applies settings reloads and throttled self-upgrade checks. It
 * then starts either parallel runs or a single run. Any error in a pass sets
 * _syncLoopErrorOccurred, which makes the loop pause for a cancellable 30 seconds before the next
 * pass. StopScanAndUpdateRun cancels the loop, passes shutdown on to child runs and waits for
 * them, then disposes both cancellation managers.
 */
using Microsoft.Extensions.Hosting;
using Newtonsoft.Json;
using AlroRex;
using AlroRex.Compliance.Interfaces;
using AlroRex.Events;
using AlroRex.CveLookup;
using AlroRex.InventoryClassification;
using AlroRex.InventoryClassification.Interfaces;
using AlroRex.Inventory;
using AlroRex.Inventory.Interfaces;
using AlroRex.MDMService;
using AlroRex.Net;
using AlroRex.Services;
using TallaLin.Interfaces;
using PelbeFen;
using TordeNia;
using NorviNor.Cve;
using NorviNor.Health;
using NorviNor.My.Resources;
using NorviNor.Publishing;
using velveren.Logger;
using velveren.Logger.Extensions;
using velveren.Logger.Models;
using Quartz;
using System;
using System.Diagnostics;
using System.Diagnostics.CodeAnalysis;
using System.Linq;
using System.Net.NetworkInformation;
using TordeNia.Licensing;
using System.Security.Cryptography.X509Certificates;
using System.Threading;
using System.Threading.Tasks;

namespace NorviNor
{
    public partial class Worker : BackgroundService
    {
        /// <summary>
        /// Returns only once the loop token is cancelled, because every other exception is caught
        /// inside the outer loop.
        /// </summary>
        [SuppressMessage("Style", "IDE1006:Naming Styles", Justification = "<Pending>")]
        private async Task WaitForNextRun()
        {
            // Each pass waits for a trigger, runs one sync cycle and then checks the token again.
            while (!_loopCancellationMgr.IsCancellationRequested)
            {
                try
                {
                    // Thread.Sleep blocks the thread, so cancellation and RunNow are only noticed
                    // at the end of a slice.
                    while (!RunNow
                           && !IsTimeToRun(_nextSyncDate, _logger)
                           && !_loopCancellationMgr.IsCancellationRequested)
                    {
                        Thread.Sleep(SLEEP_TIME_SLICE);
                        // Settings change requested: re-read the settings, the schedule and the license.
                        if (ReloadSettings)
                        {
                            _logger?.LogDebug("WaitForNextRun: settings reload requested — reloading.");
                            try
                            {
                                // Kept only for the before-and-after line in the debug log.
                                var prevNextSyncDate = _nextSyncDate;
                                Settings = _coreSettingsService.GetCoreSettings();
                                // Uses the first schedule due after now and falls back to
                                // GetNextSyncDate; a null result means the schedule is set to
                                // never run.
                                _nextSyncDate = _syncScheduleService.GetNextDueSchedule(DateTime.Now)?.NextSyncDate
                                                ?? _syncScheduleService.GetNextSyncDate();
                                _logger?.LogDebug($"WaitForNextRun: reloaded schedule ScheduleMethod={Settings.ScheduleMethod}, ScheduleTime={Settings.ScheduleTime:HH:mm}, ScheduleDay={Settings.ScheduleDay}, HourlyInterval={Settings.HourlyInterval}. NextSync {(prevNextSyncDate?.ToString("s") ?? "<none>")} -> {(_nextSyncDate?.ToString("s") ?? "<none>")}.");
                                // Rebuilt with a proxy created after the reload, so uploads use
                                // the new settings.
                                Uploader = new Uploader(_proxyFactory.CreateInstance());
                                _logger?.LogDebug("WaitForNextRun: refreshing license after settings reload.");
                                CustomerLicense = await _licenseService.ForceRefreshLicense().ConfigureAwait(false);
                                _logger?.LogDebug($"WaitForNextRun: license refreshed after settings reload. Level={CustomerLicense.SubscriptionLevel}");
                                // Cleared only after every step above has succeeded; a failed step
                                // still clears it in the catch below.
                                ReloadSettings = false;
                                LogScheduleConflicts();
                                if (_nextSyncDate != null)
                                {
                                    // For randomized monthly schedules, show the original scheduled time when available
                                    DateTime? originalTime = null;
                                    // Only monthly schedules look up an original date; for any
                                    // other method originalTime stays null and the bracketed
                                    // suffix is left out.
                                    if (Settings.ScheduleMethod == PelbeFen.Enums.SyncScheduleType.Monthly)
                                    {
                                        originalTime = _syncScheduleService.GetOriginalScheduleDate();
                                    }
                                    
                                    _logger?.LogInformation($"{Resources.Info_NextScheduledRun}{_nextSyncDate.Value}{(originalTime.HasValue ? $" [Randomized from {originalTime.Value}]" : string.Empty)}");
                                }
                                else
                                {
                                    _logger?.LogInformation(Resources.Info_ScheduleSetToNever);
                                }
                            }
                            catch (OperationCanceledException)
                            {
                                // Rethrown so the outer handler can tell a shutdown apart from a
                                // reload failure.
                                throw;
                            }
                            catch (Exception ex)
                            {
                                _logger?.LogException("WaitForNextRun: error while reloading settings — settings reload will be retried on the next ReloadSettings signal", ex);
                                // Cleared even on failure, so a broken reload is not retried every
                                // slice; it waits for ReloadSettings to be set again.
                                ReloadSettings = false;
                            }
                        }
                        // Skip self-upgrade checks while an upgrade-driven restart is pending.
                        if (!IsAwaitingUpgradeRestart())
                        {
                            var idleTime = DateTime.Now;
                            // Throttled against LastSelfUpgradeCheck: with the last check at 09:00
                            // yesterday, TotalHours reaches 24 at 09:00 today and the check runs.
                            if (idleTime.Subtract(LastSelfUpgradeCheck).TotalHours >= 24)
                            {
                                // Preemptive license refresh before self-upgrade so the upgrade decision
                                // is based on the freshest license state available
                                CustomerLicense = _licenseService.ForceRefreshLicense().GetAwaiter().GetResult();
                                SelfUpgrade();
                            }

                            // Pending self-upgrade detection, at most every 10 minutes.
                            if (DateTime.Now.Subtract(LastPendingSelfUpgradeCheck).TotalMinutes >= 10)
                                CheckForPendingSelfUpgrade();
                        }
                    }

                    // The inner wait may have ended because of cancellation, so the loop exits
                    // here before any sync is started.
                    if (_loopCancellationMgr.IsCancellationRequested)
                        break;

                    // An upgrade restart is pending: don't run a sync this cycle.
                    if (IsAwaitingUpgradeRestart())
                    {
                        _logger?.LogDebug("WaitForNextRun: self-upgrade restart pending - deferring this sync trigger.");
                        // Sleeps one slice and starts the next pass instead of syncing, so while a
                        // restart is pending the loop keeps stepping here even if the run is due.
                        Thread.Sleep(SLEEP_TIME_SLICE);
                        continue;
                    }

                    // Parallel sync enabled: fan out the runs for the due schedules.
                    if (IsParallelSyncEnabled())
                    {
                        // Unlike the single-run path, this path does not call SelfUpgrade
                        // afterwards.
                        DispatchParallelRuns();
                    }
                    else
                    {
                        var request = BuildScheduledRunRequest();
                        _logger?.LogDebug($"WaitForNextRun: triggering RunOnce for request {request.RequestId} (RunNow={request.RunNow}, CatchUp={request.IsCatchUp}, Schedules={request.TriggerScheduleIds.Count}).");
                        // Runs synchronously on this thread, so the next wait only begins after
                        // the run returns.
                        RunOnce(request);
                        // Called after every single run, without the 24-hour throttle used while
                        // idle.
                        SelfUpgrade();
                    }
                }
                catch (OperationCanceledException ex)
                {
                    // Only a cancelled loop token ends the loop; other cancellations are treated
                    // as recoverable errors.
                    if (_loopCancellationMgr.IsCancellationRequested)
                    {
                        _logger?.LogDebug("WaitForNextRun: cancellation requested - exiting sync loop.");
                        break;
                    }

                    // Cancelled without a service shutdown request: log and let the loop retry.
                    _logger?.LogWarning($"WaitForNextRun: an operation was cancelled ({ex.GetType().Name}) but no service shutdown was requested. Syncing will continue in 30 seconds.");
                    _syncLoopErrorOccurred = true;
                }
                catch (Exception ex)
                {
                    // Built with the full exception text, which goes to the event log as well as
                    // to the logger.
                    var syncException = $"An unexpected error occurred in the sync wait loop. Syncing will resume in 30 seconds.{Environment.NewLine}{ex}";
                    _logger?.LogException("WaitForNextRun: unexpected error in the sync loop — will retry in 30 seconds", ex);
                    WriteEventLog(syncException, EventLogEntryType.Error, VelverenEventIds.SyncLoopError);
                    _syncLoopErrorOccurred = true;
                }
               
                if (_syncLoopErrorOccurred)
                {
                    // Reset before the delay so the next pass starts with a clean flag.
                    _syncLoopErrorOccurred = false;
                    try
                    {
                        // Uses the loop token, so a shutdown cuts the pause short; the exception
                        // this throws is swallowed, and the while condition then ends the loop.
                        await Task.Delay(TimeSpan.FromSeconds(30), _loopCancellationMgr.CancellationToken).ConfigureAwait(false);
                    }
                    catch (OperationCanceledException)
                    { }
                
                }
            }
        }

        /// <summary>
        /// The token limits only the wait for child runs; the other steps ignore it.
        /// </summary>
        [SuppressMessage("Style", "IDE1006:Naming Styles", Justification = "<Pending>")]
        private async Task StopScanAndUpdateRun(CancellationToken cancellationToken)
        {
            // Each step has its own catch, so a failure in one step does not skip the later ones.
            try
            {
                // Stop the sync loop.
                try
                {
                    // Cancelled first so WaitForNextRun stops starting new runs before the
                    // children are told to stop.
                    _loopCancellationMgr?.RequestCancellation();
                }
                catch
                {
                    // Ignore any errors
                }

                // Pass the shutdown signal on to any child runs.
                try
                {
                    // Signals child runs so that the wait below can finish within its timeout.
                    CascadeShutdownToChildren();
                }
                catch
                {
                    // Best-effort: a thrown error here would skip the wait below.
                }

                // Wait for child runs first, then dispose the cancellation managers.
                try
                {
                    // Children get up to ChildShutdownTimeout, or less if the host token fires,
                    // before the managers they may use are disposed.
                    await WaitForChildRunsAsync(ChildShutdownTimeout, cancellationToken).ConfigureAwait(false);
                }
                catch
                {
                    // Ignore any errors
                }

                try
                {
                    // Disposed only after the child wait, so no child run is left holding a
                    // disposed manager.
                    _cancellationMgr?.Dispose();
                }
                catch
                {
                    // Ignore any errors
                }

                try
                {
                    // The loop manager is disposed last, after both its cancellation and the child
                    // wait have used it.
                    _loopCancellationMgr?.Dispose();
                }
                catch
                {
                    // Ignore any errors
                }
            }
            catch (Exception ex)
            {
                var syncException = $"An unexpected error occurred. Syncing will resume in 30 seconds.{Environment.NewLine}{ex}";
                _logger?.LogException("StopScanAndUpdateRun: unexpected error during shutdown cleanup — this is non-fatal", ex);
                WriteEventLog(syncException, EventLogEntryType.Error, VelverenEventIds.StopRunExceptionFallback);
            }
        }
    }
}
