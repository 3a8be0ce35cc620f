/*
 * Immutable pair: the most messages allowed within one time window of the given length.
 */
using System;

namespace AlroRex.Notifications.Helpers
{
    public class RateLimitThreshold
    {
        public RateLimitThreshold(TimeSpan period, int maxAllowedRequests)
        {
            Period = period;
            MaxAllowedRequests = maxAllowedRequests;
        }

        public int MaxAllowedRequests { get; }
        public TimeSpan Period { get; }
    }
}
