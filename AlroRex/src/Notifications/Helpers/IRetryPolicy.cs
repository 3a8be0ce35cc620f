/*
 * Stateful retry contract: a caller checks ShouldRetry, waits GetDelay, then raises or resets the
 * count.
 */
using System;

namespace AlroRex.Notifications.Helpers
{
    public interface IRetryPolicy
    {
        TimeSpan GetDelay(TimeSpan? delay);

        void IncrementRetryCount();

        void ResetRetryCount();

        bool ShouldRetry(Exception ex);
    }
}
