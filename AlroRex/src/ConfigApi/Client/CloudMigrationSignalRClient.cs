/*
 * Keeps a SignalR connection to the migration hub, whose URL is built from the migration base URL
 * in settings. Each migration event it receives goes to the inbox receiver under the migration
 * topic, with a business key made from that event. MigrationEnabled is read once per connection:
 * the enable-migration handler is always registered, and the upload and resync handlers are added
 * only if migration was on at that moment. A cloud config update switches to the regional hub URL
 * and reconnects once the publisher connection is up. A settings save reconnects only when
 * migration has been switched on since the last connection.
 */
using Microsoft.AspNetCore.SignalR;
using Microsoft.AspNetCore.SignalR.Client;
using AlroRex.Cloud;
using AlroRex.Cloud.Api.Geo;
using AlroRex.Events;
using AlroRex.Factories;
using AlroRex.Factories.Interfaces;
using AlroRex.Providers;
using AlroRex.Resiliency;
using AlroRex.Resiliency.Interfaces;
using AlroRex.Resiliency.Migration;
using AlroRex.Services.Interfaces;
using velveren.Logger.Extensions;
using Polly;
using System;
using System.Threading;
using System.Threading.Tasks;

namespace AlroRex.ConfigApi.Client
{
    /// <summary>
    /// A lock-guarded flag makes the two reconnect triggers share one in-flight reconnection rather
    /// than running two negotiations at once.
    /// </summary>
    public class CloudMigrationSignalRClient : BaseSignalRCoreClient<VelverenPublisherTokenProvider>
    {
        private readonly IVelverenPublisherAuthUsersService _authUsersService;
        private readonly ICoreSettingsService _coreSettingsService;
        private readonly IInboxReceiver _inboxReceiver;
        /// <summary>
        /// Snapshot of MigrationEnabled taken in OnConnected, later compared with the live setting
        /// to decide whether a reconnect is needed to register the migration handlers.
        /// </summary>
        private bool _migrationEnabledAtConnection;
        /// <summary>
        /// True while TryReconnectAsync is negotiating; it is only read or written inside
        /// _reconnectLock.
        /// </summary>
        private bool _isReconnecting;
        private readonly object _reconnectLock = new object();

        /// <summary>
        /// The hub URL is fixed here from the current settings; afterwards only
        /// HandleConnectionChange changes it. Only inboxReceiver is null-checked, so a null
        /// settings service fails while the base URL is built.
        /// </summary>
        public CloudMigrationSignalRClient(
            System.Net.Http.HttpClient httpClient,
            ICoreSettingsService coreSettingsService,
            IVelverenPublisherAuthUsersService authUsersService,
            IEventAggregator eventAggregator,
            ITokenProviderFactory tokenProviderFactory,
            IFactory<System.Net.IWebProxy> proxyFactory,
            IInboxReceiver inboxReceiver,
            ILoggerFactory loggerFactory)
            : base($"{coreSettingsService.GetCoreSettings().MigrationApiBaseUrl}/api/migration/hub", "migrationhub", httpClient, eventAggregator, tokenProviderFactory, proxyFactory, loggerFactory, 10)
        {
            _authUsersService = authUsersService;
            _coreSettingsService = coreSettingsService;
            _inboxReceiver = inboxReceiver ?? throw new ArgumentNullException(nameof(inboxReceiver));
        }

        protected override void OnConnected(HubConnection connection)
        {
            // This value decides which handlers this connection gets, so a later settings change
            // has no effect until the next connection.
            _migrationEnabledAtConnection = _coreSettingsService.GetCoreSettings().MigrationEnabled;
            _logger.LogDebug($"OnConnected called. MigrationEnabled: {_migrationEnabledAtConnection}");

            // Registered outside the MigrationEnabled check, so the enable signal is received even
            // while migration is off; it is keyed by correlation id and event time.
            On<EnableMigrationEvent, bool>(connection, EnableMigrationEvent.EventName,
                e => ReceiveMigrationEvent<EnableMigrationEvent>(e, ev => MigrationInbox.KeyForSignal(ev.CorrelationId, ev.EventTime)));

            // When false, only the handler above exists on this connection;
            // HandleMigrationStateChange reconnects so that this branch runs again.
            if (_migrationEnabledAtConnection)
            {
                _logger.LogDebug("Registering migration-specific event handlers");

                On<TriggerSingleFileUploadEvent, bool>(connection, TriggerSingleFileUploadEvent.EventName,
                    e => ReceiveMigrationEvent<TriggerSingleFileUploadEvent>(e, ev => MigrationInbox.KeyFor(ev)));

                On<TriggerMultiFileUploadEvent, bool>(connection, TriggerMultiFileUploadEvent.EventName,
                    e => ReceiveMigrationEvent<TriggerMultiFileUploadEvent>(e, ev => MigrationInbox.KeyFor(ev)));

                On<ResyncMigrationEvent, bool>(connection, ResyncMigrationEvent.EventName,
                    e => ReceiveMigrationEvent<ResyncMigrationEvent>(e, ev => MigrationInbox.KeyForSignal(ev.CorrelationId, ev.EventTime)));

                On<TriggerAdditionalFileUploadEvent, bool>(connection, TriggerAdditionalFileUploadEvent.EventName,
                    e => ReceiveMigrationEvent<TriggerAdditionalFileUploadEvent>(e, ev => MigrationInbox.KeyFor(ev)));

                On<AppsFullResyncEvent, bool>(connection, AppsFullResyncEvent.EventName,
                    e => ReceiveMigrationEvent<AppsFullResyncEvent>(e, ev => MigrationInbox.KeyForSignal(ev.CorrelationId, ev.EventTime)));
            }
        }

