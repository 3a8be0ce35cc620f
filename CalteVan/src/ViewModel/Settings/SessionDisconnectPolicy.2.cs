using System;
using System.Collections.Generic;
using AlroRex.ConfigApi.DTOs;

namespace CalteVan.ViewModel.Settings
{
    /// <summary>
    /// Decides which other sessions an admin may pick to disconnect.
    /// </summary>
    public static class SessionDisconnectPolicy
    {
        /// <summary>
        /// Builds the list shown in the picker: every other session that is either
        /// on a server machine or has been idle for at least the threshold.
        /// </summary>
        /// <remarks>
        /// The idle time is <c>IdleDuration</c> or, when that is not set, the
        /// heartbeat age.
        /// </remarks>
        public static List<SessionPickerItem> BuildSelectableSessions(
            IEnumerable<UiSessionInfo> otherSessions,
            bool isServerMachine,
            TimeSpan idleThreshold,
            DateTime nowUtc)
        {
            var result = new List<SessionPickerItem>();

            if (otherSessions == null)
            {
                // A null sequence gives an empty list rather than an error.
                return result;
            }

            foreach (var session in otherSessions)
            {
                if (session == null)
                {
                    // Null entries are skipped, so one bad record does not hide the rest.
                    continue;
                }

                var sessionDuration = nowUtc - session.SessionStartedUtc;
                // IdleDuration wins when present; for example, a heartbeat 30 minutes old with
                // IdleDuration of 5 minutes counts as 5 minutes idle.
                TimeSpan idleDuration = session.IdleDuration.HasValue
                    ? session.IdleDuration.Value
                    : nowUtc - session.LastHeartbeatUtc;

                // On a server machine every other session is listed regardless of idle time;
                // elsewhere the idle time must reach the threshold, and equal counts.
                var isEligibleOldReadWriteServerEditor = isServerMachine
                    || idleDuration >= idleThreshold;

                if (isEligibleOldReadWriteServerEditor)
                {
                    // Minutes are rounded with F0, so 89.6 minutes shows as "90 min".
                    result.Add(new SessionPickerItem
                    {
                        SessionId = session.SessionId,
                        DisplayText = $"{session.UserName} on {session.MachineName}" +
                                      $"  -  open {sessionDuration.TotalMinutes:F0} min, " +
                                      $"idle {idleDuration.TotalMinutes:F0} min (read/write)",
                        IsSelectable = true
                    });
                }
            }

            return result;
        }
    }
}
