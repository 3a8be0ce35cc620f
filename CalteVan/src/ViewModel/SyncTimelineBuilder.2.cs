/*
 * Turns a sync schedule timeline into view data: a chart with one row per schedule plus an
 * optional row for runs tied to no schedule, and a day-grouped list of running and planned runs.
 * BuildChart and BuildList both pass the planned runs through Place first. Place simulates overlap
 * between runs that share resource keys: a WaitInQueue run is pushed back to its blocker's end,
 * and a SkipIfRunning run is marked skipped. ColorMap and ConflictNames supply each schedule's
 * colour index and the names of its conflicting schedules, and the Event and Item helpers turn
 * runs into markers, tooltip rows and list entries. "Now" comes from NowOf throughout, and
 * FlattenList interleaves BuildList's groups into one header-and-item list.
 */
using System;
using System.Collections.Generic;
using System.Globalization;
using System.Linq;
using AlroRex.ConfigApi.DTOs;
using AlroRex.Scheduling;
using static PelbeFen.Enums;
using TordeNia;

namespace CalteVan.ViewModel
{
    public static class SyncTimelineBuilder
    {
        /// <summary>
        /// Used only by BuildRangeText, and only for ranges of 30 hours or less; longer ranges drop
        /// the time of day.
        /// </summary>
        private const string LongTime = "ddd d MMM HH:mm";
        /// <summary>
        /// Omits the month; used for the times shown in tooltips of planned, past and running
        /// events.
        /// </summary>
        private const string ShortTime = "ddd d HH:mm";

        /// <summary>
        /// ColorMap cycles schedule colours through indexes 0 to 3, so index 4 for other runs never
        /// collides with a schedule's colour.
        /// </summary>
        public const int ColorCount = 4;
        public const int OtherRunsColorIndex = 4;
        /// <summary>
        /// Applied after planned runs are sorted by start, so the earliest 200 are kept; running
        /// and queued items are not counted against it.
        /// </summary>
        public const int MaxListItems = 200;

