using Newtonsoft.Json;
using System;

namespace TordeNia.Intune
{
    /// <summary>
    /// When an assigned app becomes available and when it is due. Graph takes the fixed dates; the
    /// offsets (days from now at a time of day) are kept in the settings file only.
    /// </summary>
    public class mobileAppAssignmentSettingsInstallTimeSettings : evlaDex.Shared.Models.Model<mobileAppAssignmentSettingsInstallTimeSettings>, IEquatable<mobileAppAssignmentSettingsInstallTimeSettings>
    {
        /// <summary>
        /// How the install times of an assignment are managed: not at all, as fixed dates, or as
        /// offsets.
        /// </summary>
        public enum mobileAppAssignmentSettingsInstallTime
        {
            none,
            fixe,
            offset
        }

        public bool useLocalTime { get; set; }
        public DateTime? startDateTime { get; set; }
        public DateTime? deadlineDateTime { get; set; }

        [JsonIgnore]
        public int? startDateOffset { get; set; }
        [JsonIgnore]
        public DateTime? startTimeOffset { get; set; }
        [JsonIgnore]
        public int? deadlineDateOffset { get; set; }
        [JsonIgnore]
        public DateTime? deadlineTimeOffset { get; set; }

        /// <summary>
        /// Turns each complete offset pair into a fixed date: today plus the days, at the time of
        /// day of the time offset. A pair with a part missing leaves its date as it is.
        /// </summary>
        public void SetToFixeDate()
        {
            DateTime today = DateTime.UtcNow.Date;
            if (startDateOffset.HasValue && startTimeOffset.HasValue)
            {
                startDateTime = DateTime.SpecifyKind(today.AddDays(startDateOffset.Value) + startTimeOffset.Value.TimeOfDay, DateTimeKind.Utc);
            }
            if (deadlineDateOffset.HasValue && deadlineTimeOffset.HasValue)
            {
                deadlineDateTime = DateTime.SpecifyKind(today.AddDays(deadlineDateOffset.Value) + deadlineTimeOffset.Value.TimeOfDay, DateTimeKind.Utc);
            }
        }

        public void EnsureUtcDates()
        {
            startDateTime = startDateTime?.ToUniversalTime();
            deadlineDateTime = deadlineDateTime?.ToUniversalTime();
        }

        public bool Equals(mobileAppAssignmentSettingsInstallTimeSettings other)
        {
            if (other is null) { return false; }
            return useLocalTime == other.useLocalTime
                && startDateTime == other.startDateTime
                && deadlineDateTime == other.deadlineDateTime
                && startDateOffset == other.startDateOffset
                && startTimeOffset == other.startTimeOffset
                && deadlineDateOffset == other.deadlineDateOffset
                && deadlineTimeOffset == other.deadlineTimeOffset;
        }
    }
}
