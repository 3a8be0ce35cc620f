using CalteVan.UIResources;
using TordeNia.Intune;
using System;
using System.Windows.Input;
using InstallTime = TordeNia.Intune.mobileAppAssignmentSettingsInstallTimeSettings.mobileAppAssignmentSettingsInstallTime;

namespace CalteVan.ViewModel.Intune.AssignmentManager
{
    /// <summary>
    /// One group assignment's settings: when the app becomes available and its installation
    /// deadline (fixed dates, or day offsets with a time), in UTC or the device's time zone, and the
    /// restart grace period with its countdown and snooze. OK is possible while the deadline comes
    /// after the availability.
    /// </summary>
    public class AssignmentEditorViewModel : ViewModelBase
    {
        public const int DefaultGracePeriodMinutes = 1440;
        public const int DefaultCountdownMinutes = 15;
        public const int DefaultSnoozeMinutes = 240;

        private readonly Func<DateTime> _now;
        private bool _useLocalTime;
        private bool _hasAvailability;
        private DateTime _availability;
        private int _availabilityOffsetDays;
        private bool _hasDeadline;
        private DateTime _deadline;
        private int _deadlineOffsetDays;
        private bool _hasRestartGracePeriod;
        private int _gracePeriodMinutes = DefaultGracePeriodMinutes;
        private int _countdownMinutes = DefaultCountdownMinutes;
        private bool _hasSnooze;
        private int _snoozeMinutes = DefaultSnoozeMinutes;

        public AssignmentEditorViewModel(mobileAppAssignmentSettings settings, MobileAppAssignment.installIntent intent,
            InstallTime installTimeManagementMethod, string groupName, Func<DateTime> now = null)
            : base(null)
        {
            _now = now ?? (() => DateTime.Now);
            Intent = intent;
            InstallTimeMethod = installTimeManagementMethod;
            Title = "Assignment settings: " + groupName;
            GroupName = groupName;

            _availability = _now();
            _deadline = _now();
            mobileAppAssignmentSettingsInstallTimeSettings time = settings?.installTimeSettings;
            if (time != null)
            {
                _useLocalTime = time.useLocalTime;
                if (installTimeManagementMethod == InstallTime.offset)
                {
                    _hasAvailability = time.startDateOffset.HasValue;
                    _availabilityOffsetDays = Math.Max(0, time.startDateOffset ?? 0);
                    _availability = time.startTimeOffset ?? _availability;
                    _hasDeadline = _hasAvailability && time.deadlineDateOffset.HasValue;
                    _deadlineOffsetDays = Math.Max(0, time.deadlineDateOffset ?? 0);
                    _deadline = time.deadlineTimeOffset ?? _deadline;
                }
                else
                {
                    _hasAvailability = time.startDateTime.HasValue;
                    _availability = time.startDateTime ?? _availability;
                    _hasDeadline = time.deadlineDateTime.HasValue;
                    _deadline = time.deadlineDateTime ?? _deadline;
                }
            }

            mobileAppAssignmentSettingsRestartSettings restart = settings?.restartSettings;
            if (restart?.gracePeriodInMinutes != null && restart.countdownDisplayBeforeRestartInMinutes != null)
            {
                _hasRestartGracePeriod = true;
                _gracePeriodMinutes = restart.gracePeriodInMinutes.Value;
                _countdownMinutes = restart.countdownDisplayBeforeRestartInMinutes.Value;
            }

            if (restart?.restartNotificationSnoozeDurationInMinutes != null)
            {
                _hasSnooze = true;
                _snoozeMinutes = restart.restartNotificationSnoozeDurationInMinutes.Value;
            }

            OkCommand = new DelegateCommand(() => DialogResult = true, () => IsProperlySetup);
            CancelCommand = new DelegateCommand(() => DialogResult = false);
            RestoreDefaultsCommand = new DelegateCommand(RestoreDefaults, () => HasRestartGracePeriod || HasSnooze);
        }

        public string GroupName { get; }

        public MobileAppAssignment.installIntent Intent { get; }

        /// <summary>An app that is only offered has no deadline.</summary>
        public bool IsAvailableIntent => Intent == MobileAppAssignment.installIntent.available
            || Intent == MobileAppAssignment.installIntent.availableWithoutEnrollment;

        public InstallTime InstallTimeMethod { get; }

        public bool IsOffset => InstallTimeMethod == InstallTime.offset;

        public bool UseLocalTime { get => _useLocalTime; set => Set(ref _useLocalTime, value); }

        public bool HasAvailability
        {
            get => _hasAvailability;
            set
            {
                if (Set(ref _hasAvailability, value) && !value)
                {
                    HasDeadline = false;
                }
            }
        }

        /// <summary>The availability date (fixed) or the time of day (offset).</summary>
        public DateTime Availability { get => _availability; set => Set(ref _availability, value); }

        public int AvailabilityOffsetDays { get => _availabilityOffsetDays; set => Set(ref _availabilityOffsetDays, Math.Max(0, value)); }

