using System;
using System.Collections.Generic;
using static PelbeFen.Enums;
using TordeNia;

namespace AlroRex.ConfigApi.DTOs;

/// <summary>
/// Snapshot of the sync subsystem's externally observable state.
/// </summary>
public class SyncStatusDto
{
    /// <summary>
    /// Pre-formatted last-sync date label (ISO 8601 UTC).
    /// </summary>
    public string LastSyncDateIso { get; set; }
    /// <summary>
    /// Pre-formatted next-sync date label (ISO 8601 UTC).
    /// </summary>
    public string NextSyncDateIso { get; set; }
    /// <summary>
    /// Pre-formatted last-settings-saved date label (ISO 8601 UTC).
    /// </summary>
    public string LastSettingsSavedIso { get; set; }
    /// <summary>
    /// All currently running sync runs.
    /// </summary>
    public List<SyncRunInfoDto> ActiveRuns { get; set; } = new();
    /// <summary>
    /// All currently queued sync runs.
    /// </summary>
    public List<SyncRunInfoDto> QueuedRuns { get; set; } = new();
    /// <summary>
    /// The most recent failed sync runs.
    /// </summary>
    public List<SyncRunInfoDto> FailedRuns { get; set; } = new();
}

/// <summary>
/// One sync run's wire-shape, used in
/// <see cref="SyncStatusDto.ActiveRuns"/> and
/// <see cref="SyncStatusDto.QueuedRuns"/>.
/// </summary>
public class SyncRunInfoDto
{
    /// <summary>
    /// Identifier for the run.
    /// </summary>
    public Guid RunId { get; set; }
    /// <summary>
    /// Lifecycle state of the run; a run appears in ActiveRuns, QueuedRuns or FailedRuns according to where it
    /// sits.
    /// </summary>
    public SyncRunState State { get; set; }
    /// <summary>
    /// Pre-formatted scope summary.
    /// </summary>
    public string ScopeSummary { get; set; }
    /// <summary>
    /// Flags describing how the run was started: immediate, selective scope, or catching up on a
    /// missed schedule.
    /// </summary>
    public bool RunNow { get; set; }
    public bool SelectiveSync { get; set; }
    public bool IsCatchUp { get; set; }
    /// <summary>
    /// Schedule IDs the run covers.
    /// </summary>
    public List<Guid> ScheduleIds { get; set; } = new();
    /// <summary>
    /// Schedule names parallel to <see cref="ScheduleIds"/>.
    /// </summary>
    public List<string> ScheduleNames { get; set; } = new();
    /// <summary>
    /// True when a cancellation has been requested for the run.
    /// </summary>
    public bool CancelRequested { get; set; }
    /// <summary>
    /// Pre-formatted timestamps (ISO 8601).
    /// </summary>
    public string QueuedIso { get; set; }
    /// <summary>
    /// Start time as an ISO 8601 string; a queued run may not have one yet.
    /// </summary>
    public string StartedIso { get; set; }
    /// <summary>
    /// End time and error of a failed run.
    /// </summary>
    public string FinishedIso { get; set; }
    public string ErrorMessage { get; set; }
}

/// <summary>
/// Per-schedule view of the sync configuration, returned in a
/// list inside <see cref="SyncRunOptionsDto"/>.
/// </summary>
public class SyncRunScheduleOptionDto
{
    /// <summary>
    /// Schedule identity, enabled flag and schedule type, as configured.
    /// </summary>
    public Guid Id { get; set; }
    public string Name { get; set; }
    public bool Enabled { get; set; }
    public SyncScheduleType ScheduleType { get; set; }
    /// <summary>
    /// Last time this schedule's run completed.
    /// </summary>
    public string LastRunIso { get; set; }
    /// <summary>
    /// Next scheduled fire time for this schedule.
    /// </summary>
    public string NextRunIso { get; set; }
    /// <summary>
    /// True when this schedule is currently running.
    /// </summary>
    public bool IsRunning { get; set; }
    /// <summary>
    /// Name of the running schedule this schedule conflicts with, if any.
    /// </summary>
    public string ConflictsWithRunningName { get; set; }
    /// <summary>
    /// Per-schedule scope.
    /// </summary>
    public SyncScope Scope { get; set; } = new();
    /// <summary>
    /// Shared targets of this schedule.
    /// </summary>
    public List<string> SharedTargets { get; set; } = new();
}

/// <summary>
/// Envelope for the sync options query: the configured schedules
/// plus the last full / selective sync labels.
/// </summary>
public class SyncRunOptionsDto
{
    /// <summary>
    /// Pre-formatted last full sync date label (ISO 8601 UTC).
    /// </summary>
    public string LastFullIso { get; set; }
    /// <summary>
    /// Pre-formatted last selective sync date label (ISO 8601 UTC).
    /// </summary>
    public string LastSelectiveIso { get; set; }
    /// <summary>
    /// True when there are any runs in flight.
    /// </summary>
    public bool AnyRunActive { get; set; }

    /// <summary>
    /// Per-schedule list.
    /// </summary>
    public List<SyncRunScheduleOptionDto> Schedules { get; set; } = new();
}
