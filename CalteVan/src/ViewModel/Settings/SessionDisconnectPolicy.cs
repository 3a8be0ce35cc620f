using System;
using System.Collections.Generic;
using AlroRex.ConfigApi.DTOs;

namespace CalteVan.ViewModel.Settings;

/// <summary>
/// Selection logic for the dialog that lists the other connected UI sessions.
/// </summary>
public static class SessionDisconnectPolicy
{
    /// <summary>
    /// Builds the selectable list from the other connected sessions. A session is
    /// listed when this is the server machine or the session has been idle for at
    /// least the threshold; null entries are skipped.
    /// </summary>
    public static List<SessionPickerItem> BuildSelectableSessions(
        IEnumerable<UiSessionInfo>? otherSessions,
        bool isServerMachine,
        TimeSpan idleThreshold,
        DateTime nowUtc)
    {
        // A null source yields an empty list, never null.
        List<SessionPickerItem> items = [];
        if (otherSessions is null)
        {
            return items;
        }

        foreach (UiSessionInfo session in otherSessions)
        {
            if (session is null)
            {
                continue;
            }

            TimeSpan openDuration = nowUtc - session.SessionStartedUtc;
            // Falls back to time since the last heartbeat. A heartbeat 12 minutes before nowUtc
            // gives 12 minutes idle.
            TimeSpan idle = session.IdleDuration ?? (nowUtc - session.LastHeartbeatUtc);
            // On the server machine every session is listed regardless of idleness. The threshold
            // is inclusive: 10 minutes idle against a 10-minute threshold is listed.
            bool eligibleToTakeOver = isServerMachine || idle >= idleThreshold;

            // Ineligible sessions are left out, not shown disabled, so IsSelectable is always
            // true.
            if (eligibleToTakeOver)
            {
                items.Add(new SessionPickerItem
                {
                    SessionId = session.SessionId,
                    DisplayText = $"{session.UserName} on {session.MachineName}  -  open {openDuration.TotalMinutes:F0} min, idle {idle.TotalMinutes:F0} min (read/write)",
                    IsSelectable = true
                });
            }
        }

        return items;
    }
}
