/*
 * Runs the loop that takes queued jobs from the JobManager one at a time and executes each job's
 * work delegate. The outcome goes back into the JobManager as a result, a cancellation or an error
 * message. Jobs already marked Cancelled when taken are skipped. The loop runs until the service
 * token is cancelled. Any exception that escapes it, including the cancellation of the idle delay,
 * is logged and ends the method.
 */
using velveren.Logger;
using velveren.Logger.Extensions;
using AlroRex.Events;
using AlroRex.Factories;
using AlroRex.Jobs;
using AlroRex.Services.Interfaces;
using TallaLin.Interfaces;
using System;
using System.Threading;
using System.Threading.Tasks;

namespace AlroRex.Services
{
    public class JobManagerBackgroundService : BaseBackgroundService
    {
        private readonly JobManager _jobManager;
        private readonly VelverenLogger _logger;

        public JobManagerBackgroundService(JobManager jobManager, IRegistry registry, IEventAggregator eventAggregator, ICoreSettingsService coreSettingsService, ILoggerFactory loggerFactory) :
            base(registry, eventAggregator, coreSettingsService, loggerFactory)
        {
            _jobManager = jobManager ?? throw new ArgumentNullException(nameof(jobManager));
            _logger = loggerFactory.CreateInstance(nameof(JobManagerBackgroundService));
        }

        /// <summary>
        /// No precondition is checked, so the background task is always allowed to start.
        /// </summary>
        protected override Task<bool> CheckPreConditionAsync(CancellationToken cancellationToken)
        {
            return Task.FromResult(true);
        }

        protected override async Task PerformBackgroundTask(CancellationToken cancellationToken)
        {
            try
            {
                while (!cancellationToken.IsCancellationRequested)
                {
                    if (_jobManager.TryTake(out var item, TimeSpan.FromSeconds(1)))
                    {
                        if (item == null)
                            continue;

                        // If the job was cancelled while it was still Queued,
                        // skip execution and let the next item be processed.
                        if (_jobManager.TryGetJob(item.Id, out var existingJob) && existingJob.Status == JobStatus.Cancelled)
                            continue;

                        // The job is marked running before its work is awaited, so its status
                        // shows it as in progress while it runs.
                        _jobManager.SetRunning(item.Id);

                        try
                        {
                            // The job's own token is passed here, not the service token, so
                            // stopping the service does not cancel a job that is already running.
                            object result = await item.Work(item.Cts.Token).ConfigureAwait(false);
                            _jobManager.SetResult(item.Id, result);
                        }
                        catch (OperationCanceledException)
                        {
                            _jobManager.SetCancelled(item.Id, "Cancelled");
                        }
                        catch (InvalidOperationException invalidOperation)
                        {
                            _logger.LogException($"processing job {item.Id} - failed with InvalidOperationException", invalidOperation);
                            _jobManager.SetError(item.Id, invalidOperation.Message);
                        }
                        catch (Exception ex)
                        {
                            // A failure in one job is recorded against that job only, and the loop
                            // carries on with the next item.
                            _logger.LogException($"while executing job {item.Id}", ex);
                            // Expose the exception type and message as the job error.
                            var message = string.IsNullOrEmpty(ex.Message)
                                ? ex.GetType().Name
                                : $"{ex.GetType().Name}: {ex.Message}";
                            _jobManager.SetError(item.Id, message);
                        }
                    }
                    else
                    {
                        // Waits after a take times out, before polling again.
                        await Task.Delay(500, cancellationToken).ConfigureAwait(false);
                    }
                }
            }
            catch (Exception ex)
            {
                _logger.LogException($"in {nameof(JobManagerBackgroundService)}.PerformBackgroundTask", ex);
            }
        }

        protected override void SubscribeToEvents(CancellationToken cancellationToken)
        {
            // Intentionally left empty
        }
    }
}
