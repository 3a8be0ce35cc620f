/*
 * Holds the recurrence settings for a scheduled sync, plus a priority filter by minimum severity
 * and CVE count. The Range attributes state the allowed values for validators that read data
 * annotations; the setters themselves accept any value.
 */
using System;
using System.ComponentModel.DataAnnotations;
using static PelbeFen.Enums;
using evlaDex.Shared.Models;

namespace TordeNia
{
    public class SyncScheduleModel : Model<SyncScheduleModel>
    {
        public SyncScheduleType ScheduleType { get; set; }
        [Range(4, 23, ErrorMessage = "Hourly interval must be between 4 and 23")] public int HourlyInterval { get; set; } = 4;
        /// <summary>
        /// Evaluated when the object is built, so the default is 08:00 on that day.
        /// </summary>
        public DateTime ScheduleTime { get; set; } = DateTime.Today.AddHours(8);
        public DayOfWeek ScheduleDay { get; set; }
        [Range(1, 31, ErrorMessage = "Day of month must be between 1 and 31")] public int ScheduleDate { get; set; } = 1;
        [Range(0, 4, ErrorMessage = "Week rank must be between 0 and 4")] public int ScheduleRank { get; set; } = 1;
        [Range(0, 6, ErrorMessage = "Offset days must be between 0 and 6")] public int OffsetDay { get; set; }
        public bool AddOffsetDay { get; set; }
        public bool LaunchConfigManagerSupSync { get; set; }
        public bool RunMissedSyncOnStartup { get; set; }
        public bool EnableSyncPriority { get; set; }
        public WsusSecurityRating SyncPriorityMinimumSeverity { get; set; } = WsusSecurityRating.Critical;
        public int SyncPriorityMinimumCveCount { get; set; } = 1;
    }
}
