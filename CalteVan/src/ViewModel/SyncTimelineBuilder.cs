using System;
using System.Collections.Generic;
using System.Globalization;
using System.Linq;
using AlroRex.Scheduling;
using AlroRex.ConfigApi.DTOs;
using static PelbeFen.Enums;
using TordeNia;

namespace CalteVan.ViewModel
{
    /// <summary>
    /// Turns a window of resolved sync schedule runs into the rows of
    /// <see cref="SyncTimelineChart"/>, one row per schedule grouped by scope, or into the day grouped
    /// <see cref="SyncTimelineListGroup"/> list. Every DateTime is already local time.
    ///
    /// A planned run that overlaps a run of another schedule sharing a target either waits until
    /// that run has finished or, when its schedule skips on overlap, is marked as skipped.
    /// Past and active runs come from <see cref="SyncScheduleTimeline.PastRuns"/> and
    /// <see cref="SyncScheduleTimeline.ActiveRuns"/>; those without a schedule are drawn on a
    /// row of their own.
    /// </summary>
    public static class SyncTimelineBuilder
    {
        public const int ColorCount = 4;
        /// <summary>
        /// One past the last palette index (0 to 3), so the other-runs row never shares a colour
        /// with a schedule.
        /// </summary>
        public const int OtherRunsColorIndex = 4;
        const string LongTime = "ddd d MMM HH:mm";
        const string ShortTime = "ddd d HH:mm";

        public static SyncTimelineChart BuildChart(SyncScheduleTimeline timeline,
            IReadOnlyList<SyncTimelineScheduleInfo> schedules, CultureInfo culture = null)
        {
            var chart = new SyncTimelineChart();
            // An empty or reversed window yields a chart with no rows and unset bounds.
            if (timeline == null || timeline.ToLocal <= timeline.FromLocal) return chart;

            culture = culture ?? CultureInfo.CurrentCulture;
            schedules = schedules ?? Array.Empty<SyncTimelineScheduleInfo>();
            var now = NowOf(timeline);

            chart.FromLocal = timeline.FromLocal;
            chart.ToLocal = timeline.ToLocal;
            chart.NowLocal = now;

            // Place works on every run in the timeline, before the now and window filters below,
            // so a run that has already started can still push an upcoming run back.
            var placed = Place(timeline.Runs, schedules);
            var colors = ColorMap(schedules);
            var conflictNames = ConflictNames(timeline);
            var pastRuns = timeline.PastRuns ?? new List<SyncScheduleTimelinePastRun>();
            var activeRuns = timeline.ActiveRuns ?? new List<SyncRunInfoDto>();

            string lastGroup = null;
            foreach (var info in OrderByGroup(schedules))
            {
                // colors[info.Id] cannot miss, because ColorMap and OrderByGroup both skip only
                // null entries. A duplicated Id gets one row per entry, each with the same colour.
                var row = new SyncTimelineRow
                {
                    ScheduleId = info.Id,
                    Name = info.Name,
                    GroupText = info.ScopeText ?? string.Empty,
                    ScheduleType = info.ScheduleType,
                    ColorIndex = colors[info.Id],
                    HasConflict = conflictNames.ContainsKey(info.Id),
                };
                // Compared ignoring case to match OrderByGroup, so "Lab" and "lab" share one
                // header. The first row always starts a group, because lastGroup begins as null
                // and GroupText is never null.
                row.IsGroupStart = !string.Equals(row.GroupText, lastGroup, StringComparison.OrdinalIgnoreCase);
                lastGroup = row.GroupText;

                // The last run of the schedule that has already happened, shown in the tooltips
                // of its planned runs.
                var scheduleRuns = pastRuns.Where(p => p.ScheduleIds != null && p.ScheduleIds.Contains(info.Id)).ToList();
                // Only a past run that started by now counts as the last run.
                var lastRun = scheduleRuns
                    .Where(p => p.StartLocal <= now)
                    .OrderByDescending(p => p.StartLocal)
                    .FirstOrDefault();

                foreach (var past in scheduleRuns)
                    row.Events.Add(PastEvent(past, row.ColorIndex, info, culture));

                foreach (var active in activeRuns.Where(a => a.ScheduleIds != null && a.ScheduleIds.Contains(info.Id)))
                    row.Events.Add(ActiveEvent(active, timeline, row.ColorIndex, info, culture));

                int planned = 0;
                // The now test uses the planned start and the window test uses the drawn start. A
                // run planned before now is dropped even if waiting would move it later, and a run
                // pushed beyond ToLocal is dropped too.
                foreach (var p in placed.Where(p => p.Run.ScheduleId == info.Id && p.Run.StartLocal >= now && p.Start <= timeline.ToLocal))
                {
                    row.Events.Add(PlannedEvent(p, timeline, now, row.ColorIndex, info, lastRun, conflictNames, culture));
                    planned++;
                }

                // Shown only when no planned run falls inside the window.
                if (planned == 0 && !string.IsNullOrEmpty(info.NextRunText))
                    row.FallbackNextText = "next " + info.NextRunText + " →";

                chart.Rows.Add(row);
            }

            // Client Run Now and catch-up runs have no schedule, so they get their own row
            // rather than being dropped.
            var otherPast = pastRuns.Where(p => p.ScheduleIds == null || p.ScheduleIds.Count == 0).ToList();
            var otherActive = activeRuns.Where(a => a.ScheduleIds == null || a.ScheduleIds.Count == 0).ToList();
            if (otherPast.Count > 0 || otherActive.Count > 0)
            {
                // ScheduleId stays Guid.Empty on this row.
                var row = new SyncTimelineRow
                {
                    Name = "Run Now and catch-up",
                    GroupText = "Other runs",
                    IsGroupStart = true,
                    IsOtherRuns = true,
                };
                row.Events.AddRange(otherPast.Select(p => PastEvent(p, OtherRunsColorIndex, null, culture)));
                row.Events.AddRange(otherActive.Select(a => ActiveEvent(a, timeline, OtherRunsColorIndex, null, culture)));
                chart.Rows.Add(row);
            }

            return chart;
        }