        public static SyncTimelineChart BuildChart(SyncScheduleTimeline timeline, IReadOnlyList<SyncTimelineScheduleInfo> schedules, CultureInfo culture = null)
        {
            var chart = new SyncTimelineChart();
            // A missing timeline or an empty or inverted range gives a chart with no rows and
            // default From, To and Now values.
            if (timeline == null || timeline.ToLocal <= timeline.FromLocal)
                return chart;

            culture = culture ?? CultureInfo.CurrentCulture;
            schedules = schedules ?? Array.Empty<SyncTimelineScheduleInfo>();
            var now = NowOf(timeline);

            chart.FromLocal = timeline.FromLocal;
            chart.ToLocal = timeline.ToLocal;
            chart.NowLocal = now;

            // Overlap is simulated once across all schedules, because a run can be delayed by
            // another schedule's run; each row then filters the shared result.
            var placed = Place(timeline.Runs, schedules);
            var colors = ColorMap(schedules);
            var conflictNames = ConflictNames(timeline);
            var pastAll = timeline.PastRuns ?? new List<SyncScheduleTimelinePastRun>();
            var activeAll = timeline.ActiveRuns ?? new List<SyncRunInfoDto>();

            // Starting from null makes the first row a group start even when its scope text is
            // empty, since GroupText is never null.
            string lastGroup = null;
            foreach (var info in OrderByGroup(schedules))
            {
                var row = new SyncTimelineRow
                {
                    ScheduleId = info.Id,
                    Name = info.Name,
                    GroupText = info.ScopeText ?? string.Empty,
                    ScheduleType = info.ScheduleType,
                    ColorIndex = colors[info.Id],
                    HasConflict = conflictNames.ContainsKey(info.Id),
                };
                // Compared case-insensitively to match OrderByGroup, so rows scoped "A" and "a"
                // sit together under one group start.
                row.IsGroupStart = !string.Equals(row.GroupText, lastGroup, StringComparison.OrdinalIgnoreCase);
                lastGroup = row.GroupText;

                // A past run listing several schedule ids appears in every one of those rows.
                var rowPast = pastAll.Where(p => p.ScheduleIds != null && p.ScheduleIds.Contains(info.Id)).ToList();
                // The latest past run that started at or before now; every planned event in this
                // row shows it as "Last run".
                var lastRun = rowPast.Where(p => p.StartLocal <= now).OrderByDescending(p => p.StartLocal).FirstOrDefault();

                foreach (var p in rowPast)
                    row.Events.Add(PastEvent(p, row.ColorIndex, info, culture));

                foreach (var a in activeAll.Where(a => a.ScheduleIds != null && a.ScheduleIds.Contains(info.Id)))
                    row.Events.Add(ActiveEvent(a, timeline, row.ColorIndex, info, culture));

                int planned = 0;
                // The now test uses the run's planned start, but the range-end test uses the
                // placed start. A run planned for 23:00 that waits until 00:30 is therefore
                // dropped from a chart ending at 00:00.
                foreach (var p in placed.Where(p => p.Run.ScheduleId == info.Id && p.Run.StartLocal >= now && p.Start <= timeline.ToLocal))
                {
                    row.Events.Add(PlannedEvent(p, timeline, now, row.ColorIndex, info, lastRun, conflictNames, culture));
                    planned++;
                }

                // Shown only when no planned marker fits inside the range, so the row still hints
                // at its next run.
                if (planned == 0 && !string.IsNullOrEmpty(info.NextRunText))
                    row.FallbackNextText = "next " + info.NextRunText + " →";

                chart.Rows.Add(row);
            }

            // Runs whose schedule id list is null or empty go to one extra row, appended after all
            // schedule rows.
            var otherPast = pastAll.Where(p => p.ScheduleIds == null || p.ScheduleIds.Count == 0).ToList();
            var otherActive = activeAll.Where(a => a.ScheduleIds == null || a.ScheduleIds.Count == 0).ToList();
            if (otherPast.Count > 0 || otherActive.Count > 0)
            {
                var other = new SyncTimelineRow
                {
                    Name = "Run Now and catch-up",
                    GroupText = "Other runs",
                    IsGroupStart = true,
                    IsOtherRuns = true,
                };
                // Passing null info makes NewTip flag each tip as an other-runs tip of Manual
                // type.
                other.Events.AddRange(otherPast.Select(p => PastEvent(p, OtherRunsColorIndex, null, culture)));
                other.Events.AddRange(otherActive.Select(a => ActiveEvent(a, timeline, OtherRunsColorIndex, null, culture)));
                chart.Rows.Add(other);
            }

            return chart;
        }

        /// <summary>
        /// Flattens headed groups into a single item list.
        /// A null group is skipped and a null item list counts as empty, never thrown.
        /// </summary>
        public static List<object> FlattenList(IEnumerable<SyncTimelineListGroup> groups)
        {
            var items = new List<object>();
            if (groups == null)
                return items;

            foreach (var group in groups.Where(g => g != null))
            {
                // Only the first header added gets IsFirst, even when an earlier group had no
                // items, because the header itself raises the count.
                items.Add(new SyncTimelineListHeader { Header = group.Header, IsFirst = items.Count == 0 });
                items.AddRange(group.Items ?? Enumerable.Empty<SyncTimelineListItem>());
            }

            return items;
        }

