using System;
using System.Collections.Generic;

namespace AlroRex.Scheduling
{
    /// <summary>
    /// One schedule's scheduled run, expressed as local date-times.
    /// </summary>
    public sealed class SyncScheduleTimelineRun
    {
        /// <summary>
        /// Identifies the schedule this run belongs to; several runs can share one id when a
        /// schedule fires more than once in the timeline.
        /// </summary>
        public Guid ScheduleId { get; set; }
        public string ScheduleName { get; set; } = string.Empty;
        public DateTime StartLocal { get; set; }
        public DateTime EndLocal { get; set; }
        /// <summary>
        /// Settable flag; nothing in this class computes it, so it stays false until a caller sets
        /// it.
        /// </summary>
        public bool HasConflict { get; set; }

        /// <summary>
        /// The resources this schedule's sync resolved to; empty by default. Internal resource
        /// identifiers, not meant for display.
        /// </summary>
        public List<string> ResourceKeys { get; set; } = new List<string>();
    }
}
