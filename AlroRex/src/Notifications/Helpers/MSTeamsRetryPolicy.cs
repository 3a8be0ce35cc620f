using Polly;
using System;
namespace AlroRex.Notifications.Helpers
{
    public class MSTeamsRetryPolicy : IRetryPolicy
    {
        private readonly TimeSpan _maxDelay;
        private readonly int _maxRetry;
        private readonly TimeSpan _minDelay;

        private int _retryCount;


        internal MSTeamsRetryPolicy(TimeSpan minDelay, TimeSpan maxDelay, int maxRetry)
        {
            _minDelay = minDelay;
            _maxDelay = maxDelay;
            _maxRetry = maxRetry;
        }

        /// <summary>
        /// Grows linearly with the retry count and is clamped between the minimum and maximum
        /// delay.
        /// </summary>
        public TimeSpan GetDelay(TimeSpan? delay)
        {
            try
            {
                // With the factory's 4 s, 604 s and 5 retries this gives 4 + 120 s per retry: 4 s
                // at count 0, 124 s at 1, 604 s at 5. The delay argument is ignored.
                return TimeSpan.FromTicks(Math.Min(_maxDelay.Ticks, Math.Max(_minDelay.Ticks, _minDelay.Ticks + ((_maxDelay.Ticks - _minDelay.Ticks) * _retryCount / _maxRetry))));
            }
            catch
            {
                return TimeSpan.FromSeconds(_retryCount);
            }
        }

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
            // Only HTTP 429 is retried: the uploader reports it as TooManyRequestsException, other
            // senders with "429" in the message. The count must be raised by the caller, or this
            // keeps returning true.
            if ((ex is AlroRex.TooManyRequestsException || ex.Message.Contains("429")) && _retryCount < _maxRetry)
            {
                return true; ;
            }

            return false;
        }
    }
}
