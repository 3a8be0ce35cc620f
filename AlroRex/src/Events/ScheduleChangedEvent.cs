/*
 * Holds an optional next sync time, a schedule method and a license key.
 */
using static PelbeFen.Enums;
using System;

namespace AlroRex.Events
{
    public class ScheduleChangedEvent
    {
        public DateTime? NextSync { get; set; }
        public SyncScheduleType ScheduleMethod { get; set; }
        public string LicenseKey { get; set; }
    }
}
