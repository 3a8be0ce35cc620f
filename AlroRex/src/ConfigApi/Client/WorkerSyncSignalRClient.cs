/*
 * Subscribes to the WorkerSync hub and republishes each server notification on the local event
 * aggregator, with a few side effects. A one-shot timer acts as a fallback for sync activity:
 * progress and sync events disarm it, while completion or error arm it for 60 seconds. When it
 * fires, a fresh SyncReset is published, and a SyncReset from the hub publishes one too. On
 * reconnect the product-flag cache is dropped and the service instance id is read over the hub
 * with retries. The first id read only sets a baseline, and ServiceReconnectedEvent is published
 * only when a later id differs.
 */
using System;
using System.Net.Http;
using System.Threading;
using System.Threading.Tasks;
using Microsoft.AspNet.SignalR.Client;
using velveren.DependencyInjection;
using velveren.Logger.Extensions;
using AlroRex.Events;
using AlroRex.Factories;
using AlroRex.Services.Interfaces;
using TallaLin.Interfaces;

namespace AlroRex.ConfigApi.Client
{
    [Startup]
    public class WorkerSyncSignalRClient : BaseSignalRClient
    {
        /// <summary>
        /// The timer is created disarmed, with infinite due time and period, so it fires at most
        /// once after each StartTimeout and never repeats.
        /// </summary>
        private readonly Timer _timeoutTimer;
        /// <summary>
        /// Optional; when it is null, every cache invalidation is skipped through the
        /// null-conditional call.
        /// </summary>
        private readonly ICoreSettingsService? _coreSettingsService;

        /// <summary>
        /// Last observed ConfigApi service instance id. Null until the first baseline is captured.
        /// </summary>
        private string? _serviceInstanceId;

        /// <summary>
        /// True once the initial service instance baseline has been captured.
        /// </summary>
        private bool _haveServiceInstanceBaseline;

        /// <summary>
        /// Number of attempts to read the service instance id after the WorkerSync hub reconnects.
        /// </summary>
        private const int ServiceInstanceIdReadAttempts = 3;

        /// <summary>Delay between service-instance-id read attempts.</summary>
        private static readonly TimeSpan ServiceInstanceIdReadRetryDelay = TimeSpan.FromMilliseconds(500);

        public WorkerSyncSignalRClient(
            HttpClient httpClient,
            IEventAggregator eventAggregator,
            IRegistry registryProvider,
            ICoreSettingsService? coreSettingsService = null,
            ILoggerFactory? loggerFactory = null)
            : base(registryProvider, "WorkerSyncHub", httpClient, eventAggregator, loggerFactory)
        {
            _coreSettingsService = coreSettingsService;
            // HandleTimeout matches the timer callback signature and also serves as the SyncReset
            // hub handler, so both paths publish the same event.
            _timeoutTimer = new Timer(HandleTimeout, null, Timeout.Infinite, Timeout.Infinite);
        }

        /// <summary>
        /// Each string binds a hub method name to a handler and has to match the name the server
        /// calls on IWorkerSyncHubClient, for example "SyncComplete".
        /// </summary>
        protected override void OnConnected()
        {
            _disposables.Add(_hub.On<SyncProgressChanged>("SyncProgress", HandleSyncProgress));
            _disposables.Add(_hub.On<SyncEvent>("SyncEvent", HandleSyncEvent));
            _disposables.Add(_hub.On<SyncCompleted>("SyncComplete", HandleSyncCompleted));
            _disposables.Add(_hub.On<SyncErrored>("SyncError", HandleSyncError));
            // The schedule event is forwarded unchanged and leaves the timer alone, so a fallback
            // armed by SyncComplete keeps running.
            _disposables.Add(_hub.On<SyncScheduleRecalculated>("SyncScheduleRecalculated", evt =>
            {
                _eventAggregator.Publish(evt);
            }));
            // The incoming SyncReset arrives as the ignored state argument; an armed timer is not
            // disarmed here and still fires its own reset later.
            _disposables.Add(_hub.On<SyncReset>("SyncReset", HandleTimeout));
            _disposables.Add(_hub.On<FlagsUpdated>("FlagsUpdated", HandleFlagsUpdated));
            _disposables.Add(_hub.On("CloudConnectionCleared", HandleCloudConnectionCleared));
            _disposables.Add(_hub.On<AlroRex.ConfigApi.DTOs.CloudConfigDto>("CloudConnectionUpdated", HandleCloudConnectionUpdated));
            _disposables.Add(_hub.On<PublisherStatisticsRefreshed>("PublisherStatisticsRefreshed", HandlePublisherStatisticsRefreshed));
            _disposables.Add(_hub.On<ExpiredProductsMarkedEvent>("ExpiredProductsMarked", HandleExpiredProductsMarked));
            _disposables.Add(_hub.On<CustomAppContentMissingEvent>("CustomAppContentMissing", HandleCustomAppContentMissing));
            _disposables.Add(_hub.On<ProductsAutoEnrolledEvent>("ProductsAutoEnrolled", HandleProductsAutoEnrolled));
        }

