using TordeNia.Resiliency;

namespace AlroRex.Resiliency
{
    /// <summary>
    /// The three outcomes the drainer acts on: complete the row, retry it with back-off, or
    /// dead-letter it at once.
    /// </summary>
    public enum InboxProcessOutcome
    {
        Completed,          // success — drainer marks Completed
        RetryableFailure,   // back off, retry
        PermanentFailure    // dead-letter immediately
    }
}
