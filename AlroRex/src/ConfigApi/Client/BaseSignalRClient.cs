/*
 * Runs as a hosted background service that negotiates a SignalR hub connection to the config API
 * and keeps it alive. The constructor resolves the hub URL. ExecuteAsync then runs
 * RunNegotiationAsync, which goes through these steps: it POSTs negotiate through
 * SignalRNegotiationHelper, builds a HubConnection from the returned URL and token, wires the
 * logging and restore handlers, starts the connection, calls the subclass's OnConnected and starts
 * a periodic check that restarts a disconnected connection. StopAsync cancels both token sources
 * and then disposes the connection and _disposables. Repeated connection log lines pass through
 * LogThrottle so they appear at most once per interval.
 */
using System;
using System.Net;
using System.Net.Http;
using System.Net.Http.Headers;
using System.Threading;
using System.Threading.Tasks;
using velveren.Logger;
using velveren.Logger.Extensions;
using AlroRex.Events;
using AlroRex.Factories;
using Microsoft.AspNet.SignalR.Client;
using Microsoft.Extensions.Hosting;
using Newtonsoft.Json;
using AlroRex.Services;
using TallaLin.Interfaces;

namespace AlroRex.ConfigApi.Client
{
    /// <summary>
    /// Subclasses pass the hub name and implement OnConnected, which runs after Start has
    /// completed, so _connection and _hub are set by then.
    /// </summary>
    public abstract class BaseSignalRClient : BackgroundService
    {
        /// <summary>
        /// Serves both as the wait between failed negotiation attempts and as the period of the
        /// disconnected-connection check.
        /// </summary>
        private const int DelayBetweenRetriesInSeconds = 30;
        private const int ConnectionLogThrottleSeconds = 300;

        /// <summary>
        /// Each message kind has its own throttle so one noisy message cannot hide another. Each
        /// throttle lets one line through per 300 seconds.
        /// </summary>
        private readonly LogThrottle _stateChangeLogThrottle = new LogThrottle(TimeSpan.FromSeconds(ConnectionLogThrottleSeconds));
        private readonly LogThrottle _reconnectingLogThrottle = new LogThrottle(TimeSpan.FromSeconds(ConnectionLogThrottleSeconds));
        private readonly LogThrottle _periodicCheckLogThrottle = new LogThrottle(TimeSpan.FromSeconds(ConnectionLogThrottleSeconds));

        protected readonly VelverenLogger _logger;
        protected readonly HttpClient _httpClient;
        /// <summary>
        /// Replaced by each successful negotiation and set to null by StopAsync.
        /// </summary>
        protected HubConnection _connection;
        protected IHubProxy _hub;
        protected readonly IEventAggregator _eventAggregator;
        protected readonly CompositeDisposable _disposables = new CompositeDisposable();
        private readonly string _hubName;
        /// <summary>
        /// Not readonly because NegotiateAsync overwrites it with the URL that was actually used.
        /// After an HTTP fallback, later negotiations and the resolution of relative connect URLs
        /// use the HTTP form.
        /// </summary>
        private string _hubUrl;
        private Task _periodicConnectionCheckTask;
        /// <summary>
        /// Linked to the negotiation token, so stopping the host or calling StopAsync ends the
        /// check loop.
        /// </summary>
        private CancellationTokenSource _periodicCheckCts;
        private CancellationTokenSource _negotiateCts;

        protected BaseSignalRClient(IRegistry registryProvider, string hubName, HttpClient httpClient, IEventAggregator eventAggregator, ILoggerFactory loggerFactory = null)
        {
            // The logger factory is optional, and every log call uses ?., so a null factory turns
            // logging off instead of failing.
            _logger = loggerFactory?.CreateInstance(GetType().Name);
            _httpClient = httpClient;
            _eventAggregator = eventAggregator;
            _hubName = hubName;
            bool serviceInstalledLocally;
            string host;
            int port;
            string scheme;
            Services.HttpClientExtensions.ResolveConfigApiEndpoint(registryProvider, out serviceInstalledLocally, out scheme, out host, out port);
            _hubUrl = SignalRNegotiationHelper.BuildHubUrl(serviceInstalledLocally, host, port);
            _logger?.LogDebug(GetType().Name + " resolved hub URL to " + _hubUrl);
        }

