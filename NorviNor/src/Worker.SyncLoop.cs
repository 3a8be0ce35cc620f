/*
 * Drives the worker's polling loop: it waits until a sync is due, a run-now flag is set or
 * cancellation is requested, and while waiting it reloads settings and license on request, checks
 * periodically for self-upgrades and pumps a parallel queue. On waking it defers while an upgrade
 * restart is pending, or dispatches parallel runs, or runs each scheduled request in turn and then
 * tries a self-upgrade. Failures set a flag that pauses the loop for 30 seconds, and that pause
 * ends early on shutdown. StopAsync cancels the loop, cascades shutdown to children, waits for
 * them and only then disposes both cancellation managers. WorkerSharedLocks holds a process-wide
 * count of active runs that is never decremented below zero, plus three shared lock objects.
 */
using Microsoft.Extensions.Hosting;
using AlroRex.Events;
using AlroRex.Net;
using System;
using System.Diagnostics;
using static PelbeFen.Enums;
using System.Threading;
using System.Threading.Tasks;
using Environment = System.Environment;
using velveren.Logger;
using velveren.Logger.Extensions;
using NorviNor.Publishing;

namespace NorviNor
{
    public partial class Worker : BackgroundService
    {
        /// <summary>
        /// Values are numbered explicitly, so each member's numeric value stays the same even if
        /// members are reordered.
        /// </summary>
        private enum ContentSourceState
        {
            Renamed = 0,
            Previous = 1,
            Unknown = 2,
        }

        /// <summary>
        /// Each step has its own try with an empty catch, so a failure in one step never stops the
        /// later ones from running.
        /// </summary>
        public override async Task StopAsync(CancellationToken cancellationToken)
        {
            try
            {
                _loopCancellationMgr?.RequestCancellation();
            }
            catch { }

            try
            {
                CascadeShutdownToChildren();
            }
            catch { }

            try
            {
                // The wait is bounded by ChildShutdownTimeout and the host's token, so a hung
                // child cannot hold shutdown open indefinitely.
                await WaitForChildRunsAsync(ChildShutdownTimeout, cancellationToken).ConfigureAwait(false);
            }
            catch { }

            // Disposal comes last, only after the wait for children has returned, timed out or
            // thrown.
            try { _cancellationMgr?.Dispose(); } catch { }
            try { _loopCancellationMgr?.Dispose(); } catch { }
        }

