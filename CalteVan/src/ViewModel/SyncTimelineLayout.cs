/*
 * Computes pixel positions for a scrolling sync timeline from a chart of rows and events. Build
 * picks a time window around now, derives a pixel scale, lays out hour ticks and turns each row
 * into a lane of markers: bars for runs that took place, dots for queued runs and for future
 * planned times, with nearby planned dots merged into cluster markers. X is the shared
 * time-to-pixel mapping and reads ViewFrom, ViewTo and PixelsPerHour, so those are set before
 * anything is placed.
 */
using System;
using System.Collections.Generic;
using System.Globalization;
using System.Linq;
using static PelbeFen.Enums;

namespace CalteVan.ViewModel {
    public sealed class SyncTimelineLayout {
        /// <summary>
        /// Used when the caller passes a width of zero or less.
        /// </summary>
        public const double DefaultViewportWidth = 864d;
        /// <summary>
        /// Caps the hours that share the viewport; a longer span keeps the same scale and widens
        /// Width instead.
        /// </summary>
        public const double MaxVisibleHours = 72d;
        public const double ClusterPixels = 16d;

        /// <summary>
        /// Smallest pixel gap between ticks; BuildTicks picks the first step whose gap reaches it.
        /// </summary>
        private const double MinTickSpacing = 56d;
        /// <summary>
        /// Keeps a very short run visible as a bar.
        /// </summary>
        private const double MinBarWidth = 4d;

        // Wide non-overlapping spacing keeps the tick labels from colliding.
        private static readonly int[] TickStepHours = { 1, 2, 3, 4, 6, 12, 24 };

        public DateTime ViewFrom { get; private set; }
        public DateTime ViewTo { get; private set; }
        public double Width { get; private set; }
        public double PixelsPerHour { get; private set; }
        public double NowX { get; private set; }
        public string RangeText { get; private set; } = string.Empty;
        public DateTime NowLocal { get; private set; }
        public List<SyncTimelineTick> Ticks { get; } = new List<SyncTimelineTick>();
        public List<SyncTimelineLane> Lanes { get; } = new List<SyncTimelineLane>();

        // Looks back a quarter of the window, at most a day, and forward the whole
        // window, both clamped to the chart's range.
        public static void GetView(SyncTimelineChart chart, int hours, out DateTime from, out DateTime to) {
            // A chart with no now time is viewed from its start.
            var now = chart.NowLocal == default(DateTime) ? chart.FromLocal : chart.NowLocal;
            // Zero or negative hours count as one.
            hours = Math.Max(1, hours);
            // For 168 hours this looks back min(24, 42) = 24 h and forward 168 h; for 4 hours it
            // looks back 1 h and forward 4 h.
            from = now.AddHours(-Math.Min(24d, hours / 4d));
            to = now.AddHours(hours);
            if (from < chart.FromLocal) from = chart.FromLocal;
            if (to > chart.ToLocal) to = chart.ToLocal;
        }

        // viewportWidth is the visible width. At most MaxVisibleHours fit in it; a
        // longer span scrolls.
        public static SyncTimelineLayout Build(SyncTimelineChart chart, int hours, double viewportWidth,
            CultureInfo culture = null) {
            var layout = new SyncTimelineLayout();
            // A null chart or empty range yields a layout with zero width and no ticks or lanes.
            if (chart == null || chart.ToLocal <= chart.FromLocal) return layout;

            culture = culture ?? CultureInfo.CurrentCulture;
            GetView(chart, hours, out var from, out var to);
            // Clamping can leave to at or before from when now lies far outside the chart's range.
            if (to <= from) return layout;

            var now = chart.NowLocal == default(DateTime) ? chart.FromLocal : chart.NowLocal;
            var span = (to - from).TotalHours;
            var viewport = viewportWidth > 0d ? viewportWidth : DefaultViewportWidth;
            // With the default 864 px and a 192 h span, 864 / min(192, 72) = 12 px per hour and
            // Width = 2304; a 5 h span gives 172.8 px per hour and Width 864.
            var pixelsPerHour = viewport / Math.Min(span, MaxVisibleHours);

            layout.ViewFrom = from;
            layout.ViewTo = to;
            layout.PixelsPerHour = pixelsPerHour;
            layout.Width = Math.Round(span * pixelsPerHour);
            // NowX and the ticks depend on the three values set above, because X reads them.
            layout.NowX = layout.X(now);
            layout.NowLocal = now;
            layout.RangeText = SyncTimelineBuilder.BuildRangeText(from, to, culture);
            layout.BuildTicks(culture);

            // Lanes follow chart.Rows in order, one per row.
            foreach (var row in chart.Rows) layout.Lanes.Add(layout.BuildLane(row, now, culture));
            return layout;
        }

