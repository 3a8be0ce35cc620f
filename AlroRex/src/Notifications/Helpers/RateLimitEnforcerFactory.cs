/*
 * Creates the rate-limit enforcer for the configured messaging system. Microsoft Teams gets an
 * enforcer with five fixed windows, Slack gets its own enforcer type, and any other target throws.
 * Each GetInstance call returns a new enforcer with an empty send history, so callers must keep
 * and reuse one instance for its limits to build up.
 */
using System;
using System.Collections.Generic;
using velveren.Logger;

namespace AlroRex.Notifications.Helpers
{
    public class RateLimitEnforcerFactory
    {
        private readonly PelbeFen.Enums.MessagingSystem _messagingTarget;
        private readonly VelverenLogger _logger;

        public RateLimitEnforcerFactory(PelbeFen.Enums.MessagingSystem messagingTarget, VelverenLogger logger = null)
        {
            _messagingTarget = messagingTarget;
            _logger = logger;
        }

        public IRateLimitEnforcer GetInstance()
        {
            switch (_messagingTarget)
            {
                case PelbeFen.Enums.MessagingSystem.MSTeams:
                    // Limits for Teams: 4 messages per second, 60 per 30 seconds, 100 per hour,
                    // 150 per two hours and 1800 per day.
                    return new MSTeamsRateLimitEnforcer(new List<RateLimitThreshold>
                    {
                        new RateLimitThreshold(TimeSpan.FromSeconds(1), 4),
                        new RateLimitThreshold(TimeSpan.FromSeconds(30), 60),
                        new RateLimitThreshold(TimeSpan.FromSeconds(3600), 100),
                        new RateLimitThreshold(TimeSpan.FromSeconds(7200), 150),
                        new RateLimitThreshold(TimeSpan.FromSeconds(86400), 1800)
                    }, _logger);
                case PelbeFen.Enums.MessagingSystem.Slack:
                    return new SlackRateLimitEnforcer();
                default:
                    throw new InvalidOperationException($"{_messagingTarget} is not a valid target for {nameof(RateLimitEnforcerFactory)}.");
            }
        }
    }
}