        /// <summary>Flattens the list's <see cref="SyncTimelineListGroup"/> headers and items.</summary>
        public static List<object> FlattenList(IEnumerable<SyncTimelineListGroup> groups)
        {
            var rows = new List<object>();
            if (groups == null) return rows;
            foreach (var group in groups.Where(g => g != null))
            {
                // IsFirst marks only the first header; null groups add nothing.
                rows.Add(new SyncTimelineListHeader { Header = group.Header, IsFirst = rows.Count == 0 });
                rows.AddRange(group.Items ?? Enumerable.Empty<SyncTimelineListItem>());
            }
            return rows;
        }

        /// <summary>
        /// The day grouped list: a group of the runs that are active now, then one group for each day
        /// of planned runs, in time order. Days are named Today, Tomorrow, otherwise the weekday, the
        /// date and the month.
        /// </summary>
        /// <param name="hours">Planned runs after this many hours are left out, 0 means all of them.</param>
        public static List<SyncTimelineListGroup> BuildList(SyncScheduleTimeline timeline,
            IReadOnlyList<SyncTimelineScheduleInfo> schedules, CultureInfo culture = null, int hours = 0)
        {
            var result = new List<SyncTimelineListGroup>();
            if (timeline == null) return result;

            culture = culture ?? CultureInfo.CurrentCulture;
            schedules = schedules ?? Array.Empty<SyncTimelineScheduleInfo>();
            var infoById = schedules.Where(s => s != null)
                .GroupBy(s => s.Id)
                .ToDictionary(g => g.Key, g => g.First());
            var colors = ColorMap(schedules);
            var conflictNames = ConflictNames(timeline);
            var now = NowOf(timeline);
            // The cut-off is the earlier of now plus hours and ToLocal; zero or negative hours use
            // ToLocal. Example: now 14:00, hours 6 and ToLocal 08:00 the next day give 20:00.
            var lastIncluded = hours > 0 && now.AddHours(hours) < timeline.ToLocal ? now.AddHours(hours) : timeline.ToLocal;

            var running = new SyncTimelineListGroup { Header = "Running now" };
            // OrderBy is stable: running runs come first, then queued and failed ones in their
            // given order.
            foreach (var active in (timeline.ActiveRuns ?? new List<SyncRunInfoDto>()).OrderBy(a => a.State == SyncRunState.Active ? 0 : 1))
                running.Items.Add(ActiveItem(active, infoById, colors, timeline, now, culture));
            if (running.Items.Count > 0) result.Add(running);

            // Only the runs that have not happened yet, in the order they start.
            var planned = Place(timeline.Runs, schedules)
                .Where(p => p.Run.StartLocal >= now && p.Start <= lastIncluded)
                .OrderBy(p => p.Start);
            // GroupBy keeps the first-appearance order of the sorted runs, so days come out in
            // time order. The day is taken from the drawn start, so a run pushed past midnight is
            // listed under the next day.
            foreach (var day in planned.GroupBy(p => p.Start.Date))
            {
                var group = new SyncTimelineListGroup { Header = DayHeader(day.Key, now, culture) };
                foreach (var p in day)
                    group.Items.Add(PlannedItem(p, infoById, colors, conflictNames, timeline, now, culture));
                result.Add(group);
            }
            return result;
        }

