using System;

namespace AlroRex.Notifications.Helpers
{
    /// <summary>
    /// Callers should wait for the GetDelay result before sending, then call MessageSent so the
    /// send is counted.
    /// </summary>
    public interface IRateLimitEnforcer
    {
        /// <summary>
        /// Gets the delay based on a given time.
        /// </summary>
        TimeSpan GetDelay(DateTime time);

        /// <summary>
        /// Gets the delay based on current time.
        /// </summary>
        TimeSpan GetDelay();

        /// <summary>
        /// Lets the Rate Limit Enforcer know that the message has been sent at a given time.
        /// </summary>
        void MessageSent(DateTime time);

        /// <summary>
        /// Lets the Rate Limit Enforcer know that the message has been sent now.
        /// </summary>
        void MessageSent();
    }
}
