using static PelbeFen.Enums;

namespace AlroRex.ConfigApi.DTOs;

/// <summary>
/// Operation-lock state projection. Timestamps are carried as
/// ISO 8601 strings.
/// </summary>
public class OperationLockStateDto
{
    /// <summary>
    /// False when no lock is held; the other fields then describe no holder.
    /// </summary>
    public bool IsHeld { get; set; }
    public OperationLockKind Kind { get; set; }
    public string HolderDescription { get; set; }
    public string SessionId { get; set; }
    /// <summary>
    /// Acquired and heartbeat times are ISO 8601 strings rather than DateTime values.
    /// </summary>
    public string AcquiredAtUtcIso { get; set; }
    public string LastHeartbeatUtcIso { get; set; }
}

/// <summary>
/// Operation-lock acquire request body.
/// </summary>
public class OperationLockAcquireRequestDto
{
    /// <summary>
    /// The requested lock kind, with a description of the holder and the session asking for the
    /// lock.
    /// </summary>
    public OperationLockKind Kind { get; set; }
    public string HolderDescription { get; set; }
    public string SessionId { get; set; }
}

/// <summary>
/// Operation-lock acquire response, carrying the outcome and the
/// current lock state.
/// </summary>
public class OperationLockAcquireResponseDto
{
    /// <summary>
    /// The outcome of the acquire; CurrentState shows who holds the lock regardless of whether this
    /// request got it.
    /// </summary>
    public OperationLockStatus Status { get; set; }
    /// <summary>
    /// Token the holder passes back on later lock operations.
    /// </summary>
    public string LockToken { get; set; }
    public OperationLockStateDto CurrentState { get; set; }
}