        private void HandleSyncProgress(SyncProgressChanged progress)
        {
            // Progress proves the sync is alive, so any pending fallback is disarmed but not
            // rearmed; after the last progress event, nothing fires unless a completion or error
            // arrives.
            ResetTimeout();
            _eventAggregator.Publish(progress);
        }

        private void HandleSyncEvent(SyncEvent syncEvent)
        {
            ResetTimeout();
            _eventAggregator.Publish(syncEvent);
        }

        private void HandleSyncCompleted(SyncCompleted syncCompleted)
        {
            // The event is published before the timer is armed. For example, if completion arrives
            // at t=0 and nothing follows, SyncReset is published at t=60s, while a SyncProgress in
            // between disarms it.
            _eventAggregator.Publish(syncCompleted);
            ResetTimeout();
            // Fallback reset in case no follow-up events arrive.
            StartTimeout(60000);
        }

        private void HandleSyncError(SyncErrored errorMessage)
        {
            _eventAggregator.Publish(errorMessage);
            ResetTimeout();
            // Same 60-second fallback as completion, so the UI gets a reset even if no further
            // events follow the error.
            StartTimeout(60000);
        }

        private void HandleTimeout(object? state)
        {
            _eventAggregator.Publish(new SyncReset());
        }

        private void HandleFlagsUpdated(FlagsUpdated flagsUpdated)
        {
            // A null TenantId is logged as "none".
            _logger?.LogDebug($"AB#49917 received FlagsUpdated via SignalR for {flagsUpdated.ProductType} (tenant {flagsUpdated.TenantId?.ToString() ?? "none"}) - discarding the cached product flags before notifying the UI.");
            
            // The cache is cleared before publishing, so subscribers that react to
            // FilterIndexUpdatedEvent re-read fresh flags.
            _coreSettingsService?.InvalidateProductFlagsCache();
            
            // TenantId is converted to a string for EnvironmentId and stays null when absent.
            _eventAggregator.Publish(new FilterIndexUpdatedEvent
            {
                ProductType = flagsUpdated.ProductType,
                EnvironmentId = flagsUpdated.TenantId?.ToString()
            });
        }

        private void HandleCloudConnectionCleared()
        {
            _logger?.LogWarning("Received CloudConnectionCleared from the service hub — the cloud connection has been automatically cleared.");
            _eventAggregator.Publish(new CloudConnectionClearedEvent());
        }

        private void HandleCloudConnectionUpdated(AlroRex.ConfigApi.DTOs.CloudConfigDto cloudConfig)
        {
            _logger?.LogDebug("AB#51822 received CloudConnectionUpdated via SignalR - republishing CloudConfigUpdatedEvent to the UI event aggregator.");
            _eventAggregator.Publish(new CloudConfigUpdatedEvent(cloudConfig));
        }

        /// <summary>
        /// Called after the ConfigApi WorkerSync hub has reconnected. Core-side caches must be discarded
        /// because the service may have restarted while the UI stayed open.
        /// </summary>
        protected override void OnHubConnectionRestored()
        {
            // The cache is dropped on every reconnect, transient or not; the instance-id check
            // below only decides whether a restart is announced.
            _coreSettingsService?.InvalidateProductFlagsCache();
            // The returned task is not awaited, so this override returns at once while the id is
            // read in the background, with up to about one second of retry delay.
            AnnounceServiceRestartIfProcessChangedAsync();
        }

