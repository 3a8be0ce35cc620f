/*
 * Returns how long a caller must wait so Slack sends stay two seconds apart, measured from the
 * time last recorded by MessageSent.
 */
using System;

namespace AlroRex.Notifications.Helpers;

/// <summary>
/// Implementation of <see cref="IRateLimitEnforcer"/> that keeps Slack messages at least two seconds apart.
/// </summary>
public class SlackRateLimitEnforcer : IRateLimitEnforcer
{
    private readonly long _twoSeconds = TimeSpan.FromSeconds(2).Ticks;
    /// <summary>
    /// Starts at construction time, so a send right after creation still waits.
    /// </summary>
    private DateTime _lastTimeSent = DateTime.Now;

    internal SlackRateLimitEnforcer()
    {
    }
    
    public TimeSpan GetDelay()
    {
        return GetDelay(DateTime.Now);
    }

    public TimeSpan GetDelay(DateTime time)
    {
        var timeDelta = (time.Ticks - _lastTimeSent.Ticks);

        // A time before the last send gets no delay.
        if (timeDelta < 0)
            return TimeSpan.Zero;

        // Example: 0.5 s after the last send gives 1.5 s; after 3 s the result clamps to zero.
        return TimeSpan.FromTicks(Math.Max(0, _twoSeconds - (timeDelta)));
    }
    
    public void MessageSent()
    {
        _lastTimeSent = DateTime.Now;
    }

    public void MessageSent(DateTime time)
    {
        _lastTimeSent = time;
    }
}
