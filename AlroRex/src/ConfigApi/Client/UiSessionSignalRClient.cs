using Microsoft.AspNet.SignalR.Client;
using AlroRex.Events;
using AlroRex.Factories;
using TallaLin.Interfaces;
using velveren.Logger.Extensions;
using System.Net.Http;

namespace AlroRex.ConfigApi.Client;

/// <summary>
/// Client-side SignalR client for receiving UI session events pushed from the VELVEREN Service.
/// </summary>
public class UiSessionSignalRClient : BaseSignalRClient
{
    private string _sessionId;
    // Pushed events are handled off the SignalR callback thread, one at a time and in arrival order.
    private readonly OrderedBackgroundDispatcher _dispatcher;

    public UiSessionSignalRClient(
        HttpClient httpClient,
        IEventAggregator eventAggregator,
        IRegistry registryProvider,
        ILoggerFactory loggerFactory) : base(registryProvider, "UiSessionHub", httpClient, eventAggregator, loggerFactory)
    {
        // Failures in pushed-event handling are only logged, so one bad event does not stop later
        // events from being handled.
        _dispatcher = new OrderedBackgroundDispatcher(ex => _logger?.LogException("while handling a pushed UI-session event off the SignalR callback thread", ex, ""));
    }

    /// <summary>
    /// Registers this GUI instance's session ID with the hub for targeted messaging.
    /// </summary>
    public void RegisterSession(string sessionId)
    {
        _sessionId = sessionId;

        // With no hub yet, the ID is only stored; OnConnected sends it once the connection exists.
        if (_hub != null)
        {
            _logger?.LogDebug($"Registering session {sessionId} with hub");
            _hub.Invoke("RegisterSession", sessionId);
        }
        else
        {
            _logger?.LogWarning($"Hub not connected, deferring registration for session {sessionId}");
        }
    }

    protected override void OnConnected()
    {
        // Every handler goes through DispatchEvent so handling runs on the dispatcher, keeping
        // events in arrival order across all four event types.
        _disposables.Add(_hub.On<UiSessionLockedEvent>("SessionLocked", (e) => DispatchEvent(e)));
        _disposables.Add(_hub.On<UiSessionReleasedEvent>("SessionReleased", (e) => DispatchEvent(e)));
        _disposables.Add(_hub.On<UiSessionTakenOverEvent>("SessionTakenOver", (e) => DispatchEvent(e)));
        _disposables.Add(_hub.On<UiSettingsAppliedEvent>("SettingsApplied", (e) => DispatchEvent(e)));

        // Ensure registration if already set (reconnection scenario)
        if (!string.IsNullOrEmpty(_sessionId))
        {
            // Runs on every connect, so a reconnect re-registers the stored session; an empty or
            // null ID is never sent.
            _hub.Invoke("RegisterSession", _sessionId);
        }
    }

    private void DispatchEvent<T>(T eventToHandle)
    {
        // The lambda captures this event value, so each queued item handles its own event even
        // while more arrive.
        _dispatcher.Enqueue(() => HandleEvent(eventToHandle));
    }
}
