using System;
using System.Threading;
using System.Threading.Tasks;

namespace AlroRex.Jobs
{
    /// <summary>
    /// Work item queued by the <see cref="JobManager"/>. Encapsulates a job identifier,
    /// the async work delegate, and the cancellation source used to honor cancellation
    /// requests.
    /// </summary>
    internal class JobWorkItem
    {
        /// <summary>Gets or sets the job identifier this work item belongs to.</summary>
        public Guid Id { get; set; }

        /// <summary>
        /// Gets or sets the async work delegate. The delegate receives a
        /// <see cref="CancellationToken"/> and returns an object that is stored
        /// on the job result when the work completes.
        /// </summary>
        public Func<CancellationToken, Task<object>> Work { get; set; }

        /// <summary>
        /// Gets or sets the cancellation token source used to cancel this job's work
        /// when the job is cancelled or the manager is disposed.
        /// </summary>
        public CancellationTokenSource Cts { get; set; }
    }
}