        public bool HasDeadline { get => _hasDeadline; set => Set(ref _hasDeadline, value && !IsAvailableIntent); }

        /// <summary>The deadline date (fixed) or the time of day (offset).</summary>
        public DateTime Deadline { get => _deadline; set => Set(ref _deadline, value); }

        public int DeadlineOffsetDays { get => _deadlineOffsetDays; set => Set(ref _deadlineOffsetDays, Math.Max(0, value)); }

        /// <summary>Switching the grace period off also switches the snooze off.</summary>
        public bool HasRestartGracePeriod
        {
            get => _hasRestartGracePeriod;
            set
            {
                if (Set(ref _hasRestartGracePeriod, value) && !value)
                {
                    HasSnooze = false;
                }
            }
        }

        public int GracePeriodMinutes
        {
            get => _gracePeriodMinutes;
            set
            {
                if (Set(ref _gracePeriodMinutes, Math.Max(1, value)) && CountdownMinutes > _gracePeriodMinutes)
                {
                    CountdownMinutes = _gracePeriodMinutes;
                }
            }
        }

        /// <summary>At most the grace period.</summary>
        public int CountdownMinutes { get => _countdownMinutes; set => Set(ref _countdownMinutes, Math.Min(GracePeriodMinutes, Math.Max(1, value))); }

        /// <summary>The snooze is only offered with a grace period.</summary>
        public bool HasSnooze { get => _hasSnooze; set => Set(ref _hasSnooze, value && HasRestartGracePeriod); }

        /// <summary>At most half of what the grace period leaves after the countdown (at least 1).</summary>
        public int MaxSnoozeMinutes => Math.Max(1, (GracePeriodMinutes - CountdownMinutes) / 2);

        public int SnoozeMinutes { get => _snoozeMinutes; set => Set(ref _snoozeMinutes, Math.Min(MaxSnoozeMinutes, Math.Max(1, value))); }

        /// <summary>Without a deadline, or with one after the availability.</summary>
        public bool IsProperlySetup
        {
            get
            {
                if (!HasDeadline)
                {
                    return true;
                }

                if (!IsOffset)
                {
                    return HasAvailability && Availability < Deadline;
                }

                // Offsets compare the day offsets and the times of day on one date.
                DateTime today = _now().Date;
                return today.Add(Deadline.TimeOfDay).AddDays(DeadlineOffsetDays) > today.Add(Availability.TimeOfDay).AddDays(AvailabilityOffsetDays);
            }
        }

        /// <summary>The edited settings, built anew on each read.</summary>
        public mobileAppAssignmentSettings AssignmentSettings
        {
            get
            {
                var time = new mobileAppAssignmentSettingsInstallTimeSettings { useLocalTime = UseLocalTime };
                if (IsOffset)
                {
                    if (HasAvailability)
                    {
                        time.startDateOffset = AvailabilityOffsetDays;
                        time.startTimeOffset = Availability;
                    }

                    if (HasAvailability && HasDeadline)
                    {
                        time.deadlineDateOffset = DeadlineOffsetDays;
                        time.deadlineTimeOffset = Deadline;
                    }
                }
                else
                {
                    if (HasAvailability)
                    {
                        time.startDateTime = new DateTime(Availability.Ticks, DateTimeKind.Utc);
                    }

                    if (HasAvailability && HasDeadline)
                    {
                        time.deadlineDateTime = new DateTime(Deadline.Ticks, DateTimeKind.Utc);
                    }
                }

                var settings = new mobileAppAssignmentSettings { installTimeSettings = time };
                if (HasRestartGracePeriod)
                {
                    settings.restartSettings = new mobileAppAssignmentSettingsRestartSettings
                    {
                        gracePeriodInMinutes = GracePeriodMinutes,
                        countdownDisplayBeforeRestartInMinutes = CountdownMinutes
                    };
                }

                if (HasSnooze)
                {
                    settings.restartSettings ??= new mobileAppAssignmentSettingsRestartSettings();
                    settings.restartSettings.restartNotificationSnoozeDurationInMinutes = SnoozeMinutes;
                }

                return settings;
            }
        }

        public ICommand OkCommand { get; }
        public ICommand CancelCommand { get; }
        public ICommand RestoreDefaultsCommand { get; }

        private void RestoreDefaults()
        {
            if (HasRestartGracePeriod)
            {
                GracePeriodMinutes = DefaultGracePeriodMinutes;
                CountdownMinutes = DefaultCountdownMinutes;
            }

            if (HasSnooze)
            {
                SnoozeMinutes = DefaultSnoozeMinutes;
            }
        }

        private bool Set<T>(ref T storage, T value, [System.Runtime.CompilerServices.CallerMemberName] string propertyName = null)
        {
            if (!SetProperty(ref storage, value, propertyName))
            {
                return false;
            }

            RaisePropertyChanged(nameof(IsProperlySetup));
            RaisePropertyChanged(nameof(MaxSnoozeMinutes));
            UpdateCommandStates(OkCommand, RestoreDefaultsCommand);
            return true;
        }
    }
}
