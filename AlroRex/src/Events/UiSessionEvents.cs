using AlroRex.ConfigApi.DTOs;

namespace AlroRex.Events
{
    /// <summary>
    /// Raised when a UI client successfully acquires the UI session lock.
    /// </summary>
    public class UiSessionLockedEvent
    {
        /// <summary>
        /// Details of the session that now holds the lock.
        /// </summary>
        public UiSessionInfo Session { get; set; }
    }

    /// <summary>
    /// Raised when a UI client releases the UI session lock.
    /// </summary>
    public class UiSessionReleasedEvent
    {
        /// <summary>
        /// The session that held the lock before it was released.
        /// </summary>
        public UiSessionInfo PreviousSession { get; set; }
    }

    /// <summary>
    /// Raised when one UI client takes over the session from another.
    /// </summary>
    public class UiSessionTakenOverEvent
    {
        /// <summary>
        /// PreviousSession lost the lock, and NewSession now holds it.
        /// </summary>
        public UiSessionInfo PreviousSession { get; set; }
        public UiSessionInfo NewSession { get; set; }
    }
}