        /// <summary>
        /// Negotiation loops until it connects or is cancelled. The method then idles in one-second
        /// polls of stoppingToken, so the service stays running while the connection and the
        /// periodic check work on their own.
        /// </summary>
        protected override async Task ExecuteAsync(CancellationToken stoppingToken)
        {
            string implementingClass = GetType().Name;
            stoppingToken.Register(() => _logger?.LogDebug("Cancellation requested for " + implementingClass));
            _logger?.LogDebug(implementingClass + " is starting.");
            _logger?.LogDebug("Connecting to " + _hubName + " at " + _hubUrl);
            // A separate linked source lets StopAsync cancel negotiation even when the host token
            // is not cancelled.
            _negotiateCts = CancellationTokenSource.CreateLinkedTokenSource(stoppingToken);
            await RunNegotiationAsync(_negotiateCts.Token).ConfigureAwait(false);
            while (!stoppingToken.IsCancellationRequested)
            {
                await Task.Delay(1000, stoppingToken).ConfigureAwait(false);
            }
            _logger?.LogDebug(implementingClass + " is stopping");
        }

        public override async Task StopAsync(CancellationToken cancellationToken)
        {
            // Both loops are cancelled before the connection is disposed, so neither starts new
            // work on it.
            _negotiateCts?.Cancel();
            _negotiateCts?.Dispose();
            _negotiateCts = null;
            _periodicCheckCts?.Cancel();
            _periodicCheckCts?.Dispose();
            _periodicCheckCts = null;
            if (_connection != null)
            {
                _connection.Dispose();
                _connection = null;
            }
            _disposables.Dispose();
            await base.StopAsync(cancellationToken);
        }

        /// <summary>
        /// Retries every 30 seconds until negotiation and Start succeed or the token is cancelled.
        /// The break after success means one run creates one working connection.
        /// </summary>
        private async Task RunNegotiationAsync(CancellationToken cancellationToken)
        {
            while (!cancellationToken.IsCancellationRequested)
            {
                try
                {
                    NegotiateResponse response = await NegotiateAsync(cancellationToken).ConfigureAwait(false);
                    if (response != null)
                    {
                        string connectUrl = response.Url;
                        // A relative connect URL is resolved against the hub URL.
                        if (!Uri.IsWellFormedUriString(connectUrl, UriKind.Absolute))
                        {
                            connectUrl = new Uri(new Uri(_hubUrl), connectUrl).ToString();
                        }
                        Uri serverUri = new Uri(connectUrl);
                        // The connection takes the URL without its query string and the query string separately.
                        string query = serverUri.Query.TrimStart('?');
                        string serverUrl = serverUri.GetLeftPart(UriPartial.Path);
                        // Passing false for useDefaultUrl keeps serverUrl exactly as negotiated
                        // instead of appending the client's default path.
                        _connection = new HubConnection(serverUrl, query, false);

                        // The bearer header is added only when negotiate returned a token, and the
                        // query string is passed along as well.
                        if (!string.IsNullOrEmpty(response.AccessToken))
                        {
                            _connection.Headers.Add("Authorization", "Bearer " + response.AccessToken);
                        }

                        // Also sends the credentials of the current security context, for servers
                        // that use integrated authentication.
                        _connection.Credentials = CredentialCache.DefaultCredentials;

                        _logger?.LogDebug("Connecting to SignalR Hub at " + connectUrl);
                        _hub = _connection.CreateHubProxy(_hubName);
                        _logger?.LogDebug("Created  Hub Proxy for " + _hubName + ": " + _connection.Url);
                        // Handlers are attached before Start, so transitions made during the first
                        // start are seen too.
                        _connection.Error += (ex) =>
                        {
                            _logger?.LogException("with the SignalR connection in " + _hubName, ex);
                        };

                        _connection.Reconnecting += () =>
                        {
                            if (_reconnectingLogThrottle.ShouldLog(out int suppressed))
                            {
                                _logger?.LogDebug(suppressed > 0
                                    ? string.Format("Reconnecting in {0} (suppressed {1} similar messages in the last {2}s)",
                                        _hubName, suppressed, ConnectionLogThrottleSeconds)
                                    : "Reconnecting in " + _hubName);
                            }
                        };
                        _connection.Closed += () => { _logger?.LogDebug("Connection closed in " + _hubName + "."); };
                        _connection.StateChanged += (StateChange state) =>
                        {
                            // Fires on any entry into Connected, including the initial Connecting
                            // to Connected during Start, not only after reconnects. The catch
                            // keeps a failing override from escaping the SignalR event handler.
                            if (state.OldState != ConnectionState.Connected && state.NewState == ConnectionState.Connected)
                            {
                                try
                                {
                                    OnHubConnectionRestored();
                                }
                                catch (Exception ex)
                                {
                                    _logger?.LogException(
                                        "while handling a restored connection to " + _hubName, ex);
                                }
                            }

                            // Connected<->Reconnecting transitions are routine while reconnecting, so they
                            // are logged throttled. All other transitions are logged every time.
                            bool isReconnectTransition =
                                (state.OldState == ConnectionState.Connected && state.NewState == ConnectionState.Reconnecting) ||
                                (state.OldState == ConnectionState.Reconnecting && state.NewState == ConnectionState.Connected);

                            if (!isReconnectTransition)
                            {
                                _logger?.LogDebug(string.Format("Connection state changed in {0}: {1} -> {2}",
                                    _hubName, state.OldState, state.NewState));
                                return;
                            }

                            // With the 300-second interval, a Reconnecting to Connected change at
                            // 0s is logged. Changes at 10s and 20s are suppressed. A change at
                            // 305s is logged with "suppressed 2".
                            if (_stateChangeLogThrottle.ShouldLog(out int suppressed))
                            {
                                _logger?.LogDebug(suppressed > 0
                                    ? string.Format("Connection state changed in {0}: {1} -> {2} (suppressed {3} similar messages in the last {4}s)",
                                        _hubName, state.OldState, state.NewState, suppressed, ConnectionLogThrottleSeconds)
                                    : string.Format("Connection state changed in {0}: {1} -> {2}",
                                        _hubName, state.OldState, state.NewState));
                            }
                        };
                        // If Start throws, the catch logs the error and the next pass negotiates
                        // again and builds a new connection object.
                        await _connection.Start();
                        _logger?.LogDebug("Client has connected to the Hub.");
                        OnConnected();
                        // The check gets the negotiation token, so StopAsync's cancel of
                        // _negotiateCts also ends it through the link.
                        StartPeriodicConnectionCheck(cancellationToken);
                        break;
                    }
                    // Reached when NegotiateAsync returned null for a non-success status.
                    _logger?.LogError("Failed to negotiate for " + _hubUrl);
                }
                catch (Exception ex)
                {
                    _logger?.LogException("with SignalR when connecting to Hub", ex);
                }
                // A fixed 30-second wait with no growing backoff. Cancellation during the wait
                // throws out of the loop.
                await Task.Delay(DelayBetweenRetriesInSeconds * 1000, cancellationToken).ConfigureAwait(false);
            }
        }