        /// <summary>
        /// A null event is logged and reported as false without reaching the receiver; otherwise
        /// the handler's result is whatever the inbox receiver returns.
        /// </summary>
        private bool ReceiveMigrationEvent<TEvent>(TEvent migrationEvent, Func<TEvent, string> businessKeyBuilder) where TEvent : class
        {
            if (migrationEvent == null)
            {
                _logger.LogWarning($"Received an empty {typeof(TEvent).Name} from the cloud, so there is nothing to record.");
                return false;
            }

            // The key is built only after the null check, so key builders can dereference the
            // event safely; the type name is stored as the event kind.
            return _inboxReceiver.Receive(MigrationInbox.Topic, businessKeyBuilder(migrationEvent), migrationEvent, typeof(TEvent).Name);
        }

        /// <summary>
        /// Handlers are not re-registered here, so the set chosen at the last OnConnected stays in
        /// force after an automatic reconnect.
        /// </summary>
        protected override void OnReconnected(HubConnection connection, string connectionId)
        {
            _logger.LogDebug($"SignalR reconnected with new connectionId: {connectionId}. Event handlers persist across reconnects.");
        }

        /// <summary>
        /// A missing publisher connection counts as not connected, so the result is false rather
        /// than an exception.
        /// </summary>
        protected override async Task<bool> CheckPreConditionAsync(CancellationToken cancellationToken)
        {
            var connection = await _authUsersService.GetPublisherConnectionAsync(cancellationToken).ConfigureAwait(false);
            return connection?.Connected ?? false;
        }

        /// <summary>
        /// Both subscriptions go into _disposables and capture this cancellation token, which every
        /// later handling call then uses.
        /// </summary>
        protected override void SubscribeToEvents(CancellationToken cancellationToken)
        {
            _disposables.Add(_eventAggregator.Subscribe<CloudConfigUpdatedEvent>(async e =>
            {
                await HandleConnectionChange(e, cancellationToken).ConfigureAwait(false);
            }));

            _disposables.Add(_eventAggregator.Subscribe<CoreSettingsSavedEvent>(async e =>
            {
                await HandleMigrationStateChange(cancellationToken).ConfigureAwait(false);
            }));
        }

        private async Task HandleConnectionChange(CloudConfigUpdatedEvent cloudConfigUpdatedEvent, CancellationToken cancellationToken)
        {
            // An event whose cloud config is not configured is ignored entirely: no URL change and
            // no reconnect.
            if (cloudConfigUpdatedEvent.CloudConfig.IsConfigured)
            {
                // Update hub URL based on region and then reconnect with fixed back-offs
                var migrationRegionUrl = ResolveRegionUrl(cloudConfigUpdatedEvent.CloudConfig, GeoApiClientExtension.GeoApiServiceUrl.migrationBaseUrl);
                // A blank regional URL leaves the previous hub URL in place, and the reconnect
                // below still runs against it.
                if (!string.IsNullOrWhiteSpace(migrationRegionUrl))
                {
                    UpdateHubUrl($"{migrationRegionUrl}/api/migration/hub");
                }
                else
                {
                    _logger?.LogWarning($"The cloud configuration did not supply a migration URL, so the existing hub URL '{GetHubUrl()}' is being kept. If migration hub connections keep failing, reconnect to the cloud from Settings to refresh the regional URLs.");
                }

                // Retries while the check returns false: one attempt plus 6 retries, 10 seconds
                // apart, so up to 7 checks across about 60 seconds of waiting before giving up
                // with false.
                var reconnectRequired = await Policy
                    .HandleResult(false)
                    .WaitAndRetryAsync(retryCount: 6, sleepDurationProvider: _ => TimeSpan.FromSeconds(10))
                    .ExecuteAsync(async () =>
                    {
                        var connected = await CheckPreConditionAsync(cancellationToken).ConfigureAwait(false);
                        return connected;
                    });

                // True here means the publisher connection is up; if it never came up, no
                // reconnect is attempted for this event.
                if (reconnectRequired)
                {
                    await TryReconnectAsync(cancellationToken, "CloudConfigUpdated").ConfigureAwait(false);
                }
            }
        }

        private async Task HandleMigrationStateChange(CancellationToken cancellationToken)
        {
            // Only a false-to-true change triggers a reconnect; turning migration off leaves the
            // migration handlers registered until the next connection.
            var currentMigrationState = _coreSettingsService.GetCoreSettings().MigrationEnabled;

            // Only reconnect if migration was enabled AFTER connection (need to register migration-specific handlers)
            if (currentMigrationState && !_migrationEnabledAtConnection)
            {
                _logger.LogInformation("Migration was enabled after connection, need to reconnect for event handlers");
                await TryReconnectAsync(cancellationToken, "MigrationStateChange").ConfigureAwait(false);
            }
        }

        /// <summary>
        /// Requests are dropped rather than queued. If a settings save arrives while a
        /// config-update reconnect is running, it is logged and skipped. It is not replayed
        /// afterwards.
        /// </summary>
        private async Task TryReconnectAsync(CancellationToken cancellationToken, string reason)
        {
            // The check and the set happen under one lock so two callers cannot both see false;
            // the await cannot sit inside a lock, hence the split.
            lock (_reconnectLock)
            {
                if (_isReconnecting)
                {
                    _logger.LogInformation($"Reconnection already in progress, skipping request from: {reason}");
                    return;
                }
                _isReconnecting = true;
            }

            try
            {
                _logger.LogInformation($"Starting reconnection due to: {reason}");
                await RunNegotiationAsync(cancellationToken).ConfigureAwait(false);
            }
            finally
            {
                // Cleared in finally so that a failed or cancelled negotiation still allows later
                // reconnects.
                lock (_reconnectLock)
                {
                    _isReconnecting = false;
                }
            }
        }
    }
}
