/*
 * Defines the input shapes for the sync timeline: the window lengths a user can choose, a chart
 * with its range, now time and rows, each row's events, and a schedule summary. SyncTimelineLayout
 * reads a chart plus window hours to place ticks and markers.
 */
using System;
using System.Collections.Generic;
using static PelbeFen.Enums;
using TordeNia;

namespace CalteVan.ViewModel {
    public sealed class SyncTimelineWindowOption {
        /// <summary>
        /// 168 hours, matching the "7 days" entry.
        /// </summary>
        public const int DefaultHours = 24 * 7;
        /// <summary>
        /// 744 hours, matching the "Month" entry.
        /// </summary>
        public const int MaxHours = 24 * 31;

        public SyncTimelineWindowOption(int hours, string label) {
            Hours = hours;
            Label = label;
        }

        public int Hours { get; }
        public string Label { get; }
        public override string ToString() => Label;

        /// <summary>
        /// Listed from shortest to longest; ToString returns the label for pickers that show items
        /// as text.
        /// </summary>
        public static readonly IReadOnlyList<SyncTimelineWindowOption> All = new[] {
            new SyncTimelineWindowOption(4, "4 hours"),
            new SyncTimelineWindowOption(12, "12 hours"),
            new SyncTimelineWindowOption(24, "1 day"),
            new SyncTimelineWindowOption(72, "3 days"),
            new SyncTimelineWindowOption(24 * 7, "7 days"),
            new SyncTimelineWindowOption(24 * 31, "Month"),
        };
    }

    // A schedule as the timeline sees it.
    public sealed class SyncTimelineScheduleInfo {
        public Guid Id { get; set; }
        public string Name { get; set; }
        public string ScopeText { get; set; }
        public SyncScheduleType ScheduleType { get; set; }
        public ScheduleOverlapBehavior OverlapBehavior { get; set; }
        public string NextRunText { get; set; }
    }

    public sealed class SyncTimelineChart {
        public DateTime FromLocal { get; set; }
        public DateTime ToLocal { get; set; }
        /// <summary>
        /// If left at its default value, layout uses FromLocal as now.
        /// </summary>
        public DateTime NowLocal { get; set; }
        /// <summary>
        /// Each row becomes one lane, in order.
        /// </summary>
        public List<SyncTimelineRow> Rows { get; set; } = new List<SyncTimelineRow>();
    }

    // One lane of the timeline: a schedule, or the lane that holds the other runs.
    public sealed class SyncTimelineRow {
        public Guid ScheduleId { get; set; }
        public string Name { get; set; }
        public string GroupText { get; set; }
        public bool IsGroupStart { get; set; }
        public SyncScheduleType ScheduleType { get; set; }
        public int ColorIndex { get; set; }
        public bool HasConflict { get; set; }
        public bool IsOtherRuns { get; set; }
        /// <summary>
        /// Used as the next-run hint when nothing planned falls in or after the view.
        /// </summary>
        public string FallbackNextText { get; set; }
        public List<SyncTimelineEvent> Events { get; set; } = new List<SyncTimelineEvent>();
    }

    // One slot in a lane: a run that actually happened, a queued run, or a
    // planned time the schedule wants to run.
    public sealed class SyncTimelineEvent {
        /// <summary>
        /// Planned, Waiting and Skipped events are placed as dots only when in the future and in
        /// view, and are merged into clusters; other kinds become bars or, for Queued, a dot at
        /// now.
        /// </summary>
        internal bool IsPlanned => Kind == SyncTimelineMarkerKind.Planned
            || Kind == SyncTimelineMarkerKind.Waiting
            || Kind == SyncTimelineMarkerKind.Skipped;

        public SyncTimelineMarkerKind Kind { get; set; }
        public DateTime StartLocal { get; set; }
        /// <summary>
        /// Read only for bars; planned and queued events use StartLocal alone.
        /// </summary>
        public DateTime EndLocal { get; set; }
        public int ColorIndex { get; set; }
        public bool HasConflict { get; set; }
        public bool Succeeded { get; set; }
        public SyncTimelineTip Tip { get; set; }
    }
}
