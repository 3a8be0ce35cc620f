/*
 * Exposes the operation lock service over HTTP. Callers read the lock state, acquire the lock with
 * a kind, a holder description and a session id, and heartbeat or release it by a GUID lock token
 * in the route. Each action hands a delegate and a description of the step to the base class's
 * ExecuteServiceMethodAsync and returns the result it produces. Input checks run inside the
 * delegate, so a missing body or an unparsable token becomes a 400 without reaching the service.
 */
using AlroRex.ConfigApi.DTOs;
using AlroRex.Events;
using AlroRex.Factories;
using AlroRex.Services.Interfaces;
using System;
using System.Threading;
using System.Threading.Tasks;
using System.Web.Http;

namespace AlroRex.ConfigApi.Controllers
{
    [RoutePrefix("api/operationlock")]
    public class OperationLockController : VelverenApiController
    {
        private readonly IVelverenOperationLockService _operationLockService;

        /// <summary>
        /// Only the token of the injected source is passed to the base class; the logger is named
        /// after this controller.
        /// </summary>
        public OperationLockController(IVelverenOperationLockService operationLockService, IEventAggregator eventAggregator, ILoggerFactory loggerFactory, CancellationTokenSource cancellationTokenSource) : base(eventAggregator, cancellationTokenSource.Token, loggerFactory.CreateInstance(nameof(OperationLockController)))
        {
            _operationLockService = operationLockService;
        }

        /// <summary>
        /// Reading the state is open to the read and write roles of both ConfigMgr and Wsus, while
        /// the mutating routes below list only the write roles and LocalAdmin.
        /// </summary>
        [HttpGet]
        [Authorize]
        [AuthorizeLocalGroupMember(VelverenRole.LocalAdmin, VelverenRole.ConfigMgrRead, VelverenRole.ConfigMgrWrite, VelverenRole.WsusRead, VelverenRole.WsusWrite)]
        [Route("state")]
        public async Task<IHttpActionResult> GetState()
        {
            // The service call is synchronous, so its result is wrapped in Task.FromResult to fit
            // the task-returning delegate; ConfigureAwait(false) lets the continuation run off the
            // request context.
            IHttpActionResult result = await ExecuteServiceMethodAsync(() => Task.FromResult<IHttpActionResult>(Ok(_operationLockService.GetState())), "while getting the operation lock state").ConfigureAwait(false);
            return result;
        }

        [HttpPost]
        [Authorize]
        [AuthorizeLocalGroupMember(VelverenRole.LocalAdmin, VelverenRole.ConfigMgrWrite, VelverenRole.WsusWrite)]
        [Route("acquire")]
        public async Task<IHttpActionResult> Acquire([FromBody] OperationLockAcquireRequestDto request)
        {
            IHttpActionResult result = await ExecuteServiceMethodAsync(() =>
            {
                // A null body, such as an empty POST, is rejected here before TryAcquire is
                // called.
                return request != null
                    ? Task.FromResult<IHttpActionResult>(Ok(_operationLockService.TryAcquire(request.Kind, request.HolderDescription, request.SessionId)))
                    : Task.FromResult<IHttpActionResult>(BadRequest("A request body is required."));
            }, "while acquiring the operation lock").ConfigureAwait(false);

            return result;
        }

        [HttpPost]
        [Authorize]
        [AuthorizeLocalGroupMember(VelverenRole.LocalAdmin, VelverenRole.ConfigMgrWrite, VelverenRole.WsusWrite)]
        [Route("heartbeat/{lockToken}")]
        public async Task<IHttpActionResult> Heartbeat(string lockToken)
        {
            IHttpActionResult result = await ExecuteServiceMethodAsync(() =>
            {
                // For example, a route value of "abc" fails Guid.TryParse and returns 400, while a
                // well-formed GUID goes to Heartbeat and its result is returned as 200.
                return Guid.TryParse(lockToken, out Guid token)
                    ? Task.FromResult<IHttpActionResult>(Ok(_operationLockService.Heartbeat(token)))
                    : Task.FromResult<IHttpActionResult>(BadRequest("A valid lock token is required."));
            }, "while heartbeating the operation lock").ConfigureAwait(false);

            return result;
        }

        [HttpPost]
        [Authorize]
        [AuthorizeLocalGroupMember(VelverenRole.LocalAdmin, VelverenRole.ConfigMgrWrite, VelverenRole.WsusWrite)]
        [Route("release/{lockToken}")]
        public async Task<IHttpActionResult> Release(string lockToken)
        {
            IHttpActionResult result = await ExecuteServiceMethodAsync(() =>
            {
                // Same token check as the heartbeat route; only a parsed GUID reaches Release.
                return Guid.TryParse(lockToken, out Guid token)
                    ? Task.FromResult<IHttpActionResult>(Ok(_operationLockService.Release(token)))
                    : Task.FromResult<IHttpActionResult>(BadRequest("A valid lock token is required."));
            }, "while releasing the operation lock").ConfigureAwait(false);

            return result;
        }
    }
}
