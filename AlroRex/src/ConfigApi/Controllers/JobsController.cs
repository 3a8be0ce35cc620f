/*
 * Serves a status query and a cancel action for background jobs held by the injected job manager,
 * each addressed by a GUID in the route. GetJob turns the job's status into a response. Queued or
 * running jobs get 202 Accepted with progress, completed jobs get 200 with the stored result, and
 * failed or cancelled jobs get 200 with the error. Both actions run inside ExecuteServiceMethod
 * with a context message naming the job id, and an unknown id yields 404.
 */
using System;
using System.Net;
using System.Threading;
using System.Web.Http;
using AlroRex.ConfigApi.DTOs;
using AlroRex.Events;
using AlroRex.Factories;
using AlroRex.Jobs;
using velveren.Logger;
using velveren.Logger.Extensions;

namespace AlroRex.ConfigApi.Controllers
{
    /// <summary>
    /// Polled by the agent after it receives 202 Accepted from a long-running endpoint.
    /// </summary>
    [RoutePrefix("api/jobs")]
    public class JobsController : VelverenApiController
    {
        private readonly IJobManager _jobManager;

        public JobsController(IJobManager jobManager, IEventAggregator eventAggregator,
                              ILoggerFactory loggerFactory, CancellationTokenSource cts)
            : base(eventAggregator, cts.Token, loggerFactory.CreateInstance(nameof(JobsController)))
        {
            // Failing fast here means neither action needs its own null check on the manager.
            _jobManager = jobManager ?? throw new ArgumentNullException(nameof(jobManager));
        }

        [HttpGet]
        [Authorize]
        [Route("{id:guid}")]
        [AuthorizeLocalGroupMember(new VelverenRole[] { VelverenRole.LocalAdmin, VelverenRole.JobsRead })]
        [AsyncJobResponse(
            typeof(JobProgressDto),
            ReplacesSuccessResponse = false,
            IncludesLocationHeader = false,
            Description = "Accepted - the job is still queued or running. The body reports its current status and progress.")]
        public IHttpActionResult GetJob(Guid id)
        {
            return ExecuteServiceMethod(() =>
            {
                // The route constraint already admits only GUID-shaped ids, but this check still
                // runs before any lookup.
                ApiInputValidation.RequireGuid(id, nameof(id));

                if (!_jobManager.TryGetJob(id, out JobInfo job))
                {
                    return NotFound();
                }

                // A completed job returns only job.Result, so a poller tells done from in-progress
                // by the 200 versus 202 status code, not by a status field in the body.
                switch (job.Status)
                {
                    case JobStatus.Queued:
                    case JobStatus.Running:
                        return Content(HttpStatusCode.Accepted, new
                        {
                            id = job.Id,
                            status = job.Status,
                            createdAt = job.CreatedAt,
                            progressPercent = job.ProgressPercent
                        });

                    case JobStatus.Completed:
                        return Ok(job.Result);

                    case JobStatus.Failed:
                    case JobStatus.Cancelled:
                        // Failed and cancelled share one 200 shape carrying the error, so a client
                        // must read status to tell them apart.
                        return Ok(new
                        {
                            id = job.Id,
                            status = job.Status,
                            error = job.Error
                        });

                    default:
                        // Any other status value falls back to serialising the whole JobInfo.
                        return Ok(job);
                }
            }, $"while getting job status for {id}");
        }

        [HttpDelete]
        [Authorize]
        [Route("{id:guid}")]
        [AuthorizeLocalGroupMember(new VelverenRole[] { VelverenRole.LocalAdmin, VelverenRole.VelverenAdministrator })]
        [NoContentResponse]
        public IHttpActionResult CancelJob(Guid id)
        {
            return ExecuteServiceMethod(() =>
            {
                ApiInputValidation.RequireGuid(id, nameof(id));

                // A false from TryCancel, whatever its cause, surfaces as 404; true gives 204 with
                // no body.
                return _jobManager.TryCancel(id)
                    ? StatusCode(System.Net.HttpStatusCode.NoContent)
                    : NotFound();
            }, $"while cancelling job {id}");
        }
    }
}
