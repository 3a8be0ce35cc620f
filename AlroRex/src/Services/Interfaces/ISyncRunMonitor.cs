using AlroRex.ConfigApi.DTOs;
using System;
using System.Collections.Generic;

namespace AlroRex.Services.Interfaces;

/// <summary>
/// Tracks the VELVEREN service's current and queued auto-sync runs (those triggered by the scheduler
/// and the localhost <c>/api/config/syncResults/reSync/{productId}</c> endpoint). Manual service-side
/// runs are intentionally excluded. Snapshots returned by <see cref="Snapshot"/> are owned by the
/// caller and are not affected by subsequent monitor mutations.
/// </summary>
public interface ISyncRunMonitor
{
    /// <summary>
    /// Records a new queued run. The supplied <paramref name="run"/> is stored as-is:
    /// the caller chooses the state (typically Queued) and the start/timeout/schedule fields.
    /// </summary>
    void Queued(SyncRunInfoDto run);

    /// <summary>
    /// Marks the run as Running and records <see cref="SyncRunInfoDto.StartedAt"/> from the wall clock.
    /// If no entry is tracked, this is a no-op.
    /// </summary>
    void Started(Guid runId);

    /// <summary>
    /// Removes the run from tracking. The completed sync is visible through the persisted
    /// sync result history, so the monitor only ever reports pending work.
    /// If no entry is tracked, this is a no-op.
    /// </summary>
    void Completed(Guid runId);

    /// <summary>
    /// Ends a run: a successful run is removed, a failed one is kept with its error message.
    /// </summary>
    void Completed(Guid runId, bool succeeded, string errorMessage = null);

    /// <summary>
    /// Removes the run from tracking. Intended for queued runs that never reached Running
    /// (client disconnect, aborted before execution). If no entry is tracked, this is a no-op.
    /// </summary>
    void Removed(Guid runId);

    /// <summary>
    /// Marks a running run as having a cancellation requested.
    /// Surfaced via <see cref="SyncRunInfoDto.CancelRequested"/> so the UI's pending-runs section
    /// can replace the Cancel button with informational text. Returns <c>true</c> when the flag was updated;
    /// <c>false</c> when no entry is tracked or the run is not currently Running.
    /// </summary>
    bool MarkCancelRequested(Guid runId);

    /// <summary>
    /// Returns a copy of the tracked run, or <c>null</c> when no entry exists for the supplied id.
    /// </summary>
    SyncRunInfoDto Find(Guid runId);

    /// <summary>
    /// Returns a snapshot of all currently tracked runs (shallow copies of each record, so callers
    /// can inspect and return them without holding the monitor's internal state).
    /// </summary>
    IReadOnlyList<SyncRunInfoDto> Snapshot();
}
