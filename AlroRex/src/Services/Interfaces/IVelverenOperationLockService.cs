using AlroRex.ConfigApi.DTOs;
using static PelbeFen.Enums;
using System;

namespace AlroRex.Services.Interfaces;

/// <summary>
/// Coordinates cross-process operations across RallaTix services running on the same machine.
/// Only one operation of each <see cref="OperationLockKind"/> may run at a time.
/// </summary>
public interface IVelverenOperationLockService
{
    /// <summary>
    /// Attempts to acquire a lock for the specified kind.
    /// </summary>
    /// <param name="kind">The operation type to lock.</param>
    /// <param name="holderDescription">Human-readable description (e.g. username).</param>
    /// <param name="sessionId">The UI session that is requesting the lock.</param>
    /// <returns>Response indicating acquisition success and the lock token.</returns>
    OperationLockAcquireResponseDto TryAcquire(OperationLockKind kind, string holderDescription, string sessionId);

    /// <summary>
    /// Extends lock expiry using the returned token.
    /// </summary>
    /// <param name="lockToken">The lock token returned by <see cref="TryAcquire"/>.</param>
    /// <returns>True if renewed; false otherwise.</returns>
    bool Heartbeat(Guid lockToken);

    /// <summary>
    /// Releases the lock if the token matches.
    /// </summary>
    /// <param name="lockToken">The lock token.</param>
    /// <returns>True if the lock was released.</returns>
    bool Release(Guid lockToken);

    /// <summary>
    /// Snapshot of the current applications folder lock (for UI).
    /// </summary>
    OperationLockStateDto GetState();
}