        /// <summary>
        /// The strip above the Gantt: from and to with the time for a window of up to 30 hours,
        /// otherwise with the days only.
        /// </summary>
        public static string BuildRangeText(SyncScheduleTimeline timeline, CultureInfo culture = null)
        {
            return timeline == null ? string.Empty : BuildRangeText(timeline.FromLocal, timeline.ToLocal, culture);
        }

        public static string BuildRangeText(DateTime from, DateTime to, CultureInfo culture = null)
        {
            culture = culture ?? CultureInfo.CurrentCulture;
            // The 30 hour test is inclusive: a 30 hour window still shows times, while 31 hours
            // shows days only.
            var format = (to - from).TotalHours <= 30 ? LongTime : "ddd d MMM";
            return from.ToString(format, culture) + " - " + to.ToString(format, culture);
        }

        /// <summary>How long until a run starts, in minutes, hours or days.</summary>
        internal static string FormatCountdown(TimeSpan until)
        {
            // Anything under a minute, negative spans included, reads "now". Parts are truncated:
            // 90 minutes gives "in 1 h 30 min", and 25 h 40 min gives "in 1 d 1 h".
            if (until < TimeSpan.FromMinutes(1)) return "now";
            if (until < TimeSpan.FromHours(1)) return string.Format("in {0} min", (int)until.TotalMinutes);
            if (until < TimeSpan.FromDays(1))
                return until.Minutes != 0
                    ? string.Format("in {0} h {1} min", (int)until.TotalHours, until.Minutes)
                    : string.Format("in {0} h", (int)until.TotalHours);
            return until.Hours != 0
                ? string.Format("in {0} d {1} h", (int)until.TotalDays, until.Hours)
                : string.Format("in {0} d", (int)until.TotalDays);
        }

        /// <summary>How long a run has been going, in minutes and hours rather than seconds.</summary>
        internal static string FormatElapsed(TimeSpan elapsed)
        {
            // Negative spans also read "under a minute". Hours are not rolled into days: 26 h 5
            // min gives "26 h 5 min".
            if (elapsed < TimeSpan.FromMinutes(1)) return "under a minute";
            if (elapsed < TimeSpan.FromHours(1)) return string.Format("{0} min", (int)elapsed.TotalMinutes);
            return elapsed.Minutes != 0
                ? string.Format("{0} h {1} min", (int)elapsed.TotalHours, elapsed.Minutes)
                : string.Format("{0} h", (int)elapsed.TotalHours);
        }

        /// <summary>
        /// A null info marks the other-runs row, and its schedule type falls back to
        /// Never (no schedule of its own).
        /// </summary>
        static SyncTimelineTip NewTip(string title, SyncTimelineScheduleInfo info, int color)
            => new SyncTimelineTip
            {
                Title = title,
                ScheduleType = info?.ScheduleType ?? SyncScheduleType.Never,
                IsOtherRuns = info == null,
                ColorIndex = color,
            };

        static void AddRow(SyncTimelineTip tip, string key, string value, string note = null,
            SyncTimelineTipTone tone = SyncTimelineTipTone.Normal)
            => tip.Rows.Add(new SyncTimelineTipRow { Key = key, Value = value, Note = note, Tone = tone });

