/*
 * Waits on a job by id, polling at an interval until a timeout, returns a typed result, and can
 * cancel the job.
 */
namespace AlroRex.ConfigApi.Client.Interfaces;

using System;
using System.Threading;
using System.Threading.Tasks;

public interface IJobsClient
{
    Task<T> PollAsync<T>(Guid jobId, TimeSpan pollInterval, TimeSpan timeout);

    Task<T> PollAsync<T>(Guid jobId, TimeSpan pollInterval, TimeSpan timeout, CancellationToken cancellationToken);

    Task CancelAsync(Guid jobId);
}
