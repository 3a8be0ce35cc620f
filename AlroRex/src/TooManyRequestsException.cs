/*
 * Signals a rate-limited request and carries a retry delay when one is known.
 */
using System;

namespace AlroRex
{
    public class TooManyRequestsException : Exception
    {
        public TooManyRequestsException(TimeSpan? retryAfter)
        {
            RetryAfter = retryAfter;
        }

        public TimeSpan? RetryAfter { get; }
    }
}