        static SyncTimelineEvent PlannedEvent(PlacedRun p, SyncScheduleTimeline timeline, DateTime now,
            int color, SyncTimelineScheduleInfo info, SyncScheduleTimelinePastRun lastRun,
            IReadOnlyDictionary<Guid, List<string>> conflictNames, CultureInfo culture)
        {
            var tip = NewTip(p.Run.ScheduleName, info, color);
            AddRow(tip, "When", p.Start.ToString(ShortTime, culture), "(" + FormatCountdown(p.Start - now) + ")");
            if (!string.IsNullOrEmpty(info?.ScopeText))
                AddRow(tip, "Target", info.ScopeText);
            AddRow(tip, "Typical", TypicalValue(timeline, p.Run.ScheduleId));
            if (lastRun != null)
                AddRow(tip, "Last run",
                    lastRun.StartLocal.ToString(ShortTime, culture),
                    lastRun.Succeeded ? "finished" : "failed",
                    lastRun.Succeeded ? SyncTimelineTipTone.Normal : SyncTimelineTipTone.Error);

            var warnings = new List<string>();
            // The waiting text shows the planned time, while the marker sits at the shifted start.
            if (p.Waiting)
                warnings.Add(string.Format("Waits for {0} to finish - planned {1}", p.WaitedFor, p.Run.StartLocal.ToString("HH:mm", culture)));
            else if (p.Skipped)
                warnings.Add(string.Format("Skipped if {0} is still running", p.WaitedFor));
            // A run with HasConflict but no entry in conflictNames gets no conflict line.
            if (p.Run.HasConflict && conflictNames.TryGetValue(p.Run.ScheduleId, out var names))
                warnings.Add(string.Format("Shares a target with {0}", string.Join(", ", names)));
            tip.Warning = warnings.Count == 0 ? null : string.Join("\n", warnings);

            // A planned run is drawn as a point, so EndLocal equals StartLocal. Skipped is tested
            // before Waiting; Place never sets both.
            return new SyncTimelineEvent
            {
                Kind = p.Skipped ? SyncTimelineMarkerKind.Skipped
                    : p.Waiting ? SyncTimelineMarkerKind.Waiting
                    : SyncTimelineMarkerKind.Planned,
                StartLocal = p.Start,
                EndLocal = p.Start,
                ColorIndex = color,
                HasConflict = p.Run.HasConflict,
                Tip = tip,
            };
        }

