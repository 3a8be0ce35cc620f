/*
 * Slack policy that retries only TooManyRequestsException, up to a fixed count, and waits for
 * whatever delay the caller passes in.
 */
using Polly;
using System;

namespace AlroRex.Notifications.Helpers
{
    public class SlackRetryPolicy : IRetryPolicy
    {
        private readonly int _maxRetry;

        private int _retryCount;

        internal SlackRetryPolicy(int maxRetry)
        {
            _maxRetry = maxRetry;
        }

        /// <summary>
        /// A null delay falls back to one second.
        /// </summary>
        public TimeSpan GetDelay(TimeSpan? delay) => delay.HasValue ? delay.Value : TimeSpan.FromSeconds(1);

        public void IncrementRetryCount()
        {
            _retryCount++;
        }

        public void ResetRetryCount()
        {
            _retryCount = 0;
        }

        public bool ShouldRetry(Exception ex)
        {
            // With the factory's limit of 4, counts 0 to 3 return true; this method never changes
            // the count itself.
            if (ex is TooManyRequestsException && _retryCount < _maxRetry)
            {
                return true;
            }

            return false;
        }
    }
}
