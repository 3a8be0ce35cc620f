using System;
using System.Net.Http;
using System.Threading;
using System.Threading.Tasks;
using Microsoft.AspNetCore.Http.Connections.Client;
using Microsoft.AspNetCore.SignalR.Client;
using Microsoft.Extensions.Hosting;
using Polly;
using AlroRex.Events;
using AlroRex.Factories;
using AlroRex.Factories.Interfaces;
using AlroRex.Providers.Interfaces;
using AlroRex.Net;
using Newtonsoft.Json;
using velveren.Logger.Extensions;

namespace AlroRex.ConfigApi.Client
{
    /// <summary>
    /// Base class for SignalR core clients that connect to configurable hubs.
    /// Provides common connection management, negotiation, and event handling.
    /// 
    /// Uses BackgroundService for:
    /// - Proper service lifecycle management
    /// - Correct shutdown timing (waits for this service before proceeding)
    /// - Exception handling that doesn't crash the host
    /// 
    /// Uses SignalR's built-in AutomaticReconnect handlers:
    /// - Closed/Reconnecting/Reconnected handlers remain active after automatic reconnection
    /// - SignalR automatically refreshes tokens via AccessTokenProvider during reconnection
    /// - A periodic check performs a full reconnect once the connection has dropped to Disconnected
    /// </summary>
    /// <typeparam name="TTokenProvider">The type of token provider to use</typeparam>
    public abstract class BaseSignalRCoreClient<TTokenProvider> : BackgroundService
        where TTokenProvider : IVelverenTokenProvider
    {
        private const int DefaultDelayBetweenRetriesInSeconds = 10;
        private const int PeriodicCheckIntervalSeconds = 60;
        private static readonly Random _negotiationJitter = new();
        private static readonly object _negotiationJitterLock = new();
        private int _consecutiveNegotiationFailures;
        private bool _negotiationGuidanceLogged;

        /// <summary>
        /// The current negotiate response containing fresh URL and token from the last successful negotiation.
        /// Used by AccessTokenProvider to return a fresh token, and by the periodic check to access the current URL.
        /// </summary>
        private sealed class NegotiateResponse
        {
            public string Url { get; set; }
            public string AccessToken { get; set; }
        }

        private readonly string _hubName;
        private string _hubUrl;
        private readonly HttpClient _httpClient;
        private HubConnection _connection;
        private readonly TTokenProvider _tokenProvider;
        private readonly IFactory<System.Net.IWebProxy> _proxyFactory;
        protected readonly velveren.Logger.VelverenLogger _logger;
        private readonly int _delayBetweenRetriesInSeconds;
        protected readonly CompositeDisposable _disposables = new CompositeDisposable();
        protected readonly IEventAggregator _eventAggregator;
        private Task _periodicConnectionCheckTask;
        private CancellationTokenSource _periodicCheckCts;
        private CancellationTokenSource _negotiateCts;
        private NegotiateResponse _currentNegotiateResponse;
        private CancellationToken _stoppingToken;

        // SignalR connection management
        private readonly object _connectionLock = new object();
        private string _currentConnectionId;
        private int _totalConnectionAttempts = 0;
        private int _successfulConnections = 0;

        protected string CurrentConnectionId => _currentConnectionId;
        protected HubConnectionState ConnectionState
        {
            get
            {
                lock (_connectionLock)
                {
                    return _connection?.State ?? HubConnectionState.Disconnected;
                }
            }
        }

        /// <summary>
        /// Constructor for BaseSignalRCoreClient.
        /// </summary>
        /// <param name="hubUrl">The full URL of the SignalR hub</param>
        /// <param name="hubName">The name of the hub for logging purposes</param>
        /// <param name="httpClient">HttpClient for making requests</param>
        /// <param name="eventAggregator">EventAggregator for publishing events</param>
        /// <param name="tokenProviderFactory">Factory for resolving token providers</param>
        /// <param name="proxyFactory">Factory for resolving proxy</param>
        /// <param name="loggerFactory">Factory for creating loggers</param>
        /// <param name="delayBetweenRetriesInSeconds">Delay between retries in seconds</param>
        protected BaseSignalRCoreClient(
            string hubUrl,
            string hubName,
            HttpClient httpClient,
            IEventAggregator eventAggregator,
            ITokenProviderFactory tokenProviderFactory,
            IFactory<System.Net.IWebProxy> proxyFactory,
            ILoggerFactory loggerFactory,
            int delayBetweenRetriesInSeconds = DefaultDelayBetweenRetriesInSeconds)
        {
            _hubName = hubName;
            _hubUrl = hubUrl;
            _httpClient = httpClient;
            _eventAggregator = eventAggregator;
            // The factory result is cast to TTokenProvider; a provider of another type throws
            // InvalidCastException here, during construction.
            _tokenProvider = (TTokenProvider)tokenProviderFactory.ResolveTokenProvider(typeof(TTokenProvider));
            _proxyFactory = proxyFactory;
            _logger = loggerFactory.CreateInstance(GetType().Name);
            _delayBetweenRetriesInSeconds = delayBetweenRetriesInSeconds;
            _logger.LogDebug($"BaseSignalRCoreClient<{typeof(TTokenProvider).Name}> initialized for hub '{_hubName}' at '{_hubUrl}'");
        }

        /// <summary>
        /// BackgroundService lifecycle method.
        /// Keeps this service running until cancellation requested.
        /// This ensures the host waits for this service during shutdown.
        /// </summary>
        protected override async Task ExecuteAsync(CancellationToken stoppingToken)
        {
            var implementingClass = GetType().Name;

            // Register cancellation callback for logging purposes
            stoppingToken.Register(() =>
            {
                _logger.LogDebug($"Cancellation requested for {implementingClass}");
            });

            _logger.LogDebug($"{implementingClass} is starting.");

            try
            {
                // Let derived classes subscribe to events
                SubscribeToEvents(stoppingToken);
                _logger.LogDebug($"Events subscribed for {implementingClass}");
            }
            catch (Exception ex)
            {
                _logger.LogException($"while subscribing to events in {implementingClass}", ex);
            }

            // Linked CTS allows a full reconnect to stop and replace the
            // current negotiation without tearing down the whole background service
            _stoppingToken = stoppingToken;
            _negotiateCts = CancellationTokenSource.CreateLinkedTokenSource(stoppingToken);
            // Awaited, so the wait loop below starts only once the first connection succeeds or
            // shutdown cancels negotiation.
            await RunNegotiationAsync(_negotiateCts.Token).ConfigureAwait(false);

            // Stay running until cancellation is requested
            // This ensures the host waits for this service during shutdown
            while (!stoppingToken.IsCancellationRequested)
            {
                // Cancellation throws here, so the stopping log below is reached only if the token
                // is cancelled between checks.
                await Task.Delay(1000, stoppingToken);
            }

            _logger.LogInformation($"{implementingClass} is stopping. Stats: Attempts={_totalConnectionAttempts}, Successful={_successfulConnections}");
        }

        public override async Task StopAsync(CancellationToken cancellationToken)
        {
            _logger.LogDebug($"StopAsync called for {_hubName}. ConnectionId: {_currentConnectionId ?? "none"}");

            // Cancel negotiation and periodic check first to stop reconnection attempts
            _negotiateCts?.Cancel();
            _negotiateCts?.Dispose();
            _negotiateCts = null;

            _periodicCheckCts?.Cancel();
            _periodicCheckCts?.Dispose();
            _periodicCheckCts = null;

            // Get connection reference
            HubConnection connectionToDispose = null;
            lock (_connectionLock)
            {
                // Taken and cleared under the lock so the periodic check and ConnectionState see
                // null at once, and only this call disposes the connection.
                connectionToDispose = _connection;
                _connection = null;
                _currentConnectionId = null;
            }

            if (connectionToDispose != null)
            {
                var stateToLog = connectionToDispose.State;
                _logger.LogDebug($"Disposing connection for {_hubName}. State: {stateToLog}");

                try
                {
                    // Stop and dispose with cancellation token
                    if (stateToLog == HubConnectionState.Connected || stateToLog == HubConnectionState.Connecting)
                    {
                        await connectionToDispose.StopAsync(cancellationToken).ConfigureAwait(false);
                    }
                    await connectionToDispose.DisposeAsync().ConfigureAwait(false);
                    _logger.LogDebug($"Connection disposed for {_hubName}");
                }
                catch (Exception ex)
                {
                    _logger.LogException($"while stopping connection in {_hubName}", ex);
                }
            }

            // Dispose composite disposables
            _disposables.Dispose();

            await base.StopAsync(cancellationToken);
        }

        #region Abstract Methods

        /// <summary>
        /// Called after a successful connection is established.
        /// Derived classes should set up event handlers here.
        /// </summary>
        protected abstract void OnConnected(HubConnection connection);

        /// <summary>
        /// Called before attempting to connect. Derived classes can use this to check preconditions.
        /// If false is returned, the connection attempt will be skipped.
        /// </summary>
        protected abstract Task<bool> CheckPreConditionAsync(CancellationToken cancellationToken);

        /// <summary>
        /// Called to subscribe to events.
        /// </summary>
        protected abstract void SubscribeToEvents(CancellationToken cancellationToken);

        #endregion

        #region Connection Management

        /// <summary>
        /// Runs the negotiation-retry loop until a negotiation succeeds, or cancellation.
        /// Called from ExecuteAsync() at service startup and from a full reconnect. The loop keeps
        /// retrying with increasing delays until a negotiation succeeds. StopAsync cancels it before
        /// disposing the connection.
        /// </summary>
        protected async Task RunNegotiationAsync(CancellationToken cancellationToken)
        {
            // The policy retries forever on a false result or any non-cancellation exception; only
            // cancellation ends it, surfacing as OperationCanceledException and caught below so
            // the caller returns normally.
            var negotiateRetryPolicy = Policy
                .HandleResult<bool>(result => result == false)
                .Or<Exception>(ex => ex is not OperationCanceledException)
                .WaitAndRetryForeverAsync(
                    attempt => GetNegotiationRetryDelay(attempt),
                    (outcome, delay) =>
                    {
                        if (outcome.Exception != null)
                        {
                            _logger.LogException($"while connecting to {_hubName}", outcome.Exception);
                        }

                        // This counter is only reset after a full successful connect, so
                        // precondition misses, negotiation failures and StartAsync exceptions all
                        // count toward the guidance threshold.
                        _consecutiveNegotiationFailures++;
                        LogNegotiationGuidanceIfPersistent();
                        _logger.LogDebug($"Waiting {delay.TotalSeconds:F0}s before the next connection attempt for {_hubName}");
                    });

            try
            {
                await negotiateRetryPolicy.ExecuteAsync(
                    async ct => await TryNegotiateAndConnectAsync(ct).ConfigureAwait(false),
                    cancellationToken
                ).ConfigureAwait(false);
            }
            catch (OperationCanceledException)
            {
                _logger.LogDebug($"Connection attempt cancelled for {_hubName}");
                return;
            }
        }

        /// <summary>
        /// Runs one negotiation attempt and, if it succeeds, builds and starts a new SignalR
        /// connection. Returns true once a negotiation and connection have both succeeded, or
        /// false to let the retry policy wait and try again.
        /// </summary>
        private async Task<bool> TryNegotiateAndConnectAsync(CancellationToken cancellationToken)
        {
            _totalConnectionAttempts++;

            _logger.LogDebug($"Connection attempt #{_totalConnectionAttempts} for {_hubName}");

            // Check pre-conditions in derived class
            var preConditionMet = await CheckPreConditionAsync(cancellationToken).ConfigureAwait(false);
            if (!preConditionMet)
            {
                _logger.LogDebug($"Pre-condition not met for {_hubName}, will retry");
                return false;
            }

            _logger.LogDebug($"Connecting to {_hubName} at {_hubUrl}");

            // Negotiate for auth - this gets a fresh URL and token for this attempt.
            // The negotiate response is stored so AccessTokenProvider serves the matching token.
            var negotiateResponse = await NegotiateAsync(cancellationToken).ConfigureAwait(false);
            // A null response covers HTTP errors, bad JSON, exceptions and cancellation alike; all
            // of them lead to another retry.
            if (negotiateResponse == null)
            {
                _logger.LogError($"Failed to negotiate for {_hubUrl}");
                return false;
            }
            // Stored before the connection is built so the first AccessTokenProvider call returns
            // the token from this same negotiation rather than a previous one.
            _currentNegotiateResponse = negotiateResponse;

            // Create new connection - using variable, NOT assigned to _connection yet
            var newConnection = BuildHubConnection(negotiateResponse, cancellationToken);

            // Set up event handlers: Closed/Reconnecting/Reconnected
            ConfigureConnectionEventHandlers(newConnection, cancellationToken);

            // If this throws, the retry policy handles the exception, and the unstarted connection
            // is dropped without being assigned or disposed.
            await newConnection.StartAsync(cancellationToken).ConfigureAwait(false);

            // Track successful connection
            _successfulConnections++;
            // Written outside _connectionLock; readers of CurrentConnectionId may briefly see a
            // value that does not match _connection.
            _currentConnectionId = newConnection.ConnectionId;
            _logger.LogInformation($"Connected to {_hubName}. ConnectionId: {_currentConnectionId}");

            if (_consecutiveNegotiationFailures > 0)
            {
                _logger.LogInformation($"{_hubName} recovered after {_consecutiveNegotiationFailures} failed connection attempts");
            }
            // Resetting both fields means a later failing stretch can log the guidance warning
            // once more.
            _consecutiveNegotiationFailures = 0;
            _negotiationGuidanceLogged = false;

            // Only publish to class field after success
            lock (_connectionLock)
            {
                _connection = newConnection;
            }

            try
            {
                // A failure in the derived handler is logged but still counts as connected, so the
                // retry policy is not re-entered because of it.
                OnConnected(newConnection);
            }
            catch (Exception ex)
            {
                _logger.LogException($"in OnConnected for {_hubName}", ex);
            }

            // Started only after success; if a check task is still running this returns without
            // replacing it.
            StartPeriodicConnectionCheck(cancellationToken);
            return true;
        }

        private const int LongRunningFailureThreshold = 3;

        /// <summary>
        /// Writes a one-off summary guiding support staff through a connection that has
        /// persistently failed. The negotiation failure itself is logged at error level on
        /// every attempt; this is deliberately a single grouped message rather than another
        /// per-attempt line, because the connection has to stay retryable for issues that
        /// resolve on their own (a token issuer coming online, a cloud region recovering).
        /// Gated so it fires once per failing stretch, not on every retry.
        /// </summary>
        private void LogNegotiationGuidanceIfPersistent()
        {
            // Fires only once per failing stretch, and only from the third consecutive failure: 1
            // and 2 return here, 3 logs, 4 and later return on the flag.
            if (_negotiationGuidanceLogged || _consecutiveNegotiationFailures < LongRunningFailureThreshold)
            {
                return;
            }

            _negotiationGuidanceLogged = true;

            _logger.LogWarning(
                $"{_hubName} has failed to connect {_consecutiveNegotiationFailures} times in a row at {_hubUrl}. " +
                "See the negotiation errors above for the cause. Retries continue automatically with an " +
                $"increasing delay, up to {DefaultDelayBetweenRetriesInSeconds} minutes between attempts, " +
                "so a corrected configuration may take that long to be picked up. Restart the RallaTix " +
                "Publishing Service to retry immediately.");
        }

        private TimeSpan GetNegotiationRetryDelay(int attempt)
        {
            double jitter;
            // System.Random is not thread-safe and the instance is static, shared by every client
            // type, so access is serialised.
            lock (_negotiationJitterLock)
            {
                jitter = _negotiationJitter.NextDouble();
            }

            // The jitter in [0, 1) is drawn here and passed in so the delay calculation itself
            // stays deterministic for a given attempt.
            return SignalRNegotiationHelper.CalculateNegotiationRetryDelay(attempt, _delayBetweenRetriesInSeconds, jitter);
        }

        /// <summary>
        /// Exponential backoff retry policy for SignalR reconnection.
        /// Uses _delayBetweenRetriesInSeconds as base, doubles each attempt, caps at 5 minutes.
        /// Limits to 10 attempts to prevent indefinite reconnection loops.
        /// </summary>
        private class ExponentialBackoffRetryPolicy : IRetryPolicy
        {
            private readonly int _baseDelaySeconds;
            private readonly velveren.Logger.VelverenLogger _logger;
            private const int MaxRetries = 10;

            public ExponentialBackoffRetryPolicy(int baseDelaySeconds, velveren.Logger.VelverenLogger logger)
            {
                _baseDelaySeconds = baseDelaySeconds;
                _logger = logger;
            }

            /// <summary>
            /// Applies only to SignalR's automatic reconnect after a drop; the initial connection
            /// and full reconnects use the Polly policy in RunNegotiationAsync.
            /// </summary>
            public TimeSpan? NextRetryDelay(RetryContext retryContext)
            {
                // Max retries reached - stop reconnecting
                if (retryContext.PreviousRetryCount >= MaxRetries)
                {
                    _logger.LogWarning($"SignalR automatic reconnect: Max retries ({MaxRetries}) reached, giving up.");
                    return null; // Returning null tells SignalR to stop retrying
                }

                // Base delay doubles each attempt: 10s, 20s, 40s, 80s, 160s, 300s (cap)
                var delay = TimeSpan.FromSeconds(_baseDelaySeconds * Math.Pow(2, retryContext.PreviousRetryCount));
                if (delay > TimeSpan.FromMinutes(5))
                {
                    delay = TimeSpan.FromMinutes(5);
                }

                _logger.LogDebug($"SignalR automatic reconnect: Attempt {retryContext.PreviousRetryCount + 1}, delay {delay.TotalSeconds}s");
                return delay;
            }
        }

        /// <summary>
        /// Builds a new HubConnection with proper configuration.
        /// StartAsync() may throw HttpRequestException - RunNegotiationAsync handles retries.
        /// </summary>
        private HubConnection BuildHubConnection(NegotiateResponse negotiateResponse, CancellationToken cancellationToken)
        {
            var connection = new HubConnectionBuilder()
                .WithUrl(negotiateResponse.Url, options =>
                {
                    // The token is read on every connect and reconnect, not captured once, so
                    // reconnects can pick up a refreshed negotiation.
                    options.AccessTokenProvider = () => GetAccessTokenAsync(cancellationToken);
                    // A new proxy instance is resolved for each connection build, so proxy changes
                    // are applied on the next full reconnect.
                    options.Proxy = _proxyFactory.CreateInstance();
                })
                .WithAutomaticReconnect(new ExponentialBackoffRetryPolicy(_delayBetweenRetriesInSeconds, _logger))
                .Build();

            return connection;
        }

        /// <summary>
        /// AccessTokenProvider delegate for SignalR.
        /// Returns the fresh token from the current negotiate response.
        /// Automatically refreshes the negotiate response when the token is about to expire,
        /// ensuring the URL and token always match. This prevents 400 errors from mismatched
        /// URL/token pairs during reconnection.
        /// </summary>
        private async Task<string> GetAccessTokenAsync(CancellationToken cancellationToken)
        {
            try
            {
                // Check if we have a cached token that's still valid
                if (_currentNegotiateResponse != null &&
                    !string.IsNullOrEmpty(_currentNegotiateResponse.AccessToken) &&
                    !JwtTokenHelper.ExpiresSoon(_currentNegotiateResponse.AccessToken, 5, _logger))
                {
                    return _currentNegotiateResponse.AccessToken;
                }

                // Token is missing or expiring soon - refresh negotiate response to get new URL + token
                _logger.LogDebug($"Token expiring soon for {_hubName}, negotiating new token");
                // The new response carries a URL too, but the connection keeps the URL it was
                // built with; only the token is taken from this response.
                var negotiateResponse = await NegotiateAsync(cancellationToken).ConfigureAwait(false);

                if (negotiateResponse != null)
                {
                    // Update current response so URL and token stay in sync
                    _currentNegotiateResponse = negotiateResponse;
                    return negotiateResponse.AccessToken;
                }

                _logger.LogWarning($"Failed to get new access token for {_hubName}");
                // Null is returned rather than thrown, so SignalR attempts the request without a
                // token.
                return null;
            }
            catch (Exception ex)
            {
                _logger.LogException($"while getting access token for {_hubName}", ex);
                return null;
            }
        }

        /// <summary>
        /// Configures connection event handlers using SignalR's built-in AutomaticReconnect.
        /// SignalR automatically handles reconnection using the configured retry policy.
        /// These handlers are just for logging and state tracking - SignalR handles the actual reconnection.
        /// </summary>
        private void ConfigureConnectionEventHandlers(HubConnection connection, CancellationToken cancellationToken)
        {
            // Handler for when connection closes after reconnection fails
            connection.Closed += error =>
            {
                // The token is the negotiation token, so this distinguishes a shutdown or full
                // reconnect from a drop after automatic reconnect ran out.
                if (cancellationToken.IsCancellationRequested)
                {
                    _logger.LogDebug($"Connection closed for {_hubName} due to shutdown");
                }
                else
                {
                    _logger.LogWarning($"Connection closed for {_hubName}. Error: {error?.Message ?? "None"}. Automatic reconnect exhausted.");
                    // Clearing the cached response forces the next token request to negotiate
                    // again.
                    _currentConnectionId = null;
                    _currentNegotiateResponse = null;
                }
                return Task.CompletedTask;
            };

            // Handler for when the underlying SignalR connection is lost and automatic reconnect begins.
            // Does NOT trigger a full negotiate - SignalR's built-in automatic reconnect handles it.
            connection.Reconnecting += error =>
            {
                _logger.LogInformation($"Reconnecting to {_hubName}. Error: {error?.Message ?? "None"}");
                // Cleared so the AccessTokenProvider renegotiates during automatic reconnect
                // instead of reusing a token from before the drop.
                _currentConnectionId = null;
                _currentNegotiateResponse = null;
                return Task.CompletedTask;
            };

            // Handler for when a connection is reestablished via automatic reconnect
            connection.Reconnected += connectionId =>
            {
                // Reconnects count toward the same total as first connects, so Successful can
                // exceed the number of negotiation attempts.
                _successfulConnections++;
                _currentConnectionId = connectionId;
                _logger.LogInformation($"Reconnected to {_hubName}. New ConnectionId: {connectionId}");

                // Call virtual method to allow derived classes to react to the reconnection
                try
                {
                    OnReconnected(connection, connectionId);
                }
                catch (Exception ex)
                {
                    _logger.LogException($"while reconnecting to {_hubName}", ex);
                }
                return Task.CompletedTask;
            };
        }

        /// <summary>
        /// Virtual method called when the underlying SignalR connection is reestablished.
        /// Derived classes can override this to react to the reconnection.
        /// </summary>
        protected virtual void OnReconnected(HubConnection connection, string connectionId)
        {
            _logger.LogDebug($"OnReconnected called for {_hubName}. Handlers persist, no action needed.");
        }

        #endregion

        #region Periodic Connection Check

        /// <summary>
        /// Starts the periodic connection check background task.
        /// </summary>
        private void StartPeriodicConnectionCheck(CancellationToken cancellationToken)
        {
            // Prevents a second check loop after a successful connect while the first is still
            // waiting.
            if (_periodicConnectionCheckTask != null && !_periodicConnectionCheckTask.IsCompleted)
            {
                return; // Already running
            }

            // Linked to the negotiation token, so cancelling _negotiateCts in a full reconnect or
            // StopAsync also ends this loop.
            _periodicCheckCts = CancellationTokenSource.CreateLinkedTokenSource(cancellationToken);
            _periodicConnectionCheckTask = PeriodicConnectionCheck(_periodicCheckCts.Token);
        }

        /// <summary>
        /// Periodic connection check background task.
        /// Checks connection health every 60 seconds and triggers reconnect if needed.
        /// </summary>
        private async Task PeriodicConnectionCheck(CancellationToken cancellationToken)
        {
            _logger.LogDebug($"Periodic connection check started for {_hubName}");

            while (!cancellationToken.IsCancellationRequested)
            {
                try
                {
                    // One check per 60 seconds; a drop is therefore detected up to a minute after
                    // SignalR closes the connection.
                    await Task.Delay(TimeSpan.FromSeconds(PeriodicCheckIntervalSeconds), cancellationToken).ConfigureAwait(false);

                    // Capture state under lock
                    HubConnectionState currentState;
                    lock (_connectionLock)
                    {
                        // A null connection, as after StopAsync or a full reconnect, reads as
                        // Disconnected.
                        currentState = _connection?.State ?? HubConnectionState.Disconnected;
                    }

                    // If disconnected, check preconditions and do full reconnect
                    if (currentState == HubConnectionState.Disconnected)
                    {
                        var preConditionMet = await CheckPreConditionAsync(cancellationToken).ConfigureAwait(false);
                        if (preConditionMet)
                        {
                            // Full reconnect: stop the current negotiation, dispose the stale
                            // connection, and start a fresh negotiation so URL and token are
                            // retrieved together again.
                            _logger.LogWarning($"Periodic check: Connection disconnected for {_hubName}, attempting full reconnect");
                            // This loop exits after the full reconnect, because the new successful
                            // connection starts its own check loop.
                            await FullReconnectAsync(cancellationToken).ConfigureAwait(false);
                            return;
                        }
                        else
                        {
                            _logger.LogDebug($"Periodic check: Disconnected but preconditions not met for {_hubName}");
                        }
                    }
                }
                catch (OperationCanceledException) when (cancellationToken.IsCancellationRequested)
                {
                    break;
                }
                catch (Exception ex)
                {
                    _logger.LogException($"in periodic connection check for {_hubName}", ex);
                }
            }

            _logger.LogDebug($"Periodic connection check stopped for {_hubName}");
        }

        /// <summary>
        /// Full reconnect: cancels the current negotiation and periodic check loops, disposes
        /// the stale connection, then runs a fresh negotiation. Used by the periodic check
        /// when the SignalR connection has dropped to Disconnected.
        /// </summary>
        private async Task FullReconnectAsync(CancellationToken cancellationToken)
        {
            _logger.LogInformation($"Full reconnect initiated for {_hubName}");

            // Cancel current negotiate and periodic check
            _negotiateCts?.Cancel();
            // The negotiation source is replaced below and the periodic check field is cleared,
            // so StopAsync never cancels a disposed source.
            _negotiateCts?.Dispose();

            _periodicCheckCts?.Cancel();
            _periodicCheckCts?.Dispose();
            _periodicCheckCts = null;
            _periodicConnectionCheckTask = null;

            // Dispose old connection
            HubConnection oldConnection;
            lock (_connectionLock)
            {
                oldConnection = _connection;
                _connection = null;
                _currentConnectionId = null;
            }

            if (oldConnection != null)
            {
                try
                {
                    // The old connection is disposed without StopAsync because it is already
                    // Disconnected when this path is reached.
                    await oldConnection.DisposeAsync().ConfigureAwait(false);
                }
                catch (Exception ex)
                {
                    _logger.LogException($"while disposing old connection for {_hubName}", ex);
                }
            }

            // Start new negotiation with fresh URL and token
            _negotiateCts = CancellationTokenSource.CreateLinkedTokenSource(_stoppingToken);
            await RunNegotiationAsync(_negotiateCts.Token).ConfigureAwait(false);
        }

        #endregion

        #region Negotiation

        /// <summary>
        /// Negotiates authentication with the API and returns the negotiate response.
        /// Called before each connection attempt - guarantees URL and token are from the same negotiation.
        /// </summary>
        private async Task<NegotiateResponse> NegotiateAsync(CancellationToken cancellationToken)
        {
            _logger.LogDebug($"Negotiating for {_hubUrl}");

            try
            {
                var authorizationHeader = await _tokenProvider.GetTokenHeaderAsync(cancellationToken).ConfigureAwait(false);
                var tokenHttpRequestMessage = new HttpRequestMessage(HttpMethod.Post, $"{_hubUrl}/negotiate");
                // A null header sends the request unauthenticated rather than failing it.
                if (authorizationHeader != null)
                {
                    tokenHttpRequestMessage.Headers.Authorization = authorizationHeader;
                }
                var response = await _httpClient.SendAsync(tokenHttpRequestMessage, cancellationToken).ConfigureAwait(false);

                if (response.IsSuccessStatusCode)
                {
                    var jsonResponse = await response.Content.ReadAsStringAsync().ConfigureAwait(false);
                    // Missing fields deserialize to null properties; only a null object is
                    // rejected, so Url or AccessToken may still be null.
                    var negotiateResponse = JsonConvert.DeserializeObject<NegotiateResponse>(jsonResponse);

                    if (negotiateResponse == null)
                    {
                        _logger.LogError($"Failed to deserialize negotiate response for {_hubUrl}");
                        return null;
                    }

                    _logger.LogDebug($"Negotiation successful for {_hubUrl}");
                    return negotiateResponse;
                }
                else
                {
                    // Read error response for diagnostics
                    var errorResponse = await response.Content.ReadAsStringAsync().ConfigureAwait(false);
                    // The body is shortened to 200 characters so a large error page does not flood
                    // the log.
                    _logger.LogError($"Negotiation failed for {_hubUrl}: {(int)response.StatusCode} {response.StatusCode} - " +
                        $"{SignalRNegotiationHelper.SummariseNegotiateErrorBody(errorResponse, 200)}. " +
                        SignalRNegotiationHelper.DescribeNegotiationFailure(response.StatusCode));
                    return null;
                }
            }
            catch (OperationCanceledException) when (cancellationToken.IsCancellationRequested)
            {
                _logger.LogDebug($"Negotiation cancelled for {_hubUrl}");
                return null;
            }
            catch (Exception ex)
            {
                _logger.LogException($"while negotiating authentication for {_hubUrl}", ex);
                return null;
            }
        }

        #endregion

        #region Utility Methods

        /// <summary>
        /// Helper method to publish an event to the event aggregator.
        /// </summary>
        protected bool HandleEvent<T>(T eventToHandle)
        {
            _logger.LogDebug($"Received {eventToHandle.GetType().Name} event");
            // The whole event is serialised into the debug log on every message.
            _logger.LogDebug($"Event: {JsonConvert.SerializeObject(eventToHandle)}");
            return _eventAggregator.Publish(eventToHandle);
        }

        /// <summary>
        /// Registers a handler for a SignalR hub method.
        /// </summary>
        protected void On<T1, T2>(HubConnection connection, string methodName, Func<T1, T2> handler)
        {
            _logger.LogDebug($"Registering handler for {methodName} on {_hubName}");

            if (connection != null)
            {
                try
                {
                    // The registration is tied to _disposables, which lives for the service, not
                    // for one connection.
                    _disposables.Add(connection.On<T1, T2>(methodName, handler));
                }
                catch (Exception ex)
                {
                    _logger.LogException($"while registering handler for {methodName} on {_hubName}", ex);
                }
            }
            else
            {
                _logger.LogWarning($"Cannot register handler for {methodName} on {_hubName} - connection is null");
            }
        }

        /// <summary>
        /// Gets the hub URL used by this instance.
        /// </summary>
        public string GetHubUrl() => _hubUrl;

        /// <summary>
        /// Updates the hub URL. This allows the URL to be changed after initialization
        /// (e.g., when switching between regional and cross-tenant hubs).
        /// </summary>
        /// <param name="newHubUrl">The new hub URL</param>
        public void UpdateHubUrl(string newHubUrl)
        {
            _logger.LogInformation($"Updating hub URL for {_hubName} from '{_hubUrl}' to '{newHubUrl}'");
            // Does not touch the live connection; the new URL applies only at the next
            // negotiation.
            _hubUrl = newHubUrl;
        }

        /// <summary>
        /// Resolves a regional API URL for the specified service type from the tenant's cloud config.
        /// </summary>
        internal string ResolveRegionUrl(
            ConfigApi.DTOs.CloudConfigDto cloudConfigDto,
            Cloud.Api.Geo.GeoApiClientExtension.GeoApiServiceUrl baseUrlType)
        {
            // Null is returned both for a missing config and for a region not found in it.
            return cloudConfigDto != null && cloudConfigDto.TryGetRegionUrl(baseUrlType, out var url)
                ? url
                : null;
        }

        #endregion
    }
}
