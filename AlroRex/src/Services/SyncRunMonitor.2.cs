/*
 * Keeps one list of run records behind a lock. Queued adds a stored copy in the Queued state,
 * Started switches a record to Active and creates one if needed, and Completed or Removed delete
 * it. MarkCancelRequested only sets a flag on the record. Find and Snapshot hand out fresh copies,
 * so callers never hold the stored instances. All timestamps come from the injectable clock.
 */
using System;
using System.Collections.Generic;
using System.Globalization;
using System.Linq;
using AlroRex.ConfigApi.DTOs;
using AlroRex.Services.Interfaces;

namespace AlroRex.Services
{
    /// <summary>
    /// In-process registry of sync runs: the one executing now plus those queued behind
    /// it. Readers get point-in-time copies; <see cref="Completed"/> and
    /// <see cref="Removed"/> drop finished runs. Thread-safe via a private lock.
    /// </summary>
    public class SyncRunMonitor : ISyncRunMonitor
    {
        private readonly Func<DateTime> _clock;

        public SyncRunMonitor()
            : this(() => DateTime.Now)
        {
        }

        /// <param name="clock">Timestamp source; defaults to the local clock.</param>
        internal SyncRunMonitor(Func<DateTime> clock)
        {
            // A null clock falls back to local time, so _clock is never null.
            _clock = clock ?? (() => DateTime.Now);
        }

        private readonly object _sync = new object();
        private readonly List<SyncRunInfoDto> _runs = new List<SyncRunInfoDto>();

        public void Queued(SyncRunInfoDto run)
        {
            // A null run or an empty RunId is ignored without error.
            if (run == null || run.RunId == Guid.Empty)
            {
                return;
            }

            lock (_sync)
            {
                // A repeated Queued call for a known RunId leaves the existing record and its
                // state untouched.
                if (_runs.Any(r => r.RunId == run.RunId))
                {
                    return;
                }

                // Storing a copy keeps later changes to the caller's DTO out of the monitor.
                var copy = Copy(run);
                copy.State = SyncRunState.Queued;
                // A QueuedIso supplied by the caller is kept; only a missing one is stamped now.
                copy.QueuedIso = copy.QueuedIso ?? Iso(_clock());
                copy.StartedIso = null;
                _runs.Add(copy);
            }
        }

        public void Started(Guid runId)
        {
            lock (_sync)
            {
                var existing = _runs.FirstOrDefault(r => r.RunId == runId);
                if (existing == null)
                {
                    // Runs that were never queued are only known by RunId as they begin.
                    existing = new SyncRunInfoDto { RunId = runId, QueuedIso = Iso(_clock()) };
                    _runs.Add(existing);
                }

                // Calling Started twice overwrites StartedIso with the later time.
                existing.State = SyncRunState.Active;
                existing.StartedIso = Iso(_clock());
            }
        }

        public void Completed(Guid runId)
        {
            // No finished state is kept, so Find returns null and MarkCancelRequested returns
            // false for the run afterwards.
            Remove(runId);
        }

        public void Removed(Guid runId)
        {
            Remove(runId);
        }

        public bool MarkCancelRequested(Guid runId)
        {
            lock (_sync)
            {
                var existing = _runs.FirstOrDefault(r => r.RunId == runId);
                if (existing == null)
                {
                    return false;
                }

                // The flag is only recorded here; acting on it is left to whoever reads the run.
                existing.CancelRequested = true;
                return true;
            }
        }

        public SyncRunInfoDto Find(Guid runId)
        {
            lock (_sync)
            {
                var existing = _runs.FirstOrDefault(r => r.RunId == runId);
                return existing == null ? null : Copy(existing);
            }
        }

        public IReadOnlyList<SyncRunInfoDto> Snapshot()
        {
            lock (_sync)
            {
                // Active runs come first, then queued ones, each in insertion order; for example a
                // stored [Q1, A, Q2] yields [A, Q1, Q2].
                return _runs.Where(r => r.State == SyncRunState.Active).Concat(_runs.Where(r => r.State == SyncRunState.Queued)).Select(Copy).ToList();
            }
        }

        private void Remove(Guid runId)
        {
            lock (_sync)
            {
                _runs.RemoveAll(r => r.RunId == runId);
            }
        }

        private static string Iso(DateTime value)
        {
            // The "s" pattern gives yyyy-MM-ddTHH:mm:ss with no offset, so these strings sort
            // chronologically as plain text.
            return value.ToString("s", CultureInfo.InvariantCulture);
        }

        private static SyncRunInfoDto Copy(SyncRunInfoDto run)
        {
            // Both lists are rebuilt so a copy shares no list with the stored record, and a null
            // list becomes an empty one.
            return new SyncRunInfoDto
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
                CancelRequested = run.CancelRequested
            };
        }
    }
}
