/*
 * Describes one positioned mark on a timeline lane, a bar, dot or cluster, with its pixel offset,
 * width and hover tip.
 */
using TordeNia;

namespace CalteVan.ViewModel {
    public sealed class SyncTimelineMarker {
        public const double DotSize = 12d;

        public SyncTimelineMarkerKind Kind { get; set; }
        public double X { get; set; }
        public double Width { get; set; }
        /// <summary>
        /// Counts above 99 show as "99+"; the number uses invariant digits.
        /// </summary>
        public string CountText => Count <= 99 ? Count.ToString(System.Globalization.CultureInfo.InvariantCulture) : "99+";
        /// <summary>
        /// Defaults to 1; Flush sets the run size for clusters.
        /// </summary>
        public int Count { get; set; } = 1;
        public int ColorIndex { get; set; }
        public bool HasConflict { get; set; }
        public bool Succeeded { get; set; }
        public SyncTimelineTip Tip { get; set; }
        public System.DateTime StartLocal { get; set; }

        /// <summary>
        /// Clustering compares marks by this centre.
        /// </summary>
        internal double CentreX => X + Width / 2d;
    }
}
