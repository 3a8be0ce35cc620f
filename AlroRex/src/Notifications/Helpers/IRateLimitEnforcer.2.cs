/*
 * Declares a rate limiter: ask how long to wait, and record a sent message, each optionally at a
 * given time.
 */
using System;

namespace AlroRex.Notifications.Helpers
{
    public interface IRateLimitEnforcer
    {
        TimeSpan GetDelay();
        TimeSpan GetDelay(DateTime time);
        void MessageSent();
        void MessageSent(DateTime time);
    }
}
