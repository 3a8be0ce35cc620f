/*
 * Turns a sync result into display strings for a history row, and defines two option types that
 * pair a value with a label for pickers.
 */
using System.Linq;
using AlroRex.Reporting;
using System;
using System.Globalization;

namespace CalteVan.ViewModel
{
    public class SyncResultViewModel
    {
        public SyncResultViewModel(SyncResult result)
        {
            // StartUtc is converted to local time and shown in the current culture's short date
            // and time pattern "g".
            Started = result.StartUtc.ToLocalTime().ToString("g", CultureInfo.CurrentCulture);
            Result = result.Succeeded ? "Succeeded" : "Failed";
            Trigger = result.TriggerType;
            // With no triggering schedules, a "Publish Now" trigger in any letter case reads as a
            // selective sync and anything else as manual; otherwise the schedule names are joined
            // with commas.
            Schedule = result.TriggeringSchedules == null || result.TriggeringSchedules.Count == 0 ?
                (string.Equals(result.TriggerType, "Publish Now", StringComparison.OrdinalIgnoreCase) ? "Selective sync (Publish Now)" : "Manual") :
                string.Join(", ", result.TriggeringSchedules.Select(schedule => schedule.Name));
            Scope = result.Scope?.Targets ?? string.Empty;
        }
        public string Started { get; }
        public string Result { get; }
        public string Trigger { get; }
        public string Schedule { get; }
        public string Scope { get; }
    }

    public class SyncReportModeOption
    {
        public SyncReportMode Value { get; set; }
        public string DisplayName { get; set; }

        /// <summary>
        /// Returning DisplayName lets a control that shows items by ToString display the label.
        /// </summary>
        public override string ToString()
        {
            return DisplayName;
        }
    }

    public class SyncHistoryExportOption
    {
        public string Value { get; set; }
        public string DisplayName { get; set; }

        public override string ToString()
        {
            return DisplayName;
        }
    }
}
