namespace AlroRex.Repositories.Interfaces
{
    /// <summary>
    /// Outcome of receiving an item into the inbox.
    /// <c>Duplicate</c> is the "first write wins" case — same business key
    /// already filed. Callers can distinguish Accepted (new work)
    /// from Resurrected (old work brought back).
    /// </summary>
    public enum InboxAcceptResult
    {
        /// <summary>Something went wrong — disk write failed, key invalid, etc.</summary>
        Failed,
        /// <summary>Fresh row, enqueued.</summary>
        Accepted,
        /// <summary>An active or completed row already existed. No-op by contract.</summary>
        Duplicate,
        /// <summary>An abandoned row was moved back to active for retry.</summary>
        Resurrected
    }
}
