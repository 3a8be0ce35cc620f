/*
 * Decides whether a failed HTTP call should be retried and how long to wait before the next
 * attempt. A caller picks a Standard or Poll profile and checks the status with IsRetryableStatus.
 * It then passes the value from GetRetryAfter into GetDelay, and stops after GetMaxAttempts
 * attempts. The Poll profile lowers both the attempt count and every wait.
 */
using System;
using System.Net.Http;

namespace AlroRex.Intune
{
    internal static class GraphRetryPolicy
    {
        /// <summary>
        /// Cap on computed exponential backoff in the Standard profile. It is first reached at
        /// attempt 6, since 2^6 = 64 seconds.
        /// </summary>
        public static readonly TimeSpan MaxBackoffDelay = TimeSpan.FromSeconds(60);
        /// <summary>
        /// Cap on a server-supplied Retry-After wait in the Standard profile, so a large header
        /// value cannot hold a call for more than five minutes.
        /// </summary>
        public static readonly TimeSpan MaxRetryAfterDelay = TimeSpan.FromMinutes(5);
        public const int MaxAttempts = 5;

        // Poll profile: 2 attempts (initial + 1 retry) with the per-attempt wait capped at 10s.
        public static readonly TimeSpan PollMaxDelay = TimeSpan.FromSeconds(10);
        public const int PollMaxAttempts = 2;

        /// <summary>
        /// Shared by all callers, and System.Random is not thread-safe, so every read goes through
        /// _jitterLock.
        /// </summary>
        private static readonly Random _jitter = new Random();
        private static readonly object _jitterLock = new object();

        public enum RetryProfile
        {
            Standard,
            Poll
        }

        public static int GetMaxAttempts(RetryProfile profile)
        {
            return profile == RetryProfile.Poll ? PollMaxAttempts : MaxAttempts;
        }

        public static bool IsRetryableStatus(int status)
        {
            switch (status)
            {
                case 408: // request timeout
                case 412: // precondition failed
                case 429: // throttled
                case 500: // internal server error
                case 502: // bad gateway
                case 503: // service unavailable
                case 504: // gateway timeout
                    return true;
                default:
                    return false;
            }
        }

        public static TimeSpan GetDelay(TimeSpan? retryAfter, int attempt)
        {
            return GetDelay(retryAfter, attempt, RetryProfile.Standard);
        }

        public static TimeSpan GetDelay(TimeSpan? retryAfter, int attempt, RetryProfile profile)
        {
            TimeSpan retryAfterCap = profile == RetryProfile.Poll ? PollMaxDelay : MaxRetryAfterDelay;
            TimeSpan backoffCap = profile == RetryProfile.Poll ? PollMaxDelay : MaxBackoffDelay;

            // A positive server hint takes priority over computed backoff, and is clamped to the
            // profile cap. A null, zero or negative value falls through to the exponential
            // formula.
            if (retryAfter.HasValue && retryAfter.Value > TimeSpan.Zero)
            {
                return retryAfter.Value > retryAfterCap ? retryAfterCap : retryAfter.Value;
            }

            double jitter;
            lock (_jitterLock)
            {
                jitter = _jitter.NextDouble();
            }

            // Example: attempt 3 gives 8 plus jitter in [0,1), so from 8 to just under 9 seconds.
            // In the Poll profile, attempt 4 gives at least 16 and is cut to 10 seconds.
            double calculated = Math.Pow(2, attempt) + jitter;
            TimeSpan backoff = TimeSpan.FromSeconds(calculated);
            return backoff > backoffCap ? backoffCap : backoff;
        }

        public static TimeSpan? GetRetryAfter(HttpResponseMessage response)
        {
            var retryAfter = response?.Headers?.RetryAfter;
            if (retryAfter != null)
            {
                // A zero or negative delta is ignored, and the absolute Date form is tried next.
                if (retryAfter.Delta.HasValue && retryAfter.Delta.Value > TimeSpan.Zero)
                {
                    return retryAfter.Delta.Value;
                }
                if (retryAfter.Date.HasValue)
                {
                    // An absolute date becomes a wait relative to now. A date already past yields
                    // null, so GetDelay falls back to backoff.
                    TimeSpan delta = retryAfter.Date.Value - DateTimeOffset.UtcNow;
                    if (delta > TimeSpan.Zero)
                    {
                        return delta;
                    }
                }
            }
            return null;
        }
    }
}
