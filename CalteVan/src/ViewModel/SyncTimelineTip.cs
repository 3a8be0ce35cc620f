/*
 * Holds the content of a hover summary: a title, labelled rows, and for a cluster a list of
 * entries with an optional footer and warning. The Has flags are derived from those values so a
 * view can test whether each part is present.
 */
using System.Collections.Generic;
using static PelbeFen.Enums;

namespace CalteVan.ViewModel {
    public sealed class SyncTimelineTip {
        public string Title { get; set; }
        public SyncScheduleType ScheduleType { get; set; }
        public bool IsOtherRuns { get; set; }
        public int ColorIndex { get; set; }
        public List<SyncTimelineTipRow> Rows { get; set; } = new List<SyncTimelineTipRow>();

        // Filled for a cluster of runs.
        public List<SyncTimelineTipEntry> Entries { get; set; } = new List<SyncTimelineTipEntry>();
        /// <summary>
        /// The list starts empty, so this is false until entries are added.
        /// </summary>
        public bool HasEntries => Entries.Count > 0;
        public string Footer { get; set; }
        public bool HasFooter => !string.IsNullOrEmpty(Footer);

        public string Warning { get; set; }
        public bool HasWarning => !string.IsNullOrEmpty(Warning);
    }
}