        /// <summary>
        /// Each pass of the outer loop is one wait phase followed by one trigger phase, and the
        /// loop exits once the loop cancellation manager reports cancellation.
        /// </summary>
        internal async Task WaitForNextRun()
        {
            while (!_loopCancellationMgr.IsCancellationRequested)
            {
                try
                {
                    // Polls every SLEEP_TIME_SLICE until RunNow is set, IsTimeToRun reports
                    // _nextSyncDate as due, or cancellation is requested.
                    while (!RunNow && !IsTimeToRun(_nextSyncDate, _logger) && !_loopCancellationMgr.IsCancellationRequested)
                    {
                        Thread.Sleep(SLEEP_TIME_SLICE);
                        if (ReloadSettings == true)
                        {
                            _logger?.LogDebug("WaitForNextRun: settings reload requested — reloading.");
                            try
                            {
                                // The old date is kept only so the log can show the change from
                                // the previous schedule to the new one.
                                DateTime? previousSyncDate = _nextSyncDate;
                                Settings = _coreSettingsService.GetCoreSettings();
                                // Uses the next due schedule as of now, falling back to
                                // GetNextSyncDate when that yields null; a null result means no
                                // run is scheduled.
                                _nextSyncDate = _syncScheduleService.GetNextDueSchedule(DateTime.Now)?.NextSyncDate ?? _syncScheduleService.GetNextSyncDate();
                                string prevDateStr = previousSyncDate.HasValue ? previousSyncDate.Value.ToString("s") : "<none>";
                                string newDateStr  = _nextSyncDate.HasValue ? _nextSyncDate.Value.ToString("s") : "<none>";
                                _logger?.LogDebug(string.Format(
                                    "WaitForNextRun: reloaded schedule ScheduleMethod={0}, ScheduleTime={1:HH:mm}, ScheduleDay={2}, HourlyInterval={3}. NextSync {4} -> {5}.",
                                    Settings.ScheduleMethod, Settings.ScheduleTime, Settings.ScheduleDay, Settings.HourlyInterval,
                                    prevDateStr, newDateStr));
                                NotifyScheduleRecalculated();
                                Uploader = new Uploader(_proxyFactory.CreateInstance());
                                _logger?.LogDebug("WaitForNextRun: refreshing license after settings reload.");
                                TordeNia.Licensing.License refreshedLicense = await _licenseService.ForceRefreshLicense().ConfigureAwait(false);
                                CustomerLicense = refreshedLicense;
                                _logger?.LogDebug(string.Format("WaitForNextRun: license refreshed after settings reload. Level={0}", CustomerLicense.SubscriptionLevel));
                                // Cleared only after the whole reload has succeeded; the failure
                                // path also clears it, so a failed reload is not retried on every
                                // slice.
                                ReloadSettings = false;
                                LogScheduleConflicts();
                                if (_nextSyncDate != null)
                                {
                                    // For monthly schedules the original, unrandomized date is
                                    // fetched so the log can show both dates.
                                    DateTime? randomizedSyncDate = Settings.ScheduleMethod == SyncScheduleType.Monthly
                                        ? _syncScheduleService.GetOriginalScheduleDate() : null;
                                    _logger?.LogInformation($@"{My.Resources.Resources.Info_NextScheduledRun}{_nextSyncDate.Value}" +
                                                           $"{(randomizedSyncDate.HasValue ? $" [Randomized from {randomizedSyncDate.Value}]" : string.Empty)}");
                                }
                                else
                                    _logger?.LogInformation(My.Resources.Resources.Info_ScheduleSetToNever);
                            }
                            catch (OperationCanceledException) { throw; }
                            catch (Exception reloadEx)
                            {
                                // Cancellation was rethrown by the catch above so it reaches the
                                // outer handler; any other failure is only logged here.
                                _logger?.LogException("WaitForNextRun: error while reloading settings — settings reload will be retried on the next ReloadSettings signal", reloadEx, "");
                                ReloadSettings = false;
                            }
                        }
                        // While a restart is pending, upgrade checks and parallel queue pumping
                        // are skipped entirely.
                        if (!IsAwaitingUpgradeRestart())
                        {
                            // Runs at most once per 24 hours: with the last check 23.9 hours ago
                            // nothing happens, and at 24.0 hours the license is refreshed and then
                            // SelfUpgrade is called.
                            if ((DateTime.Now.Subtract(LastSelfUpgradeCheck).TotalHours) >= 24)
                            {
                                CustomerLicense = _licenseService.ForceRefreshLicense().GetAwaiter().GetResult();
                                SelfUpgrade();
                            }
                            // A cheaper pending-upgrade check runs every 10 minutes.
                            if ((DateTime.Now.Subtract(LastPendingSelfUpgradeCheck).TotalMinutes) >= 10)
                            {
                                CheckForPendingSelfUpgrade();
                            }
                            if (IsParallelSyncEnabled())
                            {
                                PumpParallelQueue();
                            }
                        }
                    }
                    // The wait loop may have ended because of cancellation, so this is checked
                    // again before anything is triggered.
                    if (!_loopCancellationMgr.IsCancellationRequested)
                    {
                        // Treat restart-pending as deferral: continue sleeping rather than firing a scheduled sync.
                        if (IsAwaitingUpgradeRestart())
                        {
                            _logger?.LogDebug("WaitForNextRun: self-upgrade restart pending - deferring this sync trigger.");
                            // Sleeping one slice and falling through returns control to the outer
                            // loop, which re-enters the wait phase.
                            Thread.Sleep(SLEEP_TIME_SLICE);
                        }
                        else if (IsParallelSyncEnabled())
                        {
                            DispatchParallelRuns();
                        }
                        else
                        {
                            // Without parallel sync, the requests run one after another on this
                            // thread, and SelfUpgrade is tried only after all of them have
                            // finished.
                            foreach (SyncRunRequest request in BuildScheduledRunRequests())
                            {
                                _logger?.LogDebug(string.Format(
                                    "WaitForNextRun: triggering RunOnce for request {0} (RunNow={1}, CatchUp={2}, Schedules={3}).",
                                    request.RequestId, request.RunNow, request.IsCatchUp, request.TriggerScheduleIds.Count));
                                RunOnce(request);
                            }
                            SelfUpgrade();
                        }
                    }
                }
                catch (OperationCanceledException ex)
                {
                    // Shutdown cancellation breaks out of the loop; any other cancellation is
                    // treated as an error and the loop retries.
                    if (_loopCancellationMgr.IsCancellationRequested)
                    {
                        _logger?.LogDebug("WaitForNextRun: cancellation requested - exiting sync loop.");
                        break;
                    }
                    _logger?.LogWarning("WaitForNextRun: an operation was cancelled (" + ex.GetType().Name +
                        ") but no service shutdown was requested. Syncing will continue in 30 seconds.");
                    _syncLoopErrorOccurred = true;
                }
                catch (Exception ex)
                {
                    string exceptionMessage = string.Format("An unexpected error occurred in the sync wait loop. Syncing will resume in 30 seconds.{0}{1}",
                        Environment.NewLine, ex);
                    _logger?.LogException("WaitForNextRun: unexpected error in the sync loop — will retry in 30 seconds", ex, "");
                    WriteEventLog(exceptionMessage, EventLogEntryType.Error, VelverenEventIds.SyncLoopError);
                    _syncLoopErrorOccurred = true;
                }
                if (_syncLoopErrorOccurred)
                {
                    // The flag is reset before the delay. The delay uses the loop token, so
                    // shutdown ends it early; that cancellation is swallowed and the while
                    // condition then exits.
                    _syncLoopErrorOccurred = false;
                    try
                    {
                        await Task.Delay(TimeSpan.FromSeconds(30), _loopCancellationMgr.CancellationToken).ConfigureAwait(false);
                    }
                    catch (OperationCanceledException)
                    {
                    }
                }
            }
        }
    }
    /// <summary>
    /// The static state is shared by every Worker instance in the process.
    /// </summary>
    internal static class WorkerSharedLocks
    {
        private static int _activeRuns;

