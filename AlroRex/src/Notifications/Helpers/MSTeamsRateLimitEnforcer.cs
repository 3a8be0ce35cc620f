/*
 * Tracks when messages were sent and works out how long a sender must wait so that no configured
 * window, such as "at most N messages per period", is exceeded. Callers ask GetDelay before
 * sending and report each send through MessageSent, which records the time in a queue and drops
 * entries older than the longest window. GetDelay checks the windows from shortest to longest; the
 * first window already holding its maximum count decides the delay. That delay runs until the
 * oldest send inside that window leaves it.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using velveren.Logger;
using velveren.Logger.Extensions;

namespace AlroRex.Notifications.Helpers
{
    /// <summary>
    /// This class enforces rate limiting for Microsoft Teams messaging.
    /// </summary>
    public class MSTeamsRateLimitEnforcer : IRateLimitEnforcer
    {
        private readonly TimeSpan _maxThreshold;
        private readonly VelverenLogger _logger;
        /// <summary>
        /// Send times in the order MessageSent received them. Pruning only looks at the front, so
        /// the pruning relies on callers reporting sends in non-decreasing time order.
        /// </summary>
        private readonly Queue<DateTime> _sentHistory = new Queue<DateTime>();
        private readonly List<RateLimitThreshold> _thresholds = new List<RateLimitThreshold>();

        /// <summary>
        /// Internal, so code in this assembly can build one with custom thresholds. The others use
        /// RateLimitEnforcerFactory.
        /// </summary>
        internal MSTeamsRateLimitEnforcer(List<RateLimitThreshold> thresholds, VelverenLogger logger = null)
        {
            if (thresholds == null) throw new ArgumentNullException(nameof(thresholds));
            if (thresholds.Count == 0) throw new ArgumentException("You must provide at least one threshold.", nameof(thresholds));

            // Always make sure thresholds are sorted by their periods, as GetDelay 
            // is going to heavily depend on it.
            _thresholds = thresholds.OrderBy(t => t.Period).ToList();
            // This runs after sorting and needs the non-empty list checked above. With an empty
            // list the result would stay at TimeSpan.MinValue.
            _maxThreshold = GetMaxThreshold();
            _logger = logger;
        }

        /// <summary>
        /// Example with a (1 s, 4) window: sends at 0.0, 0.2, 0.4 and 0.6 s, asked at 0.7 s, count
        /// 4 ≥ 4. The oldest of these, 0.0, frees at 1.0 s, so the delay is 0.3 s.
        /// </summary>
        public TimeSpan GetDelay(DateTime time)
        {
            // No delay unless some window's count already reaches its limit.
            var reachedThreshold = GetReachedThreshold(time);
            if (reachedThreshold == null)
                return TimeSpan.Zero;

            return GetClearTime(reachedThreshold, time);
        }

        public TimeSpan GetDelay()
        {
            return GetDelay(DateTime.Now);
        }

        public void MessageSent(DateTime time)
        {
            _sentHistory.Enqueue(time);
            // History is pruned only here, so GetDelay counts whatever is still queued. Entries
            // older than a given window fall outside it anyway because of the Period comparison.
            CleanSentHistory(time);
        }

        public void MessageSent()
        {
            MessageSent(DateTime.Now);
        }

        private void CleanSentHistory(DateTime time)
        {
            // We only need to keep the record back to the maximum threshold,
            // no need to keep older records.
            while (_sentHistory.Count > 0 && time.Subtract(_sentHistory.Peek()) > _maxThreshold)
            {
                _sentHistory.Dequeue();
            }
        }

        /// <summary>
        /// Finds the oldest send within the reached window and returns the time until that send
        /// falls out of the window. The result is clamped at zero.
        /// </summary>
        private TimeSpan GetClearTime(RateLimitThreshold threshold, DateTime time)
        {
            var applicable = new List<DateTime>();
            foreach (var entry in _sentHistory)
            {
                var timeDifference = time.Subtract(entry);
                // Inclusive: a send exactly one Period ago still counts against the window.
                if (timeDifference <= threshold.Period)
                {
                    applicable.Add(entry);
                }
            }

            if (applicable.Count == 0 || applicable.Count < threshold.MaxAllowedRequests - 1)
                return TimeSpan.Zero;

            applicable.Sort();
            var earliestApplicable = applicable[0];
            var unlockTime = earliestApplicable.Add(threshold.Period);

            return TimeSpan.FromTicks(Math.Max(0, unlockTime.Subtract(time).Ticks));
        }

        private TimeSpan GetMaxThreshold()
        {
            var max = TimeSpan.MinValue;
            foreach (var threshold in _thresholds)
            {
                if (threshold.Period > max)
                    max = threshold.Period;
            }

            return max;
        }

        /// <summary>
        /// Because _thresholds is sorted, a short window that is full is reported before a long
        /// one. A warning is logged each time a window is found full.
        /// </summary>
        private RateLimitThreshold GetReachedThreshold(DateTime time)
        {
            foreach (var threshold in _thresholds)
            {
                var reachedCount = 0;
                foreach (var entry in _sentHistory)
                {
                    var timeDifference = time.Subtract(entry);
                    if (timeDifference <= threshold.Period)
                    {
                        reachedCount += 1;
                    }
                }

                // Greater or equal, so exactly the maximum count in the window already triggers a
                // delay.
                if (reachedCount >= threshold.MaxAllowedRequests)
                {
                    _logger?.LogWarning($"Threshold {threshold.Period} has been hit.");
                    return threshold;
                }
            }

            return null;
        }
    }
}
