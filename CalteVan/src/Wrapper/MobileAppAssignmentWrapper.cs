using System;
using TordeNia.Intune;

namespace CalteVan.Wrapper
{
    /// <summary>
    /// One Intune assignment row of the assignment manager: its group (included or excluded), its
    /// assignment filter and the install-time and restart settings shown in the grid.
    /// </summary>
    public class MobileAppAssignmentWrapper : ModelWrapper<MobileAppAssignment>
    {
        public MobileAppAssignmentWrapper(MobileAppAssignment model) : base(model)
        {
        }

        public deviceAndAppManagementAssignmentTarget Target => Model.target;

        public MobileAppAssignment.installIntent Intent => Model.intent;

        public mobileAppAssignmentSettings Settings => Model.settings;

        /// <summary>
        /// "Exclude" for an excluded group, otherwise "Include". Setting it turns the target into an
        /// exclusion (which takes no filter) or an included group.
        /// </summary>
        public string Mode
        {
            get => Target?.TargetType == deviceAndAppManagementAssignmentTarget.GroupType.ExcludedGroup ? "Exclude" : "Include";
            set
            {
                if (Target == null || string.Equals(Mode, value, StringComparison.OrdinalIgnoreCase))
                    return;

                var exclude = string.Equals(value, "Exclude", StringComparison.OrdinalIgnoreCase);
                Target.TargetType = exclude
                    ? deviceAndAppManagementAssignmentTarget.GroupType.ExcludedGroup
                    : deviceAndAppManagementAssignmentTarget.GroupType.IncludedGroup;
                if (exclude)
                    FilterMode = "None";

                RaisePropertyChanged(nameof(Mode));
                RaisePropertyChanged(nameof(IsExcludeMode));
            }
        }

        public bool IsExcludeMode => Mode == "Exclude";

        /// <summary>
        /// How the assignment filter applies: "None", "Include" or "Exclude". "None" drops the filter.
        /// </summary>
        public string FilterMode
        {
            get
            {
                switch (Target?.deviceAndAppManagementAssignmentFilterType)
                {
                    case deviceAndAppManagementAssignmentTarget.FilterType.include:
                        return "Include";
                    case deviceAndAppManagementAssignmentTarget.FilterType.exclude:
                        return "Exclude";
                    default:
                        return "None";
                }
            }
            set
            {
                if (Target == null || string.Equals(FilterMode, value, StringComparison.OrdinalIgnoreCase))
                    return;

                if (string.Equals(value, "Include", StringComparison.OrdinalIgnoreCase))
                    Target.deviceAndAppManagementAssignmentFilterType = deviceAndAppManagementAssignmentTarget.FilterType.include;
                else if (string.Equals(value, "Exclude", StringComparison.OrdinalIgnoreCase))
                    Target.deviceAndAppManagementAssignmentFilterType = deviceAndAppManagementAssignmentTarget.FilterType.exclude;
                else
                {
                    Target.deviceAndAppManagementAssignmentFilterType = deviceAndAppManagementAssignmentTarget.FilterType.none;
                    Target.deviceAndAppManagementAssignmentFilterId = null;
                    Target.filterName = null;
                }

                RaisePropertyChanged(nameof(FilterMode));
                RaisePropertyChanged(nameof(FilterNameDisplay));
            }
        }

        /// <summary>The filter's name, else its id; empty without a filter.</summary>
        public string FilterNameDisplay =>
            FilterMode == "None" ? string.Empty : (!string.IsNullOrEmpty(Target?.filterName) ? Target.filterName : Target?.deviceAndAppManagementAssignmentFilterId ?? string.Empty);

        public string AvailableTimeDisplay
        {
            get
            {
                var time = Settings?.installTimeSettings;
                if (time?.startDateTime != null)
                    return time.startDateTime.Value.ToString("g");
                if (time?.startDateOffset != null)
                    return $"{time.startDateOffset} day(s) after release";
                return "As soon as possible";
            }
        }

        public string DeadlineDisplay
        {
            get
            {
                var time = Settings?.installTimeSettings;
                if (time?.deadlineDateTime != null)
                    return time.deadlineDateTime.Value.ToString("g");
                if (time?.deadlineDateOffset != null)
                    return $"{time.deadlineDateOffset} day(s) after release";
                return "As soon as possible";
            }
        }

        public string GracePeriodDisplay
        {
            get
            {
                var minutes = Settings?.restartSettings?.gracePeriodInMinutes;
                return minutes != null ? $"{minutes} minutes" : "Disabled";
            }
        }

        /// <summary>Takes the settings from the assignment editor.</summary>
        public void UpdateSettings(mobileAppAssignmentSettings settings)
        {
            Model.settings = settings;
            RaisePropertyChanged(nameof(Settings));
            RaisePropertyChanged(nameof(AvailableTimeDisplay));
            RaisePropertyChanged(nameof(DeadlineDisplay));
            RaisePropertyChanged(nameof(GracePeriodDisplay));
        }

        /// <summary>Shows the group name resolved for the target's group id.</summary>
        public void UpdateGroupName(string groupName)
        {
            if (Target == null)
                return;

            Target.groupName = groupName;
            RaisePropertyChanged(nameof(Target));
        }

        /// <summary>Shows the name of the filter just chosen for the target.</summary>
        public void UpdateFilterName(string filterName)
        {
            if (Target == null)
                return;

            Target.filterName = filterName;
            RaisePropertyChanged(nameof(FilterNameDisplay));
            RaisePropertyChanged(nameof(Target));
        }
    }
}