        /// <summary>
        /// Rebuilds the list under the chart: a "Running now" group first, then one group per
        /// day of planned runs.
        /// </summary>
        /// <param name="hours">How many hours forward to list. Zero means the whole range.</param>
        public static List<SyncTimelineListGroup> BuildList(SyncScheduleTimeline timeline, IReadOnlyList<SyncTimelineScheduleInfo> schedules, CultureInfo culture = null, int hours = 0)
        {
            var groups = new List<SyncTimelineListGroup>();
            if (timeline == null)
                return groups;

            culture = culture ?? CultureInfo.CurrentCulture;
            schedules = schedules ?? Array.Empty<SyncTimelineScheduleInfo>();

            // On duplicate schedule ids the first entry wins, which matches how Place picks
            // overlap behaviour.
            var byId = (schedules ?? Array.Empty<SyncTimelineScheduleInfo>())
                .Where(s => s != null)
                .GroupBy(s => s.Id)
                .ToDictionary(g => g.Key, g => g.First());
            var colors = ColorMap(schedules);
            var conflictNames = ConflictNames(timeline);
            var now = NowOf(timeline);

            // Example: with now at 10:00 and a range ending 22:00, hours 6 gives 16:00 while hours
            // 24 gives 22:00. Zero or negative hours uses the whole range.
            var to = hours > 0 && now.AddHours(hours) < timeline.ToLocal ? now.AddHours(hours) : timeline.ToLocal;

            var running = new SyncTimelineListGroup { Header = "Running now" };
            // Running runs are ordered before the others; OrderBy is stable, so the source order
            // holds within each state.
            foreach (var active in (timeline.ActiveRuns ?? new List<SyncRunInfoDto>()).OrderBy(a => a.State == SyncRunState.Running ? 0 : 1))
                running.Items.Add(ActiveItem(active, byId, colors, timeline, now, culture));
            if (running.Items.Count > 0)
                groups.Add(running);

            // Uses the same filters as the chart, with the shortened end. Items are sorted before
            // Take, so the cap keeps the earliest and may cut the last day short.
            var planned = Place(timeline.Runs, schedules)
                .Where(p => p.Run.StartLocal >= now && p.Start <= to)
                .OrderBy(p => p.Start)
                .Take(MaxListItems);

            // GroupBy keeps first-occurrence order, and the input is sorted by placed start, so
            // day groups come out in ascending date order.
            foreach (var byDay in planned.GroupBy(p => p.Start.Date))
            {
                var group = new SyncTimelineListGroup { Header = DayHeader(byDay.Key, now, culture) };
                foreach (var p in byDay)
                    group.Items.Add(PlannedItem(p, byId, colors, conflictNames, timeline, now, culture));
                groups.Add(group);
            }

            return groups;
        }

        public static string BuildRangeText(SyncScheduleTimeline timeline, CultureInfo culture = null)
        {
            return timeline == null ? string.Empty : BuildRangeText(timeline.FromLocal, timeline.ToLocal, culture);
        }

        public static string BuildRangeText(DateTime from, DateTime to, CultureInfo culture = null)
        {
            culture = culture ?? CultureInfo.CurrentCulture;
            // A span of 30 hours or less, including a negative one, shows times as well as dates;
            // anything longer shows only day and month.
            var pattern = (to - from).TotalHours <= 30 ? LongTime : "ddd d MMM";
            return from.ToString(pattern, culture) + " - " + to.ToString(pattern, culture);
        }

        /// <summary>
        /// Whole units are truncated. For example, 30 seconds or any negative span gives "now", 90
        /// minutes gives "in 1 h 30 min", and 25 hours gives "in 1 d 1 h".
        /// </summary>
        internal static string FormatCountdown(TimeSpan until)
        {
            if (until < TimeSpan.FromMinutes(1))
                return "now";
            if (until < TimeSpan.FromHours(1))
                return "in " + (int)until.TotalMinutes + " min";
            if (until < TimeSpan.FromDays(1))
                return until.Minutes == 0 ? "in " + (int)until.TotalHours + " h" : "in " + (int)until.TotalHours + " h " + until.Minutes + " min";
            return until.Hours == 0 ? "in " + (int)until.TotalDays + " d" : "in " + (int)until.TotalDays + " d " + until.Hours + " h";
        }

        /// <summary>
        /// Truncates like FormatCountdown but has no day unit. Negative spans and 59 seconds give
        /// "under a minute", 125 minutes gives "2 h 5 min", and 26 hours gives "26 h".
        /// </summary>
        internal static string FormatElapsed(TimeSpan elapsed)
        {
            if (elapsed < TimeSpan.FromMinutes(1))
                return "under a minute";
            if (elapsed < TimeSpan.FromHours(1))
                return (int)elapsed.TotalMinutes + " min";
            return elapsed.Minutes == 0 ? (int)elapsed.TotalHours + " h" : (int)elapsed.TotalHours + " h " + elapsed.Minutes + " min";
        }

