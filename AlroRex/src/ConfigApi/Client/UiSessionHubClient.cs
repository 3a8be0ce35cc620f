/*
 * Logs each UI session or settings event, then passes a lambda that calls the matching
 * client-interface method to the inherited NotifyAllClients. Lock, release, takeover and
 * settings-applied events each follow this same log-then-notify path, and the only state is the
 * logger.
 */
using AlroRex.ConfigApi.Client.Interfaces;
using AlroRex.ConfigApi.Server;
using AlroRex.Events;
using AlroRex.Factories;
using velveren.Logger;
using velveren.Logger.Extensions;

namespace AlroRex.ConfigApi.Client;

/// <summary>
/// Server-side SignalR client for broadcasting UI session and settings events to all
/// connected clients.
/// </summary>
public class UiSessionHubClient : BaseHubClient<UiSessionHub, IUiSessionHubClient>
{
    private readonly VelverenLogger _logger;

    public UiSessionHubClient(ILoggerFactory loggerFactory)
    {
        _logger = loggerFactory.CreateInstance("UiSessionHubClient");
    }

    public virtual void NotifySessionLocked(UiSessionLockedEvent sessionEvent)
    {
        // A null Session logs blank user and machine names instead of throwing.
        _logger.LogDebug($"Broadcasting SessionLocked for {sessionEvent.Session?.UserName} on {sessionEvent.Session?.MachineName}");
        NotifyAllClients(client => client.SessionLocked(sessionEvent));
    }

    public virtual void NotifySessionReleased(UiSessionReleasedEvent sessionEvent)
    {
        _logger.LogInformation($"Broadcasting SessionReleased for {sessionEvent.PreviousSession?.UserName} on {sessionEvent.PreviousSession?.MachineName}");
        NotifyAllClients(client => client.SessionReleased(sessionEvent));
    }

    public virtual void NotifySessionTakenOver(UiSessionTakenOverEvent sessionEvent)
    {
        _logger.LogInformation($"Broadcasting SessionTakenOver (evicted: {sessionEvent.PreviousSession?.UserName}, new: {sessionEvent.NewSession?.UserName})");
        NotifyAllClients(client => client.SessionTakenOver(sessionEvent));
    }

    public virtual void NotifySettingsApplied(UiSettingsAppliedEvent settingsEvent)
    {
        // Every access here is null-conditional, so even a null event still logs; a missing origin
        // session shows "(none)", and a null Changes list shows "0 field(s) changed".
        _logger.LogInformation($"Broadcasting SettingsApplied from {settingsEvent?.Settings?.UserName} on {settingsEvent?.Settings?.MachineName} " +
            $"(origin session: {settingsEvent?.Settings?.OriginSessionId ?? "(none)"}, {settingsEvent?.Settings?.Changes?.Count ?? 0} field(s) changed)");
        // The same settingsEvent reference is forwarded unchanged, even when it is null.
        NotifyAllClients(client => client.SettingsApplied(settingsEvent));
    }
}
