using System;
using System.Collections.Generic;
using System.Windows;

using AlroRex.Settings;
using static PelbeFen.Enums;
using TordeNia;

namespace CalteVan.Wrapper
{
    /// <summary>
    /// Bindable wrapper for sync schedule configuration.
    /// </summary>
    public class SyncScheduleModelWrapper : ModelWrapper<SyncScheduleModel>
    {
        public SyncScheduleModelWrapper(SyncScheduleModel model) : base(model) { }

        // ── Public bindable properties ──

        /// <summary>
        /// Gets or sets the sync schedule type; raises property-changed for all
        /// dependent UI-enablement and visibility properties.
        /// </summary>
        public SyncScheduleType ScheduleType
        {
            get => GetValue<SyncScheduleType>(nameof(ScheduleType));
            set
            {
                // The early return skips the change notifications when the value is unchanged. The
                // computed properties below read Model.ScheduleType directly, so each of them must
                // be raised here whenever the type changes.
                if (ScheduleType == value)
                    return;

                // SetValue must run before the notifications, because the computed properties are
                // reevaluated as each notification is raised.
                SetValue(value, nameof(ScheduleType));
                RaisePropertyChanged(nameof(IsHourlySelected));
                RaisePropertyChanged(nameof(IsDailySelected));
                RaisePropertyChanged(nameof(IsWeeklySelected));
                RaisePropertyChanged(nameof(IsMonthlySelected));
                RaisePropertyChanged(nameof(IsDayOfWeekSelected));
                RaisePropertyChanged(nameof(IsNeverSelected));
                RaisePropertyChanged(nameof(IsScheduleEnabled));
                RaisePropertyChanged(nameof(IsTimePickerEnabled));
                RaisePropertyChanged(nameof(IsDayOfWeekPickerEnabled));
                RaisePropertyChanged(nameof(IsMonthlyDayPickerEnabled));
                RaisePropertyChanged(nameof(IsWeekRankPickerEnabled));
            }
        }

        public int HourlyInterval
        {
            get => GetValue<int>(nameof(HourlyInterval));
            set => SetValue(value, nameof(HourlyInterval));
        }

        public DateTime ScheduleTime
        {
            get => GetValue<DateTime>(nameof(ScheduleTime));
            set
            {
                // Setting an equal time does nothing and raises no notifications.
                if (ScheduleTime == value)
                    return;

                SetValue(value, nameof(ScheduleTime));
                // ScheduleHour, ScheduleMinute, IsAM, IsPM and AmPmText are all derived from
                // ScheduleTime and have no storage of their own, so every write to the time must
                // raise all of them.
                RaiseTimeDerivedPropertiesChanged();
            }
        }

        /// <summary>
        /// 12-hour display hour (1–12) for the UI time picker.
        /// </summary>
        public int ScheduleHour
        {
            get
            {
                // Maps 24-hour time to 12-hour display: hours 0 and 12 both give 0, which is shown
                // as 12. For example, 00:30 shows as 12 AM and 13:00 shows as 1.
                var hour12 = ScheduleTime.Hour % 12;
                return hour12 == 0 ? 12 : hour12;
            }
            set
            {
                if (ScheduleHour == value)
                    return;

                var time = ScheduleTime;
                // Converts the 1–12 picker value to 24-hour time while keeping the current half of
                // the day. In the morning 12 maps to 0 (12 AM is 00:xx). In the afternoon 12 stays
                // 12 and 1–11 become 13–23, so 3 PM gives 15. A value outside 1–12 gives an hour
                // outside 0–23, and the DateTime constructor throws.
                var hour24 = time.Hour < 12
                    ? (value == 12 ? 0 : value)
                    : (value == 12 ? 12 : value + 12);

                // Rebuilding the time from its parts drops seconds and sub-second ticks and keeps
                // the Kind as Unspecified. This can make the new value differ from the stored time
                // even when the hour is unchanged.
                var newTime = new DateTime(time.Year, time.Month, time.Day, hour24, time.Minute, 0);
                if (newTime == time)
                    return;

                // Writes the value with SetValue directly instead of through the ScheduleTime
                // setter, so the derived properties are raised only once, on the next line.
                SetValue(newTime, nameof(ScheduleTime));
                RaiseTimeDerivedPropertiesChanged();
            }
        }

        public int ScheduleMinute
        {
            get => ScheduleTime.Minute;
            set
            {
                if (ScheduleTime.Minute == value)
                    return;

                var time = ScheduleTime;
                // The minute must be in 0–59, or the DateTime constructor throws. Seconds are
                // reset to zero, as in the hour setter.
                var newTime = new DateTime(time.Year, time.Month, time.Day, time.Hour, value, 0);
                if (newTime == time)
                    return;

                SetValue(newTime, nameof(ScheduleTime));
                RaiseTimeDerivedPropertiesChanged();
            }
        }