        /// <summary>
        /// A null info marks the tip as an other-runs tip and falls back to the Manual schedule
        /// type.
        /// </summary>
        private static SyncTimelineTip NewTip(string title, SyncTimelineScheduleInfo info, int color)
        {
            return new SyncTimelineTip
            {
                Title = title,
                ScheduleType = info?.ScheduleType ?? SyncScheduleType.Manual,
                IsOtherRuns = info == null,
                ColorIndex = color,
            };
        }

        private static void AddRow(SyncTimelineTip tip, string key, string value, string note = null, SyncTimelineTipTone tone = SyncTimelineTipTone.Normal)
        {
            tip.Rows.Add(new SyncTimelineTipRow { Key = key, Value = value, Note = note, Tone = tone });
        }

        /// <summary>
        /// Builds a zero-width marker at the placed start. The "When" row and countdown use the
        /// placed time, while a waiting note quotes the originally planned time for comparison.
        /// </summary>
        private static SyncTimelineEvent PlannedEvent(SyncTimelineBuilder.PlacedRun p, SyncScheduleTimeline timeline,
            DateTime now, int color, SyncTimelineScheduleInfo info, SyncScheduleTimelinePastRun lastRun,
            IReadOnlyDictionary<Guid, List<string>> conflictNames, CultureInfo culture)
        {
            var tip = NewTip(p.Run.ScheduleName, info, color);
            AddRow(tip, "When", p.Start.ToString(ShortTime, culture), "(" + FormatCountdown(p.Start - now) + ")");
            if (!string.IsNullOrEmpty(info?.ScopeText))
                AddRow(tip, "Target", info.ScopeText);
            AddRow(tip, "Typical", TypicalValue(timeline, p.Run.ScheduleId));
            if (lastRun != null)
                AddRow(tip, "Last run", lastRun.StartLocal.ToString(ShortTime, culture), lastRun.Succeeded ? "finished" : "failed",
                    lastRun.Succeeded ? SyncTimelineTipTone.Normal : SyncTimelineTipTone.Bad);

            var notes = new List<string>();
            if (p.Waiting)
                notes.Add("Waits for " + p.WaitedFor + " to finish - planned " + p.Run.StartLocal.ToString("HH:mm", culture));
            else if (p.Skipped)
                notes.Add("Skipped if " + p.WaitedFor + " is still running");
            // A conflict note needs both the run's flag and an entry from ConflictNames; if either
            // is missing, no note is added.
            if (p.Run.HasConflict && conflictNames.TryGetValue(p.Run.ScheduleId, out var names))
                notes.Add("Shares a target with " + string.Join(", ", names));
            // Waiting or skipped notes and the conflict note are joined by newlines; Warning stays
            // null when there is nothing to warn about.
            tip.Warning = notes.Count == 0 ? null : string.Join("\n", notes);

            return new SyncTimelineEvent
            {
                Kind = p.Skipped ? SyncTimelineMarkerKind.Skipped : p.Waiting ? SyncTimelineMarkerKind.Waiting : SyncTimelineMarkerKind.Planned,
                StartLocal = p.Start,
                EndLocal = p.Start,
                ColorIndex = color,
                HasConflict = p.Run.HasConflict,
                Tip = tip,
            };
        }

        /// <summary>
        /// The title falls back from schedule names to trigger type and then to "Sync". For
        /// example, a 10:00 to 10:45 run shows "(45 min)".
        /// </summary>
        private static SyncTimelineEvent PastEvent(SyncScheduleTimelinePastRun past, int color, SyncTimelineScheduleInfo info, CultureInfo culture)
        {
            var title = past.ScheduleNames != null && past.ScheduleNames.Count > 0
                ? string.Join(", ", past.ScheduleNames)
                : (string.IsNullOrWhiteSpace(past.TriggerType) ? "Sync" : past.TriggerType);
            var tip = NewTip(title, info, color);
            AddRow(tip, "Result", past.Succeeded ? "Finished" : "Failed", null, past.Succeeded ? SyncTimelineTipTone.Good : SyncTimelineTipTone.Bad);
            AddRow(tip, "Ran", past.StartLocal.ToString(ShortTime, culture) + " - " + past.EndLocal.ToString("HH:mm", culture),
                "(" + FormatElapsed(past.EndLocal - past.StartLocal) + ")");

            return new SyncTimelineEvent
            {
                Kind = SyncTimelineMarkerKind.Past,
                StartLocal = past.StartLocal,
                EndLocal = past.EndLocal,
                ColorIndex = color,
                Succeeded = past.Succeeded,
                Tip = tip,
            };
        }

