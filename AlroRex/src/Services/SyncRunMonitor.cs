/*
 * Keeps a thread-safe in-memory list of sync runs as they move from queued to active, and then to
 * removal on success or failure. Every public method takes the same lock on _sync. Callers receive
 * copies, so changes they make to a returned DTO never reach the stored state. Failed runs stay
 * visible until a newer run for an overlapping schedule replaces them, or until the count exceeds
 * 20 and the earliest are trimmed. Timestamps come from an injectable clock and are stored as
 * sortable ISO strings.
 */
using System;
using System.Collections.Generic;
using System.Globalization;
using System.Linq;
using AlroRex.ConfigApi.DTOs;
using AlroRex.Services.Interfaces;

namespace AlroRex.Services;

/// <summary>
/// In-memory registry of queued, active, and recently failed sync runs.
/// </summary>
public class SyncRunMonitor : ISyncRunMonitor
{
    private const int MaxRetainedFailedRuns = 20;

    private readonly object _sync = new object();
    private readonly List<SyncRunInfoDto> _runs = new List<SyncRunInfoDto>();
    /// <summary>
    /// Injectable so tests can fix the time that is written into the ISO timestamps.
    /// </summary>
    private readonly Func<DateTime> _clock;

    public SyncRunMonitor()
        : this(() => DateTime.Now)
    {
    }

    internal SyncRunMonitor(Func<DateTime>? clock)
    {
        _clock = clock ?? (() => DateTime.Now);
    }

    public void Queued(SyncRunInfoDto run)
    {
        // Runs with a null value or an empty id are ignored, and a second Queued call for an id
        // that is already tracked does nothing.
        if (run == null || run.RunId == Guid.Empty)
            return;

        lock (_sync)
        {
            if (_runs.Any(r => r.RunId == run.RunId))
                return;

            // Runs before the add, so a retry for the same schedules replaces the old failure
            // instead of listing both.
            EvictSupersededFailedRuns(run);

            var copy = Copy(run);
            copy.State = SyncRunState.Queued;
            // A queue time supplied by the caller is kept; only a missing one is filled from the
            // clock.
            copy.QueuedIso ??= Iso(_clock());
            copy.StartedIso = null;
            _runs.Add(copy);
        }
    }

    public void Started(Guid runId)
    {
        lock (_sync)
        {
            // A start for a run that was never queued still gets an entry, with both queued and
            // started time set to now.
            var run = _runs.FirstOrDefault(r => r.RunId == runId);
            if (run == null)
            {
                run = new SyncRunInfoDto
                {
                    RunId = runId,
                    QueuedIso = Iso(_clock())
                };
                _runs.Add(run);
            }

            run.State = SyncRunState.Active;
            run.StartedIso = Iso(_clock());
        }
    }

    public void Completed(Guid runId)
    {
        Completed(runId, succeeded: true);
    }

    public void Completed(Guid runId, bool succeeded, string errorMessage = null)
    {
        lock (_sync)
        {
            // A successful run leaves the list entirely; only failures are kept for display.
            if (succeeded)
            {
                _runs.RemoveAll(r => r.RunId == runId);
                return;
            }

            var run = _runs.FirstOrDefault(r => r.RunId == runId);
            if (run == null)
                return;

            run.State = SyncRunState.Failed;
            run.ErrorMessage = errorMessage;
            // A run that failed before it started gets a start time equal to its finish time.
            run.StartedIso ??= Iso(_clock());
            run.FinishedIso = Iso(_clock());
            TrimFailedRuns();
        }
    }

    public void Removed(Guid runId)
    {
        Remove(runId);
    }

    public bool MarkCancelRequested(Guid runId)
    {
        lock (_sync)
        {
            var run = _runs.FirstOrDefault(r => r.RunId == runId);
            // Returns false for an unknown run or one that has already failed, so only queued or
            // active runs can be flagged.
            if (run == null || run.State == SyncRunState.Failed)
                return false;

            run.CancelRequested = true;
            return true;
        }
    }

    public SyncRunInfoDto Find(Guid runId)
    {
        lock (_sync)
        {
            var run = _runs.FirstOrDefault(r => r.RunId == runId);
            return run == null ? null : Copy(run);
        }
    }

    public IReadOnlyList<SyncRunInfoDto> Snapshot()
    {
        lock (_sync)
        {
            // Groups runs as active first, then queued, then failed, keeping list order within
            // each group.
            return _runs.Where(r => r.State == SyncRunState.Active).Concat(
                _runs.Where(r => r.State == SyncRunState.Queued)).Concat(
                _runs.Where(r => r.State == SyncRunState.Failed))
                .Select(Copy)
                .ToList();
        }
    }
    private void Remove(Guid runId)
    {
        lock (_sync)
        {
            _runs.RemoveAll(r => r.RunId == runId);
        }
    }

    /// <summary>
    /// Only failed entries can be removed. When the incoming run has schedule ids, a failed run is
    /// superseded if it shares any id with it. Without ids, a failed run is superseded only if both
    /// runs are RunNow and the failed run also has no ids.
    /// </summary>
    private void EvictSupersededFailedRuns(SyncRunInfoDto incoming)
    {
        var hasScheduleIds = incoming.ScheduleIds != null && incoming.ScheduleIds.Count > 0;
        _runs.RemoveAll(r =>
        {
            if (r.State != SyncRunState.Failed)
                return false;

            if (!hasScheduleIds)
                return incoming.RunNow && r.RunNow && (r.ScheduleIds == null || r.ScheduleIds.Count == 0);

            return r.ScheduleIds != null && r.ScheduleIds.Any(id => incoming.ScheduleIds!.Contains(id));
        });
    }

    /// <summary>
    /// The list keeps insertion order, so the earliest failures go first: with 22 failed runs,
    /// excess is 2 and the first two failed entries in the list are removed.
    /// </summary>
    private void TrimFailedRuns()
    {
        var failed = _runs.Count(r => r.State == SyncRunState.Failed);
        var excess = failed - MaxRetainedFailedRuns;
        if (excess <= 0)
            return;

        foreach (var run in _runs.Where(r => r.State == SyncRunState.Failed).Take(excess).ToList())
            _runs.Remove(run);
    }

    /// <summary>
    /// The "s" format gives yyyy-MM-ddTHH:mm:ss with no offset, so strings sort in time order for
    /// one local clock.
    /// </summary>
    private static string Iso(DateTime value) => value.ToString("s", CultureInfo.InvariantCulture);

    /// <summary>
    /// Also copies the two lists and replaces null lists with empty ones, so stored entries and
    /// returned DTOs never share a list or contain null collections.
    /// </summary>
    private static SyncRunInfoDto Copy(SyncRunInfoDto run) => new SyncRunInfoDto
    {
        RunId = run.RunId,
        State = run.State,
        ScheduleIds = run.ScheduleIds?.ToList() ?? new List<Guid>(),
        ScheduleNames = run.ScheduleNames?.ToList() ?? new List<string>(),
        ScopeSummary = run.ScopeSummary,
        RunNow = run.RunNow,
        SelectiveSync = run.SelectiveSync,
        IsCatchUp = run.IsCatchUp,
        QueuedIso = run.QueuedIso,
        StartedIso = run.StartedIso,
        FinishedIso = run.FinishedIso,
        CancelRequested = run.CancelRequested,
        ErrorMessage = run.ErrorMessage
    };
}
