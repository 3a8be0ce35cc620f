/*
 * Holds plain data for a list form of the timeline: a group pairs a header with its items, a
 * header object marks a divider and whether it comes first, and an item carries one entry's
 * schedule id, texts, colour index, state and conflict flags.
 */
using System;
using System.Collections.Generic;
using static PelbeFen.Enums;

namespace CalteVan.ViewModel {
    public sealed class SyncTimelineListGroup {
        public string Header { get; set; }
        /// <summary>
        /// Starts as an empty list rather than null.
        /// </summary>
        public List<SyncTimelineListItem> Items { get; set; } = new List<SyncTimelineListItem>();
    }

    // A divider between groups in the list.
    public sealed class SyncTimelineListHeader {
        public string Header { get; set; }
        public bool IsFirst { get; set; }
    }

    public sealed class SyncTimelineListItem {
        public Guid ScheduleId { get; set; }
        public string TimeText { get; set; }
        public string Name { get; set; }
        public string ScopeText { get; set; }
        public SyncScheduleType ScheduleType { get; set; }
        public int ColorIndex { get; set; }
        public SyncTimelineListState State { get; set; }
        public string StatusText { get; set; }
        public string CountdownText { get; set; }
        public string DurationText { get; set; }
        public bool HasConflict { get; set; }
        public string ConflictText { get; set; }
        public bool IsOtherRuns { get; set; }
        public DateTime StartLocal { get; set; }
    }
}