        /// <summary>
        /// A queued run becomes a zero-width marker at now. A running run spans from its parsed
        /// start to now; when the start is missing or unparseable it falls back to now, giving zero
        /// width and "under a minute".
        /// </summary>
        private static SyncTimelineEvent ActiveEvent(SyncRunInfoDto active, SyncScheduleTimeline timeline, int color, SyncTimelineScheduleInfo info, CultureInfo culture)
        {
            var now = NowOf(timeline);
            var tip = NewTip(ActiveName(active), info, color);
            if (active.State == SyncRunState.Queued)
            {
                var queued = ParseLocal(active.QueuedIso);
                AddRow(tip, "Status", queued.HasValue ? "Queued since " + queued.Value.ToString("HH:mm", culture) : "Queued",
                    "starts when a slot and its targets are free");
                return new SyncTimelineEvent { Kind = SyncTimelineMarkerKind.Queued, StartLocal = now, EndLocal = now, ColorIndex = color, Tip = tip };
            }

            var started = ParseLocal(active.StartedIso) ?? now;
            AddRow(tip, "Status", "Running for " + FormatElapsed(now - started), null, SyncTimelineTipTone.Accent);
            AddRow(tip, "Started", started.ToString(ShortTime, culture));
            // The typical duration is shown only when the run belongs to a known schedule.
            if (info != null)
                AddRow(tip, "Typical", TypicalValue(timeline, info.Id));
            return new SyncTimelineEvent { Kind = SyncTimelineMarkerKind.Running, StartLocal = started, EndLocal = now, ColorIndex = color, Tip = tip };
        }

        /// <summary>
        /// When the schedule is unknown, the item gets empty scope text, the Manual type and colour
        /// 0; Waiting or Skipped then override the default Planned state.
        /// </summary>
        private static SyncTimelineListItem PlannedItem(SyncTimelineBuilder.PlacedRun p, IReadOnlyDictionary<Guid, SyncTimelineScheduleInfo> byId,
            IReadOnlyDictionary<Guid, int> colors, IReadOnlyDictionary<Guid, List<string>> conflictNames,
            SyncScheduleTimeline timeline, DateTime now, CultureInfo culture)
        {
            byId.TryGetValue(p.Run.ScheduleId, out var info);
            var item = new SyncTimelineListItem
            {
                ScheduleId = p.Run.ScheduleId,
                StartLocal = p.Start,
                TimeText = p.Start.ToString("HH:mm", culture),
                Name = p.Run.ScheduleName,
                ScopeText = info?.ScopeText ?? string.Empty,
                ScheduleType = info?.ScheduleType ?? SyncScheduleType.Manual,
                ColorIndex = colors.TryGetValue(p.Run.ScheduleId, out var color) ? color : 0,
                CountdownText = FormatCountdown(p.Start - now),
                DurationText = TypicalText(timeline, p.Run.ScheduleId),
                HasConflict = p.Run.HasConflict,
                State = SyncTimelineListState.Planned,
                StatusText = "Planned",
            };
            if (p.Waiting)
            {
                item.State = SyncTimelineListState.Waiting;
                item.StatusText = "Waits for " + p.WaitedFor + ", planned " + p.Run.StartLocal.ToString("HH:mm", culture);
            }
            else if (p.Skipped)
            {
                item.State = SyncTimelineListState.Skipped;
                item.StatusText = "Skipped if " + p.WaitedFor + " is still running";
            }
            if (p.Run.HasConflict && conflictNames.TryGetValue(p.Run.ScheduleId, out var names))
                item.ConflictText = "Shares a target with " + string.Join(", ", names);
            return item;
        }

