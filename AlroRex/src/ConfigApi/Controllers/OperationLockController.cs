using AlroRex.ConfigApi.DTOs;
using AlroRex.Events;
using AlroRex.Factories;
using AlroRex.Services;
using AlroRex.Services.Interfaces;
using System;
using System.Threading;
using System.Threading.Tasks;
using System.Web;
using System.Web.Http;
using System.Web.Http.Results;

namespace AlroRex.ConfigApi.Controllers
{
    /// <summary>
    /// Cross-process operation lock for long-running ConfigMgr/WSUS actions
    /// (browse refresh, import) and preprocessing script runs. Pure claims model:
    /// acquire, heartbeat, release. No server-side work is tied to the token
    /// lifetime, so a client that vanishes without releasing self-heals via the
    /// dead-PID and stale-heartbeat checks.
    /// </summary>
    [RoutePrefix("api/operationlock")]
    public class OperationLockController : VelverenApiController
    {
        private readonly IVelverenOperationLockService _operationLockService;

        public OperationLockController(
            IVelverenOperationLockService operationLockService,
            IEventAggregator eventAggregator,
            ILoggerFactory loggerFactory,
            CancellationTokenSource cancellationTokenSource)
            : base(eventAggregator, cancellationTokenSource.Token, loggerFactory.CreateInstance(nameof(OperationLockController)))
        {
            _operationLockService = operationLockService;
        }

        /// <summary>
        /// Gets the current lock state (the single held lock, or none).
        /// </summary>
        [HttpGet]
        [Route("state")]
        [Authorize]
        [AuthorizeLocalGroupMember(VelverenRole.LocalAdmin, VelverenRole.ConfigMgrRead, VelverenRole.ConfigMgrWrite, VelverenRole.WsusRead, VelverenRole.WsusWrite)]
        public async Task<IHttpActionResult> GetState()
        {
            // The service call is synchronous; Task.FromResult adapts it to the async delegate
            // that ExecuteServiceMethodAsync takes. ConfigureAwait(false) is fine because nothing
            // after the await needs the request context.
            return await ExecuteServiceMethodAsync(
                () => Task.FromResult<IHttpActionResult>(Ok(_operationLockService.GetState())),
                "while getting the operation lock state")
                .ConfigureAwait(false);
        }

        /// <summary>
        /// Attempts to acquire the lock for an operation kind.
        /// </summary>
        [HttpPost]
        [Route("acquire")]
        [Authorize]
        [AuthorizeLocalGroupMember(VelverenRole.LocalAdmin, VelverenRole.ConfigMgrWrite, VelverenRole.WsusWrite)]
        public async Task<IHttpActionResult> Acquire([FromBody] OperationLockAcquireRequestDto request)
        {
            // The null check runs inside the delegate, so a missing or unparseable body also goes
            // through ExecuteServiceMethodAsync and returns 400 without calling the service. Kind,
            // HolderDescription and SessionId are passed through unchecked here.
            return await ExecuteServiceMethodAsync(
                () => request != null
                    ? Task.FromResult<IHttpActionResult>(Ok(_operationLockService.TryAcquire(request.Kind, request.HolderDescription, request.SessionId)))
                    : Task.FromResult<IHttpActionResult>(BadRequest("A request body is required.")),
                "while acquiring the operation lock")
                .ConfigureAwait(false);
        }

        /// <summary>
        /// Refreshes the heartbeat on a held lock. Returns false when the token no
        /// longer matches the held lock (already released or stolen).
        /// </summary>
        [HttpPost]
        [Route("heartbeat/{lockToken}")]
        [Authorize]
        [AuthorizeLocalGroupMember(VelverenRole.LocalAdmin, VelverenRole.ConfigMgrWrite, VelverenRole.WsusWrite)]
        public async Task<IHttpActionResult> Heartbeat(string lockToken)
        {
            // A token that is not a Guid is rejected with 400 before the service is called. A
            // mismatched token still returns 200 with false.
            return await ExecuteServiceMethodAsync(
                () => Guid.TryParse(lockToken, out Guid token)
                    ? Task.FromResult<IHttpActionResult>(Ok(_operationLockService.Heartbeat(token)))
                    : Task.FromResult<IHttpActionResult>(BadRequest("A valid lock token is required.")),
                "while heartbeating the operation lock")
                .ConfigureAwait(false);
        }

        /// <summary>
        /// Releases a held lock. Idempotent; returns false when the token does not
        /// match the held lock.
        /// </summary>
        [HttpPost]
        [Route("release/{lockToken}")]
        [Authorize]
        [AuthorizeLocalGroupMember(VelverenRole.LocalAdmin, VelverenRole.ConfigMgrWrite, VelverenRole.WsusWrite)]
        public async Task<IHttpActionResult> Release(string lockToken)
        {
            // Same token parsing as heartbeat; releasing a token that no longer holds the lock
            // returns 200 with false rather than an error.
            return await ExecuteServiceMethodAsync(
                () => Guid.TryParse(lockToken, out Guid token)
                    ? Task.FromResult<IHttpActionResult>(Ok(_operationLockService.Release(token)))
                    : Task.FromResult<IHttpActionResult>(BadRequest("A valid lock token is required.")),
                "while releasing the operation lock")
                .ConfigureAwait(false);
        }
    }
}
