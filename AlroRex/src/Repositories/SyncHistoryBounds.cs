using System;

namespace AlroRex.Reporting
{
    /// <summary>
    /// How many sync results are stored and the start times of the oldest and newest; the default
    /// (Count 0, no dates) stands for an empty history.
    /// </summary>
    public class SyncHistoryBounds
    {
        public int Count { get; set; }
        public DateTime? OldestStartUtc { get; set; }
        public DateTime? NewestStartUtc { get; set; }
    }
}