        private static SyncTimelineListItem ActiveItem(SyncRunInfoDto active, IReadOnlyDictionary<Guid, SyncTimelineScheduleInfo> byId,
            IReadOnlyDictionary<Guid, int> colors, SyncScheduleTimeline timeline, DateTime now, CultureInfo culture)
        {
            // Only the first schedule id picks the info and colour, so a run serving several
            // schedules is coloured like the first one.
            var scheduleId = active.ScheduleIds?.FirstOrDefault() ?? Guid.Empty;
            SyncTimelineScheduleInfo info = null;
            if (scheduleId != Guid.Empty)
                byId.TryGetValue(scheduleId, out info);

            var item = new SyncTimelineListItem
            {
                ScheduleId = scheduleId,
                Name = ActiveName(active),
                ScopeText = string.IsNullOrEmpty(active.ScopeSummary) ? (info?.ScopeText ?? string.Empty) : active.ScopeSummary,
                ScheduleType = info?.ScheduleType ?? SyncScheduleType.Manual,
                ColorIndex = colors.TryGetValue(scheduleId, out var color) ? color : OtherRunsColorIndex,
                IsOtherRuns = scheduleId == Guid.Empty,
                DurationText = scheduleId == Guid.Empty ? string.Empty : TypicalText(timeline, scheduleId),
            };

            if (active.State == SyncRunState.Queued)
            {
                // When the queue time can't be parsed it falls back to now, so the item reads
                // "waiting under a minute".
                var queued = ParseLocal(active.QueuedIso) ?? now;
                item.State = SyncTimelineListState.Queued;
                item.StartLocal = queued;
                item.TimeText = queued.ToString("HH:mm", culture);
                item.StatusText = "Queued";
                item.CountdownText = "waiting " + FormatElapsed(now - queued);
            }
            else
            {
                var started = ParseLocal(active.StartedIso) ?? now;
                item.State = SyncTimelineListState.Running;
                item.StartLocal = started;
                item.TimeText = started.ToString("HH:mm", culture);
                item.StatusText = "Running";
                item.CountdownText = "for " + FormatElapsed(now - started);
            }
            return item;
        }

        /// <summary>
        /// Zero or negative durations count as unknown, the same as a missing entry.
        /// </summary>
        private static int? TypicalMinutes(SyncScheduleTimeline timeline, Guid scheduleId)
        {
            return timeline.TypicalDurationMinutes != null
                && timeline.TypicalDurationMinutes.TryGetValue(scheduleId, out var minutes) && minutes > 0
                ? minutes
                : (int?)null;
        }

        /// <summary>
        /// List wording; TypicalValue below gives the tooltip wording. For example, 90 minutes
        /// gives "About 1 h 30 min".
        /// </summary>
        private static string TypicalText(SyncScheduleTimeline timeline, Guid scheduleId)
        {
            var minutes = TypicalMinutes(timeline, scheduleId);
            return minutes == null ? "Sync not run" : "About " + FormatElapsed(TimeSpan.FromMinutes(minutes.Value));
        }

        private static string TypicalValue(SyncScheduleTimeline timeline, Guid scheduleId)
        {
            var minutes = TypicalMinutes(timeline, scheduleId);
            return minutes == null ? "not known yet" : "about " + FormatElapsed(TimeSpan.FromMinutes(minutes.Value));
        }

        /// <summary>
        /// Equality needs a midnight value, which BuildList supplies through Start.Date. Dates
        /// other than today and tomorrow get the full weekday and month name.
        /// </summary>
        private static string DayHeader(DateTime day, DateTime now, CultureInfo culture)
        {
            if (day == now.Date)
                return "Today";
            if (day == now.Date.AddDays(1))
                return "Tomorrow";
            return day.ToString("dddd d MMMM", culture);
        }

        /// <summary>
        /// Schedule names take precedence, then the Run Now flag, then the catch-up flag.
        /// </summary>
        private static string ActiveName(SyncRunInfoDto active)
        {
            if (active.ScheduleNames != null && active.ScheduleNames.Count > 0)
                return string.Join(", ", active.ScheduleNames);
            if (active.RunNow) return "Run Now";
            return active.IsCatchUp ? "Catch-up run" : "Sync";
        }