        /// <summary>
        /// Optional hook for subclasses that must redo work when the connection returns, and does
        /// nothing by default.
        /// </summary>
        protected virtual void OnHubConnectionRestored()
        {
        }

        private void StartPeriodicConnectionCheck(CancellationToken cancellationToken)
        {
            // Keeps at most one check loop. A new one starts only if none exists or the previous
            // one has finished.
            if (_periodicConnectionCheckTask == null || _periodicConnectionCheckTask.IsCompleted)
            {
                _periodicCheckCts = CancellationTokenSource.CreateLinkedTokenSource(cancellationToken);
                _periodicConnectionCheckTask = PeriodicConnectionCheck(_periodicCheckCts.Token);
            }
        }

        /// <summary>
        /// Restarts the same HubConnection without negotiating again, so the original query string
        /// and bearer header are reused.
        /// </summary>
        private async Task PeriodicConnectionCheck(CancellationToken cancellationToken)
        {
            while (!cancellationToken.IsCancellationRequested)
            {
                await Task.Delay(DelayBetweenRetriesInSeconds * 1000, cancellationToken).ConfigureAwait(false);

                // Only Disconnected triggers a restart. Connecting and Reconnecting are left to
                // the SignalR client's own handling.
                if (_connection.State == ConnectionState.Disconnected)
                {
                    if (_periodicCheckLogThrottle.ShouldLog(out int suppressed))
                    {
                        _logger?.LogWarning(suppressed > 0
                            ? string.Format("Periodic check: Connection is in a disconnected state. Attempting to reconnect to {0} (suppressed {1} similar messages in the last {2}s)",
                                _hubName, suppressed, ConnectionLogThrottleSeconds)
                            : "Periodic check: Connection is in a disconnected state. Attempting to reconnect to " + _hubName);
                    }

                    try
                    {
                        await _connection.Start().ConfigureAwait(false);
                    }
                    catch (Exception ex)
                    {
                        _logger?.LogException("Failed to reconnect to " + _hubName, ex);
                    }
                }
            }
        }