        /// <summary>
        /// Clamps the time to the view and rounds to one decimal: with ViewFrom 10:00 and 12 px per
        /// hour, 13:30 gives 3.5 × 12 = 42; earlier times give 0 and later ones the right edge.
        /// </summary>
        internal double X(DateTime value) {
            var hours = (value - ViewFrom).TotalHours;
            var span = (ViewTo - ViewFrom).TotalHours;
            return Math.Round(Math.Min(span, Math.Max(0d, hours)) * PixelsPerHour, 1);
        }

        private void BuildTicks(CultureInfo culture) {
            // At 12 px per hour the steps give 12, 24, 36, 48 and 72 px, so 6 h is the first to
            // reach 56; FirstOrDefault yields 0 when none does, which falls back to 24.
            var step = TickStepHours.FirstOrDefault(h => h * PixelsPerHour >= MinTickSpacing);
            if (step == 0) step = 24;
            // Starts at the whole hour of ViewFrom and moves forward to the first hour at or after
            // ViewFrom that the step divides, so ticks sit on clock hours such as 00, 06, 12 and
            // 18.
            var at = ViewFrom.Date.AddHours(ViewFrom.Hour);
            while (at < ViewFrom || at.Hour % step != 0) at = at.AddHours(1d);

            while (at <= ViewTo) {
                // Midnight ticks are labelled with weekday and day, all others with hours and
                // minutes.
                var midnight = at.TimeOfDay == TimeSpan.Zero;
                Ticks.Add(new SyncTimelineTick {
                    X = X(at),
                    IsMidnight = midnight,
                    Label = at.ToString(midnight ? "ddd d" : "HH:mm", culture),
                });
                at = at.AddHours(step);
            }
        }

        /// <summary>
        /// Builds one lane: bars and queued dots go straight into Markers, while future planned
        /// dots are gathered, clustered and appended after them.
        /// </summary>
        private SyncTimelineLane BuildLane(SyncTimelineRow row, DateTime now, CultureInfo culture) {
            var lane = new SyncTimelineLane { Row = row };
            var planned = new List<SyncTimelineMarker>();

            foreach (var e in row.Events) {
                if (e.IsPlanned) {
                    // Overdue planned time answers nothing, so it does not get a position.
                    if (e.StartLocal >= now && e.StartLocal >= ViewFrom && e.StartLocal <= ViewTo)
                        planned.Add(Dot(e, e.StartLocal));
                    continue;
                }

                // Queued runs are drawn as a dot at "now".
                if (e.Kind == SyncTimelineMarkerKind.Queued) {
                    // The queued event's own start time is ignored for placement and it is never
                    // clustered.
                    lane.Markers.Add(Dot(e, now));
                    continue;
                }

                // Drops runs lying wholly outside the view; a partly visible run is cut at the
                // edges by X.
                if (e.EndLocal < ViewFrom || e.StartLocal > ViewTo) continue;
                var x = X(e.StartLocal);
                // The bar spans start to end in pixels and is at least MinBarWidth wide.
                lane.Markers.Add(new SyncTimelineMarker {
                    Kind = e.Kind,
                    X = x,
                    Width = Math.Max(MinBarWidth, X(e.EndLocal) - x),
                    ColorIndex = e.ColorIndex,
                    HasConflict = e.HasConflict,
                    Succeeded = e.Succeeded,
                    StartLocal = e.StartLocal,
                    Tip = e.Tip,
                });
            }

            // Clustering only the planned list means bars and queued dots never merge.
            lane.Markers.AddRange(Cluster(planned, culture));

            // "Other runs" has no next-run time.
            if (!row.IsOtherRuns && planned.Count == 0) {
                // Reached only when no planned dot fell in the view: the earliest planned time
                // after ViewTo becomes the hint, else the row's fallback text; a lane that has
                // planned dots keeps NextText null.
                var next = row.Events
                    .Where(e => e.IsPlanned && e.StartLocal > ViewTo)
                    .OrderBy(e => e.StartLocal)
                    .FirstOrDefault();
                lane.NextText = next != null
                    ? "next " + next.StartLocal.ToString("ddd d MMM HH:mm", culture) + " →"
                    : row.FallbackNextText;
            }
            return lane;
        }