        internal static int ActiveRuns => Volatile.Read(ref _activeRuns);

        internal static int EnterRun() => Interlocked.Increment(ref _activeRuns);

        /// <summary>
        /// Compare-and-swap decrement that stops at zero: at 0 it returns, and at 2 it writes 1. If
        /// another thread changes the count between the read and the exchange, it reads again and
        /// retries.
        /// </summary>
        internal static void ExitRun()
        {
            int cur;
            do
            {
                cur = Volatile.Read(ref _activeRuns);
                if (cur <= 0)
                    return;
            } while (Interlocked.CompareExchange(ref _activeRuns, cur - 1, cur) != cur);
        }

        /// <summary>
        /// Expects the value returned by EnterRun; a value of 1 means no other run was active when
        /// this one entered.
        /// </summary>
        internal static bool IsSoleRun(int countOnEnter) => countOnEnter <= 1;

        /// <summary>
        /// Forces the count to zero whatever its current value.
        /// </summary>
        internal static void ResetForTests() => Interlocked.Exchange(ref _activeRuns, 0);

        /// <summary>
        /// Lock objects shared by all runs in the process, used for serializing CSV writes,
        /// republished-file handling and publish-now clearing.
        /// </summary>
        internal static readonly object CsvWrite = new object();
        internal static readonly object RepublishedFile = new object();
        internal static readonly object PublishNowClear = new object();
    }
}
