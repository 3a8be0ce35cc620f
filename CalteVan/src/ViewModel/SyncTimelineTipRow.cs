using static PelbeFen.Enums;

namespace CalteVan.ViewModel {
    // One labelled line in a hover summary.
    public sealed class SyncTimelineTipRow {
        public string Key { get; set; }
        public string Value { get; set; }
        // A sentence shown under the row rather than inside it.
        public string Note { get; set; }
        /// <summary>
        /// Has... flags let XAML hide empty parts without a converter.
        /// </summary>
        public bool HasNote => !string.IsNullOrEmpty(Note);
        public SyncTimelineTipTone Tone { get; set; }
    }

    // One run inside a grouped hover summary.
    public sealed class SyncTimelineTipEntry {
        public string TimeText { get; set; }
        public string Name { get; set; }
        public SyncScheduleType ScheduleType { get; set; }
        /// <summary>
        /// True when the run is a Waiting kind.
        /// </summary>
        public bool Queues { get; set; }
    }
}
