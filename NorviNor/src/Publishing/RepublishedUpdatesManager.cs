using System.Collections.Generic;

namespace NorviNor.Publishing
{
    /// <summary>The updates that a run published again, collected by the WSUS publish consumers.</summary>
    public sealed class RepublishedUpdatesManager
    {
        public List<RepublishedUpdate> RepublishedUpdates { get; } = new List<RepublishedUpdate>();
    }
}