        /// <summary>
        /// A hub reconnect can be caused by a restart of the service process, but it can also
        /// be a transient network/session blip. Comparing the service instance id ensures the UI only
        /// re-syncs on a genuine service process change.
        /// </summary>
        private async Task AnnounceServiceRestartIfProcessChangedAsync()
        {
            // Null here means every attempt threw or returned an empty id.
            var currentInstanceId = await TryReadServiceInstanceIdAsync().ConfigureAwait(false);

            // The baseline is not touched in this case, so the next successful read is compared
            // with the last known id.
            if (string.IsNullOrEmpty(currentInstanceId))
            {
                _logger?.LogDebug(
                    "Could not read the service instance id after a WorkerSync hub reconnect despite retries - treating it as a transient reconnect and not announcing a service restart.");
                return;
            }

            // For example, ids read as "A", then "A", then "B" give false (baseline set), false,
            // then true, and the baseline becomes "B".
            if (ShouldAnnounceServiceRestart(currentInstanceId))
            {
                _logger?.LogDebug(
                    "The WorkerSync hub reconnected to a different service instance - publishing ServiceReconnectedEvent so subscribers can reconcile state.");
                _eventAggregator.Publish(new ServiceReconnectedEvent());
            }
            else
            {
                _logger?.LogDebug(
                    "The WorkerSync hub reconnected to the same service instance - treating it as a transient reconnect and not announcing a service restart.");
            }
        }

        /// <summary>
        /// Reads the service instance id over the hub with a small retry budget.
        /// Every failed attempt is logged at Debug.
        /// </summary>
        private async Task<string?> TryReadServiceInstanceIdAsync()
        {
            // Three attempts with a 500 ms wait between them and none after the last, so at most
            // two delays.
            for (var attempt = 1; attempt <= ServiceInstanceIdReadAttempts; attempt++)
            {
                try
                {
                    var serviceInstanceId = await _hub.Invoke<string>("GetServiceInstanceId").ConfigureAwait(false);
                    // An empty id counts as a failed attempt and is retried, but only exceptions
                    // are logged.
                    if (!string.IsNullOrEmpty(serviceInstanceId))
                    {
                        return serviceInstanceId;
                    }
                }
                catch (Exception ex)
                {
                    _logger?.LogDebug(
                        $"Attempt {attempt}/{ServiceInstanceIdReadAttempts} to read the service instance id after a WorkerSync hub reconnect failed: {ex.Message}");
                }

                if (attempt < ServiceInstanceIdReadAttempts)
                {
                    await Task.Delay(ServiceInstanceIdReadRetryDelay).ConfigureAwait(false);
                }
            }

            return null;
        }

        /// <summary>
        /// Pure decision helper for reconnect handling. The first observed instance id only establishes
        /// the baseline; a restart is only announced when a differing service instance id is observed later.
        /// </summary>
        internal bool ShouldAnnounceServiceRestart(string? currentInstanceId)
        {
            // An empty id never sets or moves the baseline.
            if (string.IsNullOrEmpty(currentInstanceId))
            {
                return false;
            }

            // Because empty ids are rejected above, _serviceInstanceId is non-empty whenever the
            // baseline flag is set.
            if (!_haveServiceInstanceBaseline)
            {
                _haveServiceInstanceBaseline = true;
                _serviceInstanceId = currentInstanceId;
                return false;
            }

            if (currentInstanceId == _serviceInstanceId)
            {
                return false;
            }

            // The baseline moves to the new id, so seeing that same id on a later reconnect does
            // not announce again.
            _serviceInstanceId = currentInstanceId;
            return true;
        }

        private void HandlePublisherStatisticsRefreshed(PublisherStatisticsRefreshed evt)
        {
            _eventAggregator.Publish(evt);
        }

        private void HandleExpiredProductsMarked(ExpiredProductsMarkedEvent evt)
        {
            // The count falls back to 0 when the event or its id list is null.
            _logger?.LogDebug($"AB#43044 received ExpiredProductsMarked via SignalR with {evt?.ExpiredProductIds?.Count ?? 0} expired IDs — republishing to UI event aggregator.");
            _eventAggregator.Publish(evt);
        }
        private void HandleCustomAppContentMissing(CustomAppContentMissingEvent evt)
        {
            _logger?.LogDebug($"AB#54210 received CustomAppContentMissing via SignalR with {evt?.ProductIds?.Count ?? 0} product IDs — republishing to UI event aggregator.");
            _eventAggregator.Publish(evt);
        }

        private void HandleProductsAutoEnrolled(ProductsAutoEnrolledEvent evt)
        {
            _logger?.LogDebug($"AB#33012 received ProductsAutoEnrolled via SignalR for {evt?.ProductType} with {evt?.ProductIds?.Count ?? 0} product IDs — republishing to UI event aggregator.");
            _eventAggregator.Publish(evt);
        }

        private void ResetTimeout()
        {
            // Change to infinite disarms the timer without disposing it, so StartTimeout can arm
            // it again.
            _timeoutTimer.Change(Timeout.Infinite, Timeout.Infinite);
        }

        private void StartTimeout(int milliseconds)
        {
            // An infinite period makes each arming a single shot of the given length.
            _timeoutTimer.Change(milliseconds, Timeout.Infinite);
        }
    }
}
