using System;

namespace AlroRex.ConfigApi.DTOs;

/// <summary>Per-process UI usage session fields.</summary>
public class UiSessionInfo
{
    /// <summary>
    /// Identity of the user and machine running this UI session.
    /// </summary>
    public string UserName { get; set; }

    public string MachineName { get; set; }

    /// <summary>
    /// Start and last heartbeat times of the session; the heartbeat shows whether the session is
    /// still alive.
    /// </summary>
    public DateTime SessionStartedUtc { get; set; }

    public DateTime LastHeartbeatUtc { get; set; }

    /// <summary>
    /// Session identifier used to match this UI session with later requests.
    /// </summary>
    public string SessionId { get; set; }

    /// <summary>
    /// True when this UI opened its dashboard in read-only mode.
    /// </summary>
    public bool IsReadOnly { get; set; }

    /// <summary>
    /// How long ago the user last interacted with this UI.
    /// Null when no activity has been observed yet.
    /// </summary>
    public TimeSpan? IdleDuration { get; set; }
}

/// <summary>
/// Response shape for the UI session queries.
/// </summary>
public class UiSessionLockResponse
{
    /// <summary>
    /// True when the calling UI holds an active, non read-only session.
    /// </summary>
    public bool IsActiveSession { get; set; }

    /// <summary>
    /// True when ActiveSessionCount has reached MaxSessions, so no further active session can open.
    /// </summary>
    public bool IsAtCapacity { get; set; }

    public int ActiveSessionCount { get; set; }

    public int MaxSessions { get; set; }

    /// <summary>
    /// Sessions that are not read-only.
    /// </summary>
    public System.Collections.Generic.List<UiSessionInfo> ActiveSessions { get; set; } = new();

    /// <summary>
    /// Read-only observer sessions.
    /// </summary>
    public System.Collections.Generic.List<UiSessionInfo> ObserverSessions { get; set; } = new();

    /// <summary>
    /// Time since the holding UI's last user interaction.
    /// </summary>
    public TimeSpan? IdleDuration { get; set; }

    /// <summary>
    /// Convenience property surfacing whether ANY session is active.
    /// </summary>
    public bool IsLocked
    {
        // Derived from ActiveSessionCount alone; a deserialized value is discarded.
        get => ActiveSessionCount > 0;
        // Empty setter so serializers accept the property; incoming values are ignored.
        set { } // settable for JSON deserialization compatibility
    }

    /// <summary>
    /// Convenience property surfacing the first active session (non-null when locked).
    /// </summary>
    public UiSessionInfo CurrentSession
    {
        // Returns the first active session, or null when the list is null or empty.
        get => ActiveSessions?.Count > 0 ? ActiveSessions[0] : null;
        set { } // settable for JSON deserialization compatibility
    }

    /// <summary>
    /// Convenience property for backwards compatibility — same as <see cref="IsActiveSession"/>.
    /// </summary>
    public bool IsLockHolder
    {
        // Reads and writes IsActiveSession, so the two properties always agree.
        get => IsActiveSession;
        set => IsActiveSession = value;
    }
}

/// <summary>Request body for reporting an opened UI usage session.</summary>
public class UiUsageOpenedRequest
{
    /// <summary>
    /// Correlation id that ties this open report to later usage reports from the same UI.
    /// </summary>
    public string CorrelationId { get; set; }

    public string UserName { get; set; }

    public string MachineName { get; set; }
}
