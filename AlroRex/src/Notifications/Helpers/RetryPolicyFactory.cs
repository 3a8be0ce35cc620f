/*
 * Maps a messaging target to a new retry policy object, so each call starts with its own retry
 * count at zero.
 */
using PelbeFen;
using System;

namespace AlroRex.Notifications.Helpers
{
    public class RetryPolicyFactory
    {
        public static IRetryPolicy GetInstance(Enums.MessagingSystem messagingTarget)
        {
            switch (messagingTarget)
            {
                case Enums.MessagingSystem.MSTeams:
                    // The Teams delay grows in a straight line: count 0 gives 4 s, count 1 gives 4
                    // + 600×1/5 = 124 s, and count 5 gives 604 s.
                    return new MSTeamsRetryPolicy(TimeSpan.FromSeconds(4), TimeSpan.FromSeconds(604), 5);
                case Enums.MessagingSystem.Slack:
                    return new SlackRetryPolicy(4);
                default:
                    // Any other target has no policy and fails here.
                    throw new InvalidOperationException($"{messagingTarget} is not a valid target for {nameof(RetryPolicyFactory)}.");
            }
        }
    }
}
