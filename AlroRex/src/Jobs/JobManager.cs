/*
 * Queues cancellable asynchronous jobs and tracks each one by a Guid. Enqueue stores a Queued
 * JobInfo and a CancellationTokenSource, then adds a work item to a blocking queue that is drained
 * through TryTake, and the Set methods move the job's status. Once a job is Completed, Failed or
 * Cancelled, its token is removed and disposed, while its JobInfo stays queryable.
 */
using System;
using System.Collections.Concurrent;
using System.Threading;
using System.Threading.Tasks;

namespace AlroRex.Jobs
{
    public class JobManager : IJobManager, IDisposable
    {
        private readonly BlockingCollection<JobWorkItem> _queue = new BlockingCollection<JobWorkItem>();

        private readonly ConcurrentDictionary<Guid, JobInfo> _jobs = new ConcurrentDictionary<Guid, JobInfo>();

        private readonly ConcurrentDictionary<Guid, CancellationTokenSource> _jobTokens = new ConcurrentDictionary<Guid, CancellationTokenSource>();
        private bool _disposed;

        public Guid Enqueue(Func<CancellationToken, Task<object>> work)
        {
            var id = Guid.NewGuid();

            var info = new JobInfo
            {
                Id = id,
                Status = JobStatus.Queued,
                CreatedAt = DateTime.UtcNow
            };

            // Recorded before the item is queued, so a caller can look the job up by the returned
            // id even before anything takes it.
            _jobs[id] = info;

            var cts = new CancellationTokenSource();
            _jobTokens[id] = cts;

            var item = new JobWorkItem
            {
                Id = id,
                Work = work,
                Cts = cts
            };

            // After Dispose has called CompleteAdding, BlockingCollection.Add throws
            // InvalidOperationException here.
            _queue.Add(item);

            return id;
        }

        internal bool TryTake(out JobWorkItem item, TimeSpan timeout)
        {
            // The timeout becomes whole milliseconds; false means nothing arrived in time, or the
            // queue is completed and empty.
            return _queue.TryTake(out item, (int)timeout.TotalMilliseconds);
        }

        public bool TryGetJob(Guid id, out JobInfo job)
        {
            return _jobs.TryGetValue(id, out job);
        }

        public bool TryCancel(Guid id)
        {
            // Only Queued or Running jobs can be cancelled; unknown ids and jobs already
            // Completed, Failed or Cancelled return false.
            if (_jobs.TryGetValue(id, out var job) &&
                (job.Status == JobStatus.Queued || job.Status == JobStatus.Running))
            {
                if (_jobTokens.TryGetValue(id, out var cts))
                {
                    // Cancel throws if another path has already disposed the source; that is
                    // ignored so the status is still set.
                    try { cts.Cancel(); } catch { }
                }

                SetCancelled(id, "Cancelled");
                return true;
            }
            return false;
        }

        /// <summary>
        /// This sets the job to Completed unless it has already been cancelled, so a late finish
        /// does not replace Cancelled; SetError does the same for a late failure.
        /// </summary>
        public void SetResult(Guid id, object result)
        {
            if (_jobs.TryGetValue(id, out var job) && job.Status != JobStatus.Cancelled)
            {
                job.Result = result;
                job.Status = JobStatus.Completed;
                job.CompletedAt = DateTime.UtcNow;
                CleanupToken(id);
            }
        }

        public void SetError(Guid id, string error)
        {
            if (_jobs.TryGetValue(id, out var job) && job.Status != JobStatus.Cancelled)
            {
                job.Error = error;
                job.Status = JobStatus.Failed;
                job.CompletedAt = DateTime.UtcNow;
                CleanupToken(id);
            }
        }

        public void SetRunning(Guid id)
        {
            if (_jobs.TryGetValue(id, out var job))
            {
                job.Status = JobStatus.Running;
            }
        }

        public void SetCancelled(Guid id, string reason = null)
        {
            if (_jobs.TryGetValue(id, out var job))
            {
                job.Error = reason; // optional message reuse
                job.Status = JobStatus.Cancelled;
                job.CompletedAt = DateTime.UtcNow;
                CleanupToken(id);
            }
        }

        public void SetProgress(Guid id, int percent)
        {
            if (_jobs.TryGetValue(id, out var job))
            {
                // Out-of-range values are clamped, so 150 is stored as 100 and -5 as 0; a first
                // progress report also moves a Queued job to Running.
                if (percent < 0) percent = 0;
                if (percent > 100) percent = 100;
                job.ProgressPercent = percent;
                if (job.Status == JobStatus.Queued)
                {
                    job.Status = JobStatus.Running;
                }
            }
        }

        private void CleanupToken(Guid id)
        {
            // TryRemove lets only one caller dispose a given source, so the terminal Set methods
            // and TryCancel can all call this without disposing twice.
            if (_jobTokens.TryRemove(id, out var cts))
            {
                try { cts.Dispose(); } catch { }
            }
        }

        public void Dispose()
        {
            if (_disposed) return;

            // CompleteAdding blocks new jobs and lets TryTake return false once the queue drains;
            // outstanding tokens are cancelled and disposed, but job statuses are left unchanged.
            _queue.CompleteAdding();
            foreach (var kv in _jobTokens)
            {
                try { kv.Value.Cancel(); kv.Value.Dispose(); } catch { }
            }
            _jobTokens.Clear();
            _disposed = true;
        }
    }
}
