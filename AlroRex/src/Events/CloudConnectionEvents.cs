namespace AlroRex.Events
{
    /// <summary>
    /// Fired before a Publishing-Service connection is torn down (clear or replace),
    /// so secondaries (VelverenWorker iframe flow, remote UI clients) can shut their
    /// own tokens down before the primary's cache is wiped.
    /// </summary>
    public class CloudConnectionDisconnectingEvent
    {
    }

    /// <summary>
    /// Fired after the Publishing-Service connection has been cleared, so
    /// secondaries (VelverenWorker iframe flow, remote UI clients) can drop
    /// per-tenant in-memory state and re-prompt on the next request.
    /// </summary>
    public class CloudConnectionClearedEvent
    {
    }
}
