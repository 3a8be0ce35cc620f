using System;
using System.Threading;
using System.Threading.Tasks;

namespace AlroRex.Jobs
{
    /// <summary>Lifecycle of a queued job.</summary>
    public enum JobStatus
    {
        Queued,
        /// <summary>Currently executing.</summary>
        Running,
        /// <summary>Finished successfully.</summary>
        Completed,
        /// <summary>Finished with an error.</summary>
        Failed,
        /// <summary>Cancelled before or during execution.</summary>
        Cancelled,
    }

    public interface IJobManager
    {
        /// <summary>
        /// Returns the new job id at once; the work runs later and receives a token that TryCancel
        /// triggers.
        /// </summary>
        Guid Enqueue(Func<CancellationToken, Task<object>> work);

        bool TryGetJob(Guid id, out JobInfo job);

        /// <summary>Requests cancellation of the job with the given id, if any.</summary>
        bool TryCancel(Guid id);

        /// <summary>
        /// Percent is expected to be between 0 and 100.
        /// </summary>
        void SetProgress(Guid id, int percent);
    }
}