        /// <summary>
        /// With RoundtripKind, a value marked as UTC is converted to local time, and any other
        /// parsed value is relabelled Unspecified. The result can then be subtracted from the
        /// timeline's local times; empty or unparseable input gives null.
        /// </summary>
        private static DateTime? ParseLocal(string iso)
        {
            if (string.IsNullOrWhiteSpace(iso))
                return null;
            if (!DateTime.TryParse(iso, CultureInfo.InvariantCulture, DateTimeStyles.RoundtripKind, out var parsed))
                return null;
            return parsed.Kind == DateTimeKind.Utc ? parsed.ToLocalTime() : DateTime.SpecifyKind(parsed, DateTimeKind.Unspecified);
        }

        /// <summary>
        /// An unset NowLocal, the DateTime default, falls back to the start of the range.
        /// </summary>
        private static DateTime NowOf(SyncScheduleTimeline timeline)
        {
            return timeline.NowLocal != default ? timeline.NowLocal : timeline.FromLocal;
        }

        /// <summary>
        /// Groups schedules by scope text in the order each group first appears, compared
        /// case-insensitively, with null scope counted as empty. Inside a group the input order is
        /// kept. For example, scopes A, B, a, C come out as A, a, B, C.
        /// </summary>
        internal static IEnumerable<SyncTimelineScheduleInfo> OrderByGroup(IReadOnlyList<SyncTimelineScheduleInfo> schedules)
        {
            var groupOrder = new List<string>();
            foreach (var s in schedules.Where(s => s != null))
            {
                var group = s.ScopeText ?? string.Empty;
                if (!groupOrder.Contains(group, StringComparer.OrdinalIgnoreCase))
                    groupOrder.Add(group);
            }
            return schedules.Where(s => s != null)
                .Select((s, i) => new { s, i })
                .OrderBy(x => groupOrder.FindIndex(g => string.Equals(g, x.s.ScopeText ?? string.Empty, StringComparison.OrdinalIgnoreCase)))
                .ThenBy(x => x.i)
                .Select(x => x.s);
        }

        // --- colour mapping: at most four colours, ordered ----------

        internal static Dictionary<Guid, int> ColorMap(IReadOnlyList<SyncTimelineScheduleInfo> schedules)
        {
            // Assigns colours in list order, cycling through ColorCount. For example, five
            // schedules get 0, 1, 2, 3, 0. A duplicate id is skipped without using up a colour.
            var map = new Dictionary<Guid, int>();
            int next = 0;
            foreach (var s in schedules.Where(s => s != null))
            {
                if (map.ContainsKey(s.Id))
                    continue;
                map[s.Id] = (next++) % ColorCount;
            }
            return map;
        }

        /// <summary>
        /// Each conflict is recorded both ways: A's list gets B's name and B's list gets A's.
        /// AddName drops repeated names, so a pair listed twice still shows once.
        /// </summary>
        private static Dictionary<Guid, List<string>> ConflictNames(SyncScheduleTimeline timeline)
        {
            var map = new Dictionary<Guid, List<string>>();
            foreach (var c in timeline.Conflicts ?? new List<SyncScheduleConflict>())
            {
                AddName(map, c.ScheduleIdA, c.ScheduleNameB);
                AddName(map, c.ScheduleIdB, c.ScheduleNameA);
            }
            return map;
        }

        private static void AddName(Dictionary<Guid, List<string>> map, Guid id, string name)
        {
            if (!map.TryGetValue(id, out var list))
                map[id] = list = new List<string>();
            if (!list.Contains(name))
                list.Add(name);
        }

        /// <summary>
        /// Run keeps the planned times, while Start and End hold the placed times. WaitedFor names
        /// the last blocker that moved or skipped the run.
        /// </summary>
        private sealed class PlacedRun
        {
            public SyncScheduleTimelineRun Run;
            public DateTime Start;
            public DateTime End;
            public bool Waiting;
            public bool Skipped;
            public string WaitedFor;
        }