        /// <summary>
        /// Exceptions other than an HTTPS handshake failure propagate to RunNegotiationAsync's
        /// catch, which logs them and retries.
        /// </summary>
        private async Task<NegotiateResponse> NegotiateAsync(CancellationToken cancellationToken)
        {
            SignalRNegotiationHelper.NegotiateOutcome outcome =
                await SignalRNegotiationHelper.PostNegotiateWithFallbackAsync(
                    _httpClient, _hubUrl,
                    (fromUrl, toUrl) =>
                        _logger?.LogWarning("HTTPS handshake failed negotiating " + _hubName + " at " + fromUrl + "; the server appears to serve HTTP on this port. Falling back to " + toUrl + "."),
                    cancellationToken).ConfigureAwait(false);

            // Stored even on failure, so once a fallback has happened every later attempt goes
            // straight to HTTP.
            _hubUrl = outcome.HubUrl;
            HttpResponseMessage negotiateResponse = outcome.Response;
            if (negotiateResponse.IsSuccessStatusCode)
            {
                string body = await negotiateResponse.Content.ReadAsStringAsync().ConfigureAwait(false);
                // The body is expected as JSON with Url and AccessToken properties. Json.NET
                // matches property names case-insensitively by default.
                NegotiateResponse result = JsonConvert.DeserializeObject<NegotiateResponse>(body);
                _logger?.LogDebug("Negotiated new token for " + _hubUrl);
                return result;
            }
            _logger?.LogError("Failed to negotiate token for " + _hubUrl + ": " + negotiateResponse.ReasonPhrase);
            // A null return makes the caller log a failure and wait before retrying.
            return null;
        }

        /// <summary>
        /// Rate-limits a recurring log line: lets the first occurrence per interval through and
        /// reports how many were suppressed since.
        /// </summary>
        private sealed class LogThrottle
        {
            private readonly TimeSpan _interval;
            private readonly object _lock = new object();
            /// <summary>
            /// MinValue makes the first ShouldLog call always pass, because the elapsed time
            /// exceeds any interval.
            /// </summary>
            private DateTime _lastLogUtc = DateTime.MinValue;
            /// <summary>
            /// Counts calls rejected since the last passed call and is reset whenever one passes.
            /// </summary>
            private int _suppressedCount;

            public LogThrottle(TimeSpan interval)
            {
                _interval = interval;
            }

            /// <summary>
            /// Returns true if the caller should emit its log line now. When true, <paramref name="suppressedSinceLast"/>
            /// holds how many occurrences were suppressed since the previous emission.
            /// </summary>
            public bool ShouldLog(out int suppressedSinceLast)
            {
                // The lock makes the read, compare and update one step when event handlers and the
                // check loop call at overlapping times.
                lock (_lock)
                {
                    DateTime now = DateTime.UtcNow;
                    // With a 300-second interval, a call 299 seconds after the last passed one is
                    // rejected and counted. A call at 300 seconds or later passes and reports the
                    // count.
                    if (now - _lastLogUtc >= _interval)
                    {
                        suppressedSinceLast = _suppressedCount;
                        _suppressedCount = 0;
                        _lastLogUtc = now;
                        return true;
                    }
                    _suppressedCount++;
                    suppressedSinceLast = 0;
                    return false;
                }
            }
        }

        /// <summary>
        /// Logs the runtime type name and the JSON form of the event, then publishes it to the
        /// event aggregator for other listeners.
        /// </summary>
        protected void HandleEvent<T>(T eventToHandle)
        {
            _logger?.LogDebug("Received " + eventToHandle.GetType().Name + " event");
            _logger?.LogDebug("Event: " + JsonConvert.SerializeObject(eventToHandle));
            _eventAggregator.Publish(eventToHandle);
        }

        /// <summary>
        /// Holds the negotiate reply. Url may be absolute or relative to the hub URL.
        /// </summary>
        private sealed class NegotiateResponse
        {
            public string Url { get; set; }
            public string AccessToken { get; set; }
        }

        /// <summary>
        /// Called once per successful negotiation, after Start and before the periodic check
        /// begins.
        /// </summary>
        protected abstract void OnConnected();
    }
}