        public bool IsAM
        {
            get => ScheduleTime.Hour < 12;
            set
            {
                if (IsAM == value)
                    return;

                var time = ScheduleTime;
                // Keeps the hour within its half of the day and only moves it across noon. For
                // example, 15:00 becomes 03:00 when switched to AM, and 03:00 becomes 15:00 when
                // switched to PM.
                var hour12 = time.Hour % 12;
                var hour24 = value ? hour12 : hour12 + 12;

                var newTime = new DateTime(time.Year, time.Month, time.Day, hour24, time.Minute, 0);
                if (newTime == time)
                    return;

                SetValue(newTime, nameof(ScheduleTime));
                RaiseTimeDerivedPropertiesChanged();
            }
        }

        public bool IsPM
        {
            get => !IsAM;
            set
            {
                // Setting IsPM to false is ignored. Only IsAM = true moves the time back to the
                // morning, so two radio buttons bound to these properties cannot clear each other.
                if (!value) return;
                IsAM = false;
            }
        }

        /// <summary>
        /// Two-way text surface for the AM/PM time-of-day field; parses the
        /// incoming string and updates <see cref="IsAM"/>/<see cref="IsPM"/>.
        /// </summary>
        public string AmPmText
        {
            get => IsAM ? "AM" : "PM";
            set
            {
                if (string.IsNullOrWhiteSpace(value))
                    return;

                // Any text other than "AM" (case-insensitive) counts as PM, so "pm", "P" or typos
                // all select the afternoon. Null or whitespace leaves the time unchanged.
                var parsedIsAm = string.Equals(value, "AM", StringComparison.OrdinalIgnoreCase);
                if (IsAM == parsedIsAm)
                    return;

                IsAM = parsedIsAm;
            }
        }

        public DayOfWeek ScheduleDay
        {
            get => GetValue<DayOfWeek>(nameof(ScheduleDay));
            set => SetValue(value, nameof(ScheduleDay));
        }

        public int ScheduleDate
        {
            get => GetValue<int>(nameof(ScheduleDate));
            set => SetValue(value, nameof(ScheduleDate));
        }

        public int ScheduleRank
        {
            get => GetValue<int>(nameof(ScheduleRank));
            set => SetValue(value, nameof(ScheduleRank));
        }

        public int OffsetDay
        {
            get => GetValue<int>(nameof(OffsetDay));
            set => SetValue(value, nameof(OffsetDay));
        }

        // ── Runtime options ──

        public bool LaunchConfigManagerSupSync
        {
            get => GetValue<bool>(nameof(LaunchConfigManagerSupSync));
            set => SetValue(value, nameof(LaunchConfigManagerSupSync));
        }

        public bool RunMissedSyncOnStartup
        {
            get => GetValue<bool>(nameof(RunMissedSyncOnStartup));
            set => SetValue(value, nameof(RunMissedSyncOnStartup));
        }

        // ── Sync priority settings ──

        /// <summary>
        /// Whether sync priority filtering is enabled, which determines
        /// whether the priority settings are editable.
        /// </summary>
        public bool EnableSyncPriority
        {
            get => GetValue<bool>(nameof(EnableSyncPriority));
            set
            {
                if (EnableSyncPriority == value)
                    return;

                SetValue(value, nameof(EnableSyncPriority));
                // IsSyncPriorityConfigEnabled mirrors this value, so it has to be notified
                // alongside it.
                RaisePropertyChanged(nameof(IsSyncPriorityConfigEnabled));
            }
        }

        public WsusSecurityRating SyncPriorityMinimumSeverity
        {
            get => GetValue<WsusSecurityRating>(nameof(SyncPriorityMinimumSeverity));
            set => SetValue(value, nameof(SyncPriorityMinimumSeverity));
        }

        public int SyncPriorityMinimumCveCount
        {
            get => GetValue<int>(nameof(SyncPriorityMinimumCveCount));
            set => SetValue(value, nameof(SyncPriorityMinimumCveCount));
        }

        // ── Computed UI-enablement properties ──

        public bool IsNeverSelected => Model.ScheduleType == SyncScheduleType.Never;
        public bool IsHourlySelected => Model.ScheduleType == SyncScheduleType.Hourly;
        public bool IsDailySelected => Model.ScheduleType == SyncScheduleType.Daily;
        public bool IsWeeklySelected => Model.ScheduleType == SyncScheduleType.Weekly;
        /// <summary>
        /// Both monthly variants share one selection flag. Only Monthly also enables the
        /// day-number picker.
        /// </summary>
        public bool IsMonthlySelected => Model.ScheduleType == SyncScheduleType.Monthly ||
                                          Model.ScheduleType == SyncScheduleType.LastDayOfTheMonth;
        /// <summary>
        /// Both day-of-week variants share this flag. Only DayOfTheNthWeek also enables the
        /// week-rank picker.
        /// </summary>
        public bool IsDayOfWeekSelected => Model.ScheduleType == SyncScheduleType.DayOfTheNthWeek ||
                                            Model.ScheduleType == SyncScheduleType.LastWeekDayOfTheMonth;

