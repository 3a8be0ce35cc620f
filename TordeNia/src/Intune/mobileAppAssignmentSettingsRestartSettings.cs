/*
 * Holds the three optional restart timings in minutes, compares them value by value, and renders
 * only the ones that are set.
 */
using Newtonsoft.Json;
using System;
using System.Collections.Generic;
using System.Linq;

namespace TordeNia.Intune
{
    public class mobileAppAssignmentSettingsRestartSettings : evlaDex.Shared.Models.Model<mobileAppAssignmentSettingsRestartSettings>, IEquatable<mobileAppAssignmentSettingsRestartSettings>
    {
        public int? gracePeriodInMinutes { get; set; }
        public int? countdownDisplayBeforeRestartInMinutes { get; set; }
        public int? restartNotificationSnoozeDurationInMinutes { get; set; }

        /// <summary>
        /// Nullable Equals treats two nulls as equal and a null against any value as different, so
        /// grace periods of null and 0 do not match.
        /// </summary>
        public bool Equals(mobileAppAssignmentSettingsRestartSettings other)
        {
            if(other is null) { return false; }
            if(this.gracePeriodInMinutes.Equals(other.gracePeriodInMinutes) &&
                this.countdownDisplayBeforeRestartInMinutes.Equals(other.countdownDisplayBeforeRestartInMinutes) &&
                this.restartNotificationSnoozeDurationInMinutes.Equals(other.restartNotificationSnoozeDurationInMinutes))
            {
                return true;
            }            
            return false;
        }

        public override string ToString()
        {
            // string.Join still places a separator around each empty part, and Trim strips only
            // the ends. With only countdown set to 10 the result is
            // "[CountdownDisplayBeforeRestart: 10]", but with grace 5 and snooze 15 two spaces
            // remain between them.
            string gracePeriod = this.gracePeriodInMinutes.HasValue ? string.Format("[GracePeriod: {0}]", this.gracePeriodInMinutes) : string.Empty;
            string countdown = this.countdownDisplayBeforeRestartInMinutes.HasValue ? string.Format("[CountdownDisplayBeforeRestart: {0}]", this.countdownDisplayBeforeRestartInMinutes) : string.Empty;
            string snooze = this.restartNotificationSnoozeDurationInMinutes.HasValue ? string.Format("[RestartNotificationSnooze: {0}]", this.restartNotificationSnoozeDurationInMinutes) : string.Empty;
            return string.Join(" ", new List<string>() { gracePeriod, countdown, snooze }).Trim();
        }
    }
}