        static SyncTimelineEvent PastEvent(SyncScheduleTimelinePastRun past, int color,
            SyncTimelineScheduleInfo info, CultureInfo culture)
        {
            // The name falls back from the schedule names to the trigger type, then to "Sync".
            var name = past.ScheduleNames != null && past.ScheduleNames.Count > 0
                ? string.Join(", ", past.ScheduleNames)
                : string.IsNullOrWhiteSpace(past.TriggerType)
                    ? "Sync"
                    : past.TriggerType;
            var tip = NewTip(name, info, color);
            AddRow(tip, "Result",
                past.Succeeded ? "Finished" : "Failed",
                tone: past.Succeeded ? SyncTimelineTipTone.Success : SyncTimelineTipTone.Error);
            AddRow(tip, "Ran",
                past.StartLocal.ToString(ShortTime, culture) + " - " + past.EndLocal.ToString("HH:mm", culture),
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
        /// A run that is queued, running or just failed. A queued run draws its marker at now, a
        /// running one from its start to now, while a failed run draws its mark from its start to
        /// the minute it finished, like any other past run.
        /// </summary>
        static SyncTimelineEvent ActiveEvent(SyncRunInfoDto active, SyncScheduleTimeline timeline,
            int color, SyncTimelineScheduleInfo info, CultureInfo culture)
        {
            var now = NowOf(timeline);
            var tip = NewTip(ActiveName(active), info, color);

            if (active.State == SyncRunState.Queued)
            {
                // Without a parseable queue time the marker still sits at now, and the status
                // leaves out the time.
                var queued = ParseLocal(active.QueuedIso) ?? now;
                AddRow(tip, "Status",
                    ParseLocal(active.QueuedIso) == null ? "Queued" : "Queued since " + queued.ToString("HH:mm", culture),
                    "starts when a slot and its targets are free");
                return new SyncTimelineEvent { Kind = SyncTimelineMarkerKind.Queued, StartLocal = now, EndLocal = now, ColorIndex = color, Tip = tip };
            }

            if (active.State == SyncRunState.Failed)
            {
                // The start falls back to the queue time, then now. A missing finish time gives a
                // zero-length mark that reads "under a minute".
                var start = ParseLocal(active.StartedIso) ?? ParseLocal(active.QueuedIso) ?? now;
                var end = ParseLocal(active.FinishedIso) ?? start;
                AddRow(tip, "Result", string.IsNullOrWhiteSpace(active.ErrorMessage) ? "Failed" : "Failed: " + active.ErrorMessage, tone: SyncTimelineTipTone.Error);
                AddRow(tip, "Ran", start.ToString(ShortTime, culture) + " - " + end.ToString("HH:mm", culture), "(" + FormatElapsed(end - start) + ")");
                return new SyncTimelineEvent
                {
                    Kind = SyncTimelineMarkerKind.Past,
                    StartLocal = start,
                    EndLocal = end,
                    ColorIndex = color,
                    Succeeded = false,
                    Tip = tip,
                };
            }

            // A missing or unparseable start puts the bar's start at now, giving it zero length.
            var runStart = ParseLocal(active.StartedIso) ?? now;
            AddRow(tip, "Status", "Running for " + FormatElapsed(now - runStart), tone: SyncTimelineTipTone.Accent);
            AddRow(tip, "Started", runStart.ToString(ShortTime, culture));
            if (info != null)
                AddRow(tip, "Typical", TypicalValue(timeline, info.Id));

            return new SyncTimelineEvent
            {
                Kind = SyncTimelineMarkerKind.Running,
                StartLocal = runStart,
                EndLocal = now,
                ColorIndex = color,
                Tip = tip,
            };
        }

        static SyncTimelineListItem PlannedItem(PlacedRun p, IReadOnlyDictionary<Guid, SyncTimelineScheduleInfo> byId,
            IReadOnlyDictionary<Guid, int> colors, IReadOnlyDictionary<Guid, List<string>> conflictNames,
            SyncScheduleTimeline timeline, DateTime now, CultureInfo culture)
        {
            byId.TryGetValue(p.Run.ScheduleId, out var info);
            // An unknown schedule leaves the colour at 0.
            colors.TryGetValue(p.Run.ScheduleId, out var color);
            var item = new SyncTimelineListItem
            {
                ScheduleId = p.Run.ScheduleId,
                StartLocal = p.Start,
                TimeText = p.Start.ToString("HH:mm", culture),
                Name = p.Run.ScheduleName,
                ScopeText = info?.ScopeText ?? string.Empty,
                ScheduleType = info?.ScheduleType ?? SyncScheduleType.Never,
                ColorIndex = color,
                CountdownText = FormatCountdown(p.Start - now),
                DurationText = TypicalText(timeline, p.Run.ScheduleId),
                HasConflict = p.Run.HasConflict,
                State = SyncTimelineListState.Planned,
                StatusText = "Planned",
            };
            if (p.Waiting)
            {
                item.State = SyncTimelineListState.Waiting;
                item.StatusText = string.Format("Waits for {0}, planned {1}", p.WaitedFor, p.Run.StartLocal.ToString("HH:mm", culture));
            }
            else if (p.Skipped)
            {
                item.State = SyncTimelineListState.Skipped;
                item.StatusText = string.Format("Skipped if {0} is still running", p.WaitedFor);
            }
            if (p.Run.HasConflict && conflictNames.TryGetValue(p.Run.ScheduleId, out var names))
                item.ConflictText = string.Format("Shares a target with {0}", string.Join(", ", names));
            return item;
        }

        static SyncTimelineListItem ActiveItem(SyncRunInfoDto active, IReadOnlyDictionary<Guid, SyncTimelineScheduleInfo> byId,
            IReadOnlyDictionary<Guid, int> colors, SyncScheduleTimeline timeline, DateTime now, CultureInfo culture)
        {
            // Only the first schedule decides colour, scope and typical time, while the name joins
            // all schedule names. Guid.Empty marks a run without a schedule, which takes
            // OtherRunsColorIndex.
            var scheduleId = active.ScheduleIds?.FirstOrDefault() ?? Guid.Empty;
            SyncTimelineScheduleInfo info = null;
            if (scheduleId != Guid.Empty)
                byId.TryGetValue(scheduleId, out info);

            var item = new SyncTimelineListItem
            {
                ScheduleId = scheduleId,
                Name = ActiveName(active),
                ScopeText = string.IsNullOrEmpty(active.ScopeSummary) ? info?.ScopeText ?? string.Empty : active.ScopeSummary,
                ScheduleType = info?.ScheduleType ?? SyncScheduleType.Never,
                ColorIndex = colors.TryGetValue(scheduleId, out var color) ? color : OtherRunsColorIndex,
                IsOtherRuns = scheduleId == Guid.Empty,
                DurationText = scheduleId == Guid.Empty ? string.Empty : TypicalText(timeline, scheduleId),
            };

            if (active.State == SyncRunState.Queued)
            {
                var queued = ParseLocal(active.QueuedIso) ?? now;
                item.State = SyncTimelineListState.Queued;
                item.StartLocal = queued;
                item.TimeText = queued.ToString("HH:mm", culture);
                item.StatusText = "Queued";
                item.CountdownText = "waiting " + FormatElapsed(now - queued);
            }
            else if (active.State == SyncRunState.Failed)
            {
                // A failed item is timed by its finish, falling back to its start, then its queue
                // time, then now.
                var failed = ParseLocal(active.FinishedIso) ?? ParseLocal(active.StartedIso) ?? ParseLocal(active.QueuedIso) ?? now;
                item.State = SyncTimelineListState.Failed;
                item.StartLocal = failed;
                item.TimeText = failed.ToString("HH:mm", culture);
                item.StatusText = string.IsNullOrWhiteSpace(active.ErrorMessage) ? "Failed" : "Failed: " + active.ErrorMessage;
                item.CountdownText = string.Format("failed {0} ago", FormatElapsed(now - failed));
            }
            else
            {
                var start = ParseLocal(active.StartedIso) ?? now;
                item.State = SyncTimelineListState.Running;
                item.StartLocal = start;
                item.TimeText = start.ToString("HH:mm", culture);
                item.StatusText = "Running";
                item.CountdownText = "for " + FormatElapsed(now - start);
            }
            return item;
        }

        /// <summary>The typical duration of a schedule, when the server knows it.</summary>
        static int? TypicalMinutes(SyncScheduleTimeline timeline, Guid scheduleId)
        {
            // Zero or negative minutes count as unknown.
            return timeline.TypicalDurationMinutes != null
                && timeline.TypicalDurationMinutes.TryGetValue(scheduleId, out var minutes) && minutes > 0
                    ? minutes
                    : (int?)null;
        }

        /// <summary>The List column, "Sync not run" when the server has nothing to go on yet.</summary>
        static string TypicalText(SyncScheduleTimeline timeline, Guid scheduleId)
        {
            var minutes = TypicalMinutes(timeline, scheduleId);
            return minutes == null ? "Sync not run" : string.Format(CultureInfo.CurrentCulture, "About {0}", FormatElapsed(TimeSpan.FromMinutes(minutes.Value)));
        }

        /// <summary>The tooltip Typical row, "not known yet" when the server has nothing to go on yet.</summary>
        static string TypicalValue(SyncScheduleTimeline timeline, Guid scheduleId)
        {
            var minutes = TypicalMinutes(timeline, scheduleId);
            return minutes == null ? "not known yet" : string.Format(CultureInfo.CurrentCulture, "about {0}", FormatElapsed(TimeSpan.FromMinutes(minutes.Value)));
        }

        static string DayHeader(DateTime day, DateTime now, CultureInfo culture)
        {
            // day carries no time of day, so it compares directly with now.Date.
            if (day == now.Date) return "Today";
            if (day == now.Date.AddDays(1)) return "Tomorrow";
            return day.ToString("dddd d MMMM", culture);
        }

        static string ActiveName(SyncRunInfoDto active)
        {
            if (active.ScheduleNames != null && active.ScheduleNames.Count > 0)
                return string.Join(", ", active.ScheduleNames);
            // RunNow takes precedence over IsCatchUp.
            return !active.RunNow
                ? active.IsCatchUp ? "Catch-up run" : "Sync"
                : "Run Now";
        }

        static DateTime? ParseLocal(string iso)
        {
            if (string.IsNullOrWhiteSpace(iso)) return null;
            if (!DateTime.TryParse(iso, CultureInfo.InvariantCulture,
                DateTimeStyles.RoundtripKind, out var parsed)) return null;
            // RoundtripKind gives Utc for a trailing Z, and those values are converted to local
            // time. A string with an offset is already converted to local time by the parse, and
            // one without a suffix is taken as local. DateTime comparison and subtraction ignore
            // Kind, so the mixed kinds still line up with NowLocal.
            return parsed.Kind == DateTimeKind.Utc ? parsed.ToLocalTime() : DateTime.SpecifyKind(parsed, DateTimeKind.Unspecified);
        }

        /// <summary>
        /// An unset NowLocal falls back to FromLocal.
        /// </summary>
        static DateTime NowOf(SyncScheduleTimeline timeline)
            => timeline.NowLocal != default ? timeline.NowLocal : timeline.FromLocal;

        /// <summary>
        /// Schedules grouped by scope, in the order the groups first appear, then in the order given,
        /// so schedules sharing a scope stay in one run of rows under a shared header.
        /// </summary>
        internal static IEnumerable<SyncTimelineScheduleInfo> OrderByGroup(IReadOnlyList<SyncTimelineScheduleInfo> schedules)
        {
            var groupOrder = new List<string>();
            foreach (var info in schedules.Where(s => s != null))
            {
                var key = info.ScopeText ?? string.Empty;
                // Scopes are grouped ignoring case, and a null scope counts as empty. Example:
                // scopes A, B, a give the order A, a, B.
                if (!groupOrder.Contains(key, StringComparer.OrdinalIgnoreCase))
                    groupOrder.Add(key);
            }
            return schedules.Where(s => s != null)
                .Select((s, i) => new { s, i })
                .OrderBy(x => groupOrder.FindIndex(g => string.Equals(g, x.s.ScopeText ?? string.Empty, StringComparison.OrdinalIgnoreCase)))
                .ThenBy(x => x.i)
                .Select(x => x.s);
        }

        /// <summary>One colour per schedule, cycling through the palette, so its runs never change colour.</summary>
        internal static Dictionary<Guid, int> ColorMap(IReadOnlyList<SyncTimelineScheduleInfo> schedules)
        {
            var result = new Dictionary<Guid, int>();
            var next = 0;
            foreach (var info in schedules.Where(s => s != null))
            {
                // A repeated Id keeps its first colour and does not advance the cycle. Example:
                // five schedules get 0, 1, 2, 3, 0.
                if (!result.ContainsKey(info.Id))
                    result[info.Id] = next++ % ColorCount;
            }
            return result;
        }

        static Dictionary<Guid, List<string>> ConflictNames(SyncScheduleTimeline timeline)
        {
            var result = new Dictionary<Guid, List<string>>();
            foreach (var conflict in timeline.Conflicts ?? new List<SyncScheduleConflict>())
            {
                // Each schedule collects the names from the other side, so A lists B's name and B
                // lists A's.
                AddName(result, conflict.ScheduleIdA, conflict.ScheduleNameB);
                AddName(result, conflict.ScheduleIdB, conflict.ScheduleNameA);
            }
            return result;
        }

        static void AddName(Dictionary<Guid, List<string>> map, Guid id, string name)
        {
            if (!map.TryGetValue(id, out var list)) map[id] = list = new List<string>();
            // Names are deduplicated by ordinal, case-sensitive comparison.
            if (!list.Contains(name)) list.Add(name);
        }

        /// <summary>
        /// Gives every run the span the UI draws it on. Runs are taken in start order; a run that
        /// overlaps an already placed run of another schedule sharing a target is pushed behind the
        /// run that ends last, or marked as skipped when its schedule skips on overlap.
        /// </summary>
        static List<PlacedRun> Place(IEnumerable<SyncScheduleTimelineRun> runs,
            IReadOnlyList<SyncTimelineScheduleInfo> schedules)
        {
            // When an Id appears twice, the first entry's overlap behaviour wins.
            var behaviorById = schedules.Where(s => s != null)
                .GroupBy(s => s.Id)
                .ToDictionary(g => g.Key, g => g.First().OverlapBehavior);
            var result = new List<PlacedRun>();

            // Whether two runs share a target is asked for the same pairs again and again, so the
            // answer is cached by the signature of both runs' resource keys.
            var shares = new Dictionary<string, bool>(StringComparer.Ordinal);
            var signatures = new Dictionary<SyncScheduleTimelineRun, string>();
            string SignatureOf(SyncScheduleTimelineRun r)
            {
                // The signature is cached per run. Two runs with the same keys in the same order
                // share cache entries.
                if (!signatures.TryGetValue(r, out var signature))
                    signatures[r] = signature = string.Join("\u001F", r.ResourceKeys ?? new List<string>());
                return signature;
            }
            bool Shares(SyncScheduleTimelineRun a, SyncScheduleTimelineRun b)
            {
                // The key is ordered, so (a, b) and (b, a) are cached separately. The two
                // control-character separators keep the keys inside one run apart from the join
                // between the two runs.
                var key = SignatureOf(a) + "\u001E" + SignatureOf(b);
                if (!shares.TryGetValue(key, out var shared))
                    shares[key] = shared = SyncScheduleConflictDetector.SharedKeys(a.ResourceKeys ?? new List<string>(), b.ResourceKeys ?? new List<string>()).Count > 0;
                return shared;
            }

            // How far past its own planned start any placed run reaches, so the walk back through the
            // placed runs knows where it can stop.
            var waitShift = TimeSpan.Zero;
            // OrderBy is stable, so runs with equal starts are placed in input order, and the
            // earlier one can make the later one wait.
            foreach (var run in (runs ?? Enumerable.Empty<SyncScheduleTimelineRun>())
                .Where(r => r != null).OrderBy(r => r.StartLocal))
            {
                var draw = new PlacedRun { Run = run, Start = run.StartLocal, End = run.EndLocal };
                var length = run.EndLocal - run.StartLocal;
                // A schedule missing from the list waits rather than skips.
                var behavior = behaviorById.TryGetValue(run.ScheduleId, out var b) ? b : ScheduleOverlapBehavior.Wait;
                // Each pass looks for the blocker that ends last on the current span. Moving
                // behind it can make the run hit another run, so the scan repeats. The loop stops
                // after 100 moves, and the run keeps whatever span it has reached by then.
                for (int safety = 0; safety < 100; safety++)
                {
                    PlacedRun blocking = null;
                    // Walks the newest placed runs first. Runs of the same schedule never block
                    // each other, and a span that only touches another at its edge does not
                    // overlap it. The End test comes before Shares, so the target comparison is
                    // only paid for a run that would replace the current blocker. On equal ends
                    // the run placed earlier wins.
                    for (int i = result.Count - 1; i >= 0; i--)
                    {
                        var other = result[i];
                        // Runs are placed in start order, so once no earlier run can reach this one
                        // the walk stops.
                        if (other.Run.StartLocal + waitShift <= draw.Start) break;
                        // A skipped run runs nothing, so it cannot be what this one waits for.
                        if (other.Skipped || other.Run.ScheduleId == run.ScheduleId
                            || other.End <= draw.Start || other.Start >= draw.End) continue;
                        // Of the overlapping runs sharing a target, the one that ends last is the
                        // one this run waits for.
                        if (blocking == null || other.End >= blocking.End)
                            if (Shares(run, other.Run))
                                blocking = other;
                    }
                    if (blocking == null) break;
                    // A skipping run keeps its planned span and stops at the first blocker found.
                    // It is still placed, and later runs pass over it when looking for what they
                    // wait for.
                    if (behavior == ScheduleOverlapBehavior.Skip)
                    {
                        draw.Skipped = true;
                        draw.WaitedFor = blocking.Run.ScheduleName;
                        break;
                    }
                    draw.Waiting = true;
                    draw.WaitedFor = blocking.Run.ScheduleName;
                    // A waiting run keeps its own length. Example: a run planned 10:00 to 10:30
                    // behind a run ending at 10:45 is drawn from 10:45 to 11:15.
                    draw.Start = blocking.End;
                    draw.End = blocking.End + length;
                }
                // waitShift only ever grows. It holds the furthest any placed run reaches past its
                // own planned start, counting plain run length as well as waiting. Example: a run
                // planned at 10:00 and pushed to end at 11:15 gives 1 h 15 min, so later scans go
                // back through every run planned after draw.Start minus 1 h 15 min.
                if (draw.End - run.StartLocal > waitShift) waitShift = draw.End - run.StartLocal;
                result.Add(draw);
            }
            return result;
        }

        sealed class PlacedRun
        {
            public SyncScheduleTimelineRun Run;
            public DateTime Start;
            public DateTime End;
            public bool Waiting;
            public bool Skipped;
            public string WaitedFor;
        }
    }
}
