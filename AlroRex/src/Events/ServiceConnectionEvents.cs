namespace AlroRex.Events
{
    /// <summary>
    /// Fired by ServiceGatewayClient after a connection loss has been
    /// recovered (debounce window expired with no fresh disconnect, verify
    /// call succeeded, UiSessionAcquire succeeded). Subscribers: rehydrate
    /// dependent UI state — e.g. the publish-content pad's local-content
    /// dropdowns, which were emptied during the disconnect window.
    /// </summary>
    public class ServiceReconnectedEvent
    {
    }

    /// <summary>
    /// Fired by ServiceGatewayClient at the start of a daemon-driven
    /// restart -- before the gateway aborts its SignalR connection so
    /// the daemon can exit. UI subscribers should switch into
    /// "reconnecting" mode (disconnect timer off, status tile shows
    /// the spinner) so the brief -- sometimes 30s+, sometimes longer
    /// on the self-update path -- restart window doesn't surface as
    /// a sign-in prompt.
    /// </summary>
    public class ServiceRestartStartingEvent
    {
    }
}