        /// <summary>
        /// Whether any schedule type other than "Never" is active;
        /// controls whether the entire schedule-config group is editable.
        /// </summary>
        public bool IsScheduleEnabled => Model.ScheduleType != SyncScheduleType.Never;

        /// <summary>
        /// Whether the time-picker controls are enabled (any schedule mode
        /// except Never or Hourly).
        /// </summary>
        public bool IsTimePickerEnabled => Model.ScheduleType != SyncScheduleType.Never &&
                                            Model.ScheduleType != SyncScheduleType.Hourly;

        /// <summary>
        /// Whether the day-of-week picker is enabled for schedule types
        /// that allow a weekday selection (Weekly, DayOfTheNthWeek, LastWeekDayOfTheMonth).
        /// </summary>
        public bool IsDayOfWeekPickerEnabled => Model.ScheduleType == SyncScheduleType.Weekly ||
                                                 Model.ScheduleType == SyncScheduleType.DayOfTheNthWeek ||
                                                 Model.ScheduleType == SyncScheduleType.LastWeekDayOfTheMonth;

        /// <summary>
        /// Whether the monthly-day number picker is enabled (Monthly schedule type only).
        /// </summary>
        public bool IsMonthlyDayPickerEnabled => Model.ScheduleType == SyncScheduleType.Monthly;

        /// <summary>
        /// Whether the week-rank ordinal picker is enabled
        /// (DayOfTheNthWeek schedule type only).
        /// </summary>
        public bool IsWeekRankPickerEnabled => Model.ScheduleType == SyncScheduleType.DayOfTheNthWeek;

        /// <summary>
        /// Whether priority-override fields should be interactive.
        /// </summary>
        public bool IsSyncPriorityConfigEnabled => EnableSyncPriority;

        // ── MVVM helpers ──

        /// <summary>
        /// Copies the values of a <see cref="SyncScheduleModel"/> into this wrapper.
        /// </summary>
        public override void LoadFrom(SyncScheduleModel sourceModel)
        {
            // A null source leaves the current values untouched. The assignments go through the
            // setters, so each one raises its own notifications.
            if (sourceModel == null) return;

            // ScheduleType is assigned first, so the enablement flags are already updated before
            // the values they govern arrive.
            ScheduleType = sourceModel.ScheduleType;
            HourlyInterval = sourceModel.HourlyInterval;
            ScheduleTime = sourceModel.ScheduleTime;
            ScheduleDay = sourceModel.ScheduleDay;
            ScheduleDate = sourceModel.ScheduleDate;
            ScheduleRank = sourceModel.ScheduleRank;
            OffsetDay = sourceModel.OffsetDay;
            LaunchConfigManagerSupSync = sourceModel.LaunchConfigManagerSupSync;
            RunMissedSyncOnStartup = sourceModel.RunMissedSyncOnStartup;
            EnableSyncPriority = sourceModel.EnableSyncPriority;
            SyncPriorityMinimumSeverity = sourceModel.SyncPriorityMinimumSeverity;
            SyncPriorityMinimumCveCount = sourceModel.SyncPriorityMinimumCveCount;
        }

        /// <summary>
        /// Writes the current wrapper state back into the core settings object.
        /// </summary>
        public void ApplyTo(CoreSettings coreSettings)
        {
            // A null target is ignored silently, and nothing is written.
            if (coreSettings == null) return;

            coreSettings.ScheduleMethod = ScheduleType;
            coreSettings.HourlyInterval = HourlyInterval;
            coreSettings.ScheduleTime = ScheduleTime;
            coreSettings.ScheduleDay = ScheduleDay;
            coreSettings.ScheduleDate = ScheduleDate;
            coreSettings.ScheduleRank = ScheduleRank;
            coreSettings.OffsetDay = OffsetDay;
            // AddOffsetDay is derived rather than stored: any positive offset switches it on. Zero
            // or negative offsets switch it off.
            coreSettings.AddOffsetDay = OffsetDay > 0;
            coreSettings.LaunchConfigManagerSupSync = LaunchConfigManagerSupSync;
            coreSettings.RunMissedSyncOnStartup = RunMissedSyncOnStartup;
            coreSettings.EnableSyncPriority = EnableSyncPriority;
            coreSettings.SyncPriorityMinimumSeverity = SyncPriorityMinimumSeverity;
            coreSettings.SyncPriorityMinimumCveCount = SyncPriorityMinimumCveCount;
        }

        protected override IEnumerable<string> ValidateProperty(string propertyName)
        {
            // Schedule fields have no validation rules.
            yield break;
        }

        private void RaiseTimeDerivedPropertiesChanged()
        {
            RaisePropertyChanged(nameof(ScheduleTime));
            RaisePropertyChanged(nameof(ScheduleHour));
            RaisePropertyChanged(nameof(ScheduleMinute));
            RaisePropertyChanged(nameof(IsAM));
            RaisePropertyChanged(nameof(IsPM));
            RaisePropertyChanged(nameof(AmPmText));
        }
    }
}