        /// <summary>
        /// Runs are placed in order of planned start. Each one is checked against earlier placed
        /// runs of other schedules that overlap it in time and share a resource key.
        /// </summary>
        private static List<PlacedRun> Place(IEnumerable<SyncScheduleTimelineRun> runs, IReadOnlyList<SyncTimelineScheduleInfo> schedules)
        {
            // Overlap behaviour per schedule id, with the first entry winning; an unknown schedule
            // gets WaitInQueue below.
            var overlap = (schedules ?? Array.Empty<SyncTimelineScheduleInfo>())
                .Where(s => s != null)
                .GroupBy(s => s.Id)
                .ToDictionary(g => g.Key, g => g.First().OverlapBehavior);

            var placed = new List<PlacedRun>();
            // Caches keyed by resource-key signature, so runs with identical key lists reuse the
            // same SharedKeys result. Keys are joined in list order, so the same keys in a
            // different order only miss the cache.
            var shares = new Dictionary<string, bool>(StringComparer.Ordinal);
            var signatures = new Dictionary<SyncScheduleTimelineRun, string>();

            string SignatureOf(SyncScheduleTimelineRun r)
            {
                if (!signatures.TryGetValue(r, out var sig))
                {
                    sig = string.Join("\u001F", r.ResourceKeys ?? new List<string>());
                    signatures[r] = sig;
                }
                return sig;
            }

            bool Shares(SyncScheduleTimelineRun a, SyncScheduleTimelineRun b)
            {
                var key = SignatureOf(a) + "\u001E" + SignatureOf(b);
                if (!shares.TryGetValue(key, out var result))
                {
                    // Two runs share when SharedKeys returns any key; null key lists count as
                    // empty.
                    result = SyncScheduleConflictDetector.SharedKeys(a.ResourceKeys ?? new List<string>(), b.ResourceKeys ?? new List<string>()).Count > 0;
                    shares[key] = result;
                }
                return result;
            }
            // The largest gap so far between a run's planned start and its placed end. Any earlier
            // run whose planned start plus this gap is at or before p.Start must already have
            // ended, so the backward scan can stop there.
            var slot = TimeSpan.Zero;
            foreach (var run in (runs ?? Enumerable.Empty<SyncScheduleTimelineRun>()).Where(r => r != null).OrderBy(r => r.StartLocal))
            {
                var p = new PlacedRun { Run = run, Start = run.StartLocal, End = run.EndLocal };
                var duration = run.EndLocal - run.StartLocal;
                var behavior = overlap.TryGetValue(run.ScheduleId, out var b) ? b : ScheduleOverlapBehavior.WaitInQueue;

                // Each move pushes the run to a blocker's end and scans again, so a chain of
                // blockers can move it several times. After 100 moves it stays wherever it was
                // last moved.
                for (int guard = 0; guard < 100; guard++)
                {
                    PlacedRun blocker = null;
                    for (int i = placed.Count - 1; i >= 0; i--)
                    {
                        var other = placed[i];
                        // The break relies on placed being in planned-start order, which the
                        // sorted loop guarantees.
                        if (other.Run.StartLocal + slot <= p.Start)
                            break;
                        // Skipped runs never block, a schedule never blocks its own runs, and
                        // intervals that only touch at an end do not overlap.
                        if (other.Skipped || other.Run.ScheduleId == run.ScheduleId || other.End <= p.Start || other.Start >= p.End)
                            continue;
                        // The sharing run that ends latest becomes the blocker, with ties going to
                        // the earlier-placed run. For example, if A runs 10:00 to 10:30 and B runs
                        // 10:00 to 11:00, a run at 10:15 waits for B until 11:00.
                        if ((blocker == null || other.End >= blocker.End) && Shares(run, other.Run))
                            blocker = other;
                    }
                    if (blocker == null)
                        break;

                    if (behavior == ScheduleOverlapBehavior.SkipIfRunning)
                    {
                        p.Skipped = true;
                        p.WaitedFor = blocker.Run.ScheduleName;
                        break;
                    }

                    p.Waiting = true;
                    p.WaitedFor = blocker.Run.ScheduleName;
                    // The planned duration is kept. For example, a run planned for 10:15 to 10:45
                    // behind a blocker ending at 11:00 moves to 11:00 to 11:30.
                    p.Start = blocker.End;
                    p.End = blocker.End + duration;
                }

                // Continuing that example, the run is planned for 10:15 and placed to end at
                // 11:30, so slot grows to 1 h 15 min.
                if (p.End - run.StartLocal > slot)
                    slot = p.End - run.StartLocal;

                placed.Add(p);
            }

            return placed;
        }
    }
}
