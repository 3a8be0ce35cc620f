using System;
using System.Collections.Generic;
using System.Globalization;
using System.Linq;
using Microsoft.Extensions.DependencyInjection;
using AlroRex.ConfigApi.Client;
using AlroRex.ConfigApi.DTOs;
using AlroRex.Events;
using AlroRex.Services.Interfaces;
using TallaLin.Interfaces;
using NorviNor.Publishing;

namespace NorviNor
{
    /// <summary>
    /// How the runs reach the Config API: the run monitor behind api/sync/status and its cancel
    /// route, and the WorkerSync hub that tells the settings programs about a run.
    /// </summary>
    public partial class Worker
    {
        private const string LastSyncDateRegistryKey = "LastSyncDateISO";

        private readonly object _runCancelLock = new object();
        private readonly HashSet<Guid> _runningRunIds = new HashSet<Guid>();
        private readonly HashSet<Guid> _cancelledQueuedRunIds = new HashSet<Guid>();
        private bool _runCancelRequested;
        private readonly IEventAggregator _eventAggregator;

        private ISyncRunMonitor RunMonitor => _services.GetService<ISyncRunMonitor>();
        private WorkerSyncHubClient SyncHub => _services.GetService<WorkerSyncHubClient>();

        private void ReportQueued(SyncRunRequest request) =>
            RunMonitor?.Queued(new SyncRunInfoDto
            {
                RunId = request.RequestId,
                ScheduleIds = request.TriggerScheduleIds.ToList(),
                ScheduleNames = GetTriggeredSchedules(request.TriggerScheduleIds).Select(schedule => schedule.Name).ToList(),
                RunNow = request.RunNow,
                SelectiveSync = request.SelectiveSync,
                IsCatchUp = request.IsCatchUp
            });

        /// <summary>Marks the run active; false when it was cancelled while queued, and then it is dropped.</summary>
        private bool ReportStarted(SyncRunRequest request)
        {
            lock (_runCancelLock)
            {
                if (_cancelledQueuedRunIds.Remove(request.RequestId))
                {
                    RunMonitor?.Removed(request.RequestId);
                    return false;
                }

                _runningRunIds.Add(request.RequestId);
            }

            RunMonitor?.Started(request.RequestId);
            SyncHub?.NotifySyncEvent(new SyncEvent("Synchronization started"));
            return true;
        }

        /// <summary>
        /// Ends the run in the monitor and tells the hub. The runs share one cancellation source,
        /// so a cancel is lifted once no run is left that it stopped, unless the service stops.
        /// </summary>
        private void ReportCompleted(SyncRunRequest request, bool isSyncFailed, string errorMessage)
        {
            lock (_runCancelLock)
            {
                _runningRunIds.Remove(request.RequestId);
                if (_runCancelRequested && _runningRunIds.Count == 0 && !_loopCancellationMgr.IsCancellationRequested)
                {
                    _runCancelRequested = false;
                    _cancellationMgr.Reset();
                }
            }

            RunMonitor?.Completed(request.RequestId, !isSyncFailed, errorMessage);
            if (isSyncFailed)
            {
                SyncHub?.NotifySyncError(errorMessage);
            }
            else
            {
                string lastSync = _services.GetService<IRegistry>()?.GetRegistryValueOrDefault(LastSyncDateRegistryKey, string.Empty);
                SyncHub?.NotifySyncComplete(string.IsNullOrEmpty(lastSync) ? null : lastSync);
            }

            NotifyScheduleRecalculated();
        }

        private void NotifyScheduleRecalculated() =>
            SyncHub?.NotifyScheduleRecalculated(_nextSyncDate?.ToString("s", CultureInfo.InvariantCulture));

        /// <summary>The run's usage report refreshed the publisher statistics behind the licence.</summary>
        private void ReportPublisherStatisticsRefreshed()
        {
            _eventAggregator?.Publish(new PublisherStatisticsRefreshed());
            SyncHub?.NotifyPublisherStatisticsRefreshed();
        }

        /// <summary>The cancel route's command: a running run is stopped, a queued one is dropped when it comes up.</summary>
        private void OnCancelSyncRun(CancelSyncRunCommand command)
        {
            lock (_runCancelLock)
            {
                if (_runningRunIds.Contains(command.RunId))
                {
                    _runCancelRequested = true;
                    _cancellationMgr.RequestCancellation();
                }
                else
                {
                    _cancelledQueuedRunIds.Add(command.RunId);
                }
            }
        }
    }
}