        /// <summary>
        /// Centres a DotSize-wide mark on the time, so its CentreX equals X(at); Succeeded is not
        /// copied.
        /// </summary>
        private SyncTimelineMarker Dot(SyncTimelineEvent e, DateTime at) => new SyncTimelineMarker {
            Kind = e.Kind,
            X = X(at) - SyncTimelineMarker.DotSize / 2d,
            Width = SyncTimelineMarker.DotSize,
            ColorIndex = e.ColorIndex,
            HasConflict = e.HasConflict,
            StartLocal = e.StartLocal,
            Tip = e.Tip,
        };

        // Merges marks whose centres lie closer than ClusterPixels to the previous one.
        internal static List<SyncTimelineMarker> Cluster(IEnumerable<SyncTimelineMarker> markers,
            CultureInfo culture = null) {
            culture = culture ?? CultureInfo.CurrentCulture;
            var result = new List<SyncTimelineMarker>();
            var run = new List<SyncTimelineMarker>();
            // Sorting by centre lets one pass compare each mark only with the previous one, and
            // runs chain: centres 100, 110, 120 merge (gaps 10) while 140 starts a new run (gap
            // 20).
            foreach (var m in markers.OrderBy(m => m.CentreX)) {
                if (run.Count > 0 && m.CentreX - run[run.Count - 1].CentreX >= ClusterPixels) Flush(run, result, culture);
                run.Add(m);
            }
            // Emits the last run, which the loop leaves pending.
            Flush(run, result, culture);
            return result;
        }

        private static void Flush(List<SyncTimelineMarker> run, List<SyncTimelineMarker> result, CultureInfo culture) {
            // A single mark passes through unchanged; an empty run adds nothing.
            if (run.Count == 1) { result.Add(run[0]); }
            else if (run.Count > 1) {
                // The cluster is 18 px wide and centred midway between the first and last centres:
                // for 100 and 120 that is 110, so X = 101.
                var x = (run[0].CentreX + run[run.Count - 1].CentreX) / 2d;
                const double width = 18d;

                var firstRun = run[0].StartLocal;
                var lastRun = run[run.Count - 1].StartLocal;
                // The title compares the start times of the first and last marks in centre order:
                // 15 minutes or less reads as starting together, anything longer gives a time
                // range.
                var gathered = new SyncTimelineTip {
                    Title = (lastRun - firstRun) <= TimeSpan.FromMinutes(15)
                        ? $"{run.Count} runs start within a few minutes"
                        : $"{run.Count} runs between {firstRun.ToString("HH:mm", culture)} and {lastRun.ToString("HH:mm", culture)}",
                    ScheduleType = run[0].Tip?.ScheduleType ?? SyncScheduleType.Never,
                    ColorIndex = run[0].ColorIndex,
                };
                // Lists at most six runs and the footer counts the rest, so 9 runs show 6 entries
                // and "and 3 more".
                foreach (var child in run.Take(6)) gathered.Entries.Add(new SyncTimelineTipEntry {
                    TimeText = child.StartLocal.ToString("ddd d HH:mm", culture),
                    Name = child.Tip?.Title,
                    ScheduleType = child.Tip?.ScheduleType ?? SyncScheduleType.Never,
                    Queues = child.Kind == SyncTimelineMarkerKind.Waiting,
                });
                if (run.Count > 6) gathered.Footer = $"and {run.Count - 6} more";
                // One conflicting member flags the whole cluster.
                var conflict = run.Any(m => m.HasConflict);
                if (conflict) gathered.Warning = "Some of these share a target with another schedule";

                result.Add(new SyncTimelineMarker {
                    Kind = SyncTimelineMarkerKind.Cluster,
                    X = x - width / 2d,
                    Width = width,
                    Count = run.Count,
                    ColorIndex = run[0].ColorIndex,
                    HasConflict = conflict,
                    StartLocal = firstRun,
                    Tip = gathered,
                });
            }
            // Clearing lets Cluster reuse the same list for the next run.
            run.Clear();
        }
    }

    /// <summary>
    /// Layout output for one row: its markers in pixels and an optional next-run hint.
    /// </summary>
    public sealed class SyncTimelineLane {
        public SyncTimelineRow Row { get; set; }
        public List<SyncTimelineMarker> Markers { get; } = new List<SyncTimelineMarker>();
        public string NextText { get; set; }
    }

    /// <summary>
    /// One axis tick with its pixel offset and label.
    /// </summary>
    public sealed class SyncTimelineTick {
        public double X { get; set; }
        public string Label { get; set; }
        public bool IsMidnight { get; set; }
    }
}
