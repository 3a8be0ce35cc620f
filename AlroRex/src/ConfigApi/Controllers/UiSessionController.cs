/*
 * Lets UI clients query, acquire, renew, release, demote and forcibly take over a UI session
 * through IUiSessionService. The controller keeps no session state of its own; each action
 * validates its input and forwards a single service call inside ExecuteServiceMethodAsync. Acquire
 * and takeover first overwrite the body's UserName with the authenticated identity. Takeover also
 * passes a loopback flag that is worked out from the connection itself. Renew, release and demote
 * identify the session only by the sessionId route segment.
 */
using AlroRex.ConfigApi.Server;
using AlroRex.Events;
using AlroRex.Factories;
using AlroRex.Services.Interfaces;
using TordeNia;
using System.Net.Http;
using System.Threading;
using System.Threading.Tasks;
using System.Web.Http;
using DTO = AlroRex.ConfigApi.DTOs;

namespace AlroRex.ConfigApi.Controllers
{
    /// <summary>
    /// Placed on the class, so it covers all six actions below.
    /// </summary>
    [AllowReadOnlyUiSession]
    public class UiSessionController : VelverenApiController
    {
        /// <summary>
        /// Set once in the constructor; every action forwards to it.
        /// </summary>
        private readonly IUiSessionService _uiSessionService;

        public UiSessionController(
            IUiSessionService uiSessionService,
            IEventAggregator eventAggregator,
            ILoggerFactory loggerFactory,
            CancellationTokenSource cancellationTokenSource)
            : base(eventAggregator, cancellationTokenSource.Token, loggerFactory.CreateInstance(nameof(UiSessionController)))
        {
            _uiSessionService = uiSessionService;
        }

        [HttpGet]
        [Authorize]
        public async Task<IHttpActionResult> GetAsync()
        {
            return await ExecuteServiceMethodAsync(async () =>
            {
                var status = _uiSessionService.GetStatus();
                return Ok(status);
            }, "while getting UI session status").ConfigureAwait(false);
        }

        [HttpPost]
        [Authorize]
        [Route("api/uisession/acquire")]
        public async Task<IHttpActionResult> AcquireAsync([FromBody] DTO.UiSessionInfo session)
        {
            return await ExecuteServiceMethodAsync(async () =>
            {
                ApiInputValidation.RequireBody(session, nameof(session));
                // This must run before TryAcquire, so the service records the authenticated name
                // rather than whatever the body claims.
                BindSessionToCaller(session);
                var status = _uiSessionService.TryAcquire(session);
                return Ok(status);
            }, "while acquiring UI session lock").ConfigureAwait(false);
        }

        [HttpPost]
        [Authorize]
        [Route("api/uisession/renew/{sessionId}")]
        public async Task<IHttpActionResult> RenewAsync(string sessionId)
        {
            return await ExecuteServiceMethodAsync(async () =>
            {
                // An empty or missing sessionId is rejected before the service is called. Release
                // and demote apply the same check.
                ApiInputValidation.RequireNonEmpty(sessionId, nameof(sessionId));
                var status = _uiSessionService.Renew(sessionId);
                return Ok(status);
            }, "while renewing UI session").ConfigureAwait(false);
        }

        [HttpPost]
        [Authorize]
        [Route("api/uisession/release/{sessionId}")]
        public async Task<IHttpActionResult> ReleaseAsync(string sessionId)
        {
            return await ExecuteServiceMethodAsync(async () =>
            {
                ApiInputValidation.RequireNonEmpty(sessionId, nameof(sessionId));
                var released = _uiSessionService.Release(sessionId);
                // The bool is wrapped in an anonymous object so the JSON body is {"Released":true}
                // rather than a bare true.
                return Ok(new { Released = released });
            }, "while releasing UI session lock").ConfigureAwait(false);
        }

        [HttpPost]
        [Authorize]
        [Route("api/uisession/demote/{sessionId}")]
        public async Task<IHttpActionResult> DemoteAsync(string sessionId)
        {
            return await ExecuteServiceMethodAsync(async () =>
            {
                ApiInputValidation.RequireNonEmpty(sessionId, nameof(sessionId));
                var status = _uiSessionService.Demote(sessionId);
                return Ok(status);
            }, "while demoting UI session to read-only").ConfigureAwait(false);
        }

        [HttpPost]
        [Authorize]
        [Route("api/uisession/takeover")]
        public async Task<IHttpActionResult> TakeoverAsync(
            [FromBody] DTO.UiSessionInfo session,
            [FromUri] string evictSessionId = null)
        {
            return await ExecuteServiceMethodAsync(async () =>
            {
                ApiInputValidation.RequireBody(session, nameof(session));
                // The username is bound before the takeover for the same reason as in
                // AcquireAsync.
                BindSessionToCaller(session);
                // Derived from the connection's remote address, not from the request body, so the
                // caller cannot declare itself local.
                var isLocalRequest = IsLoopbackRequest();
                // evictSessionId comes from the query string and is passed through unchanged,
                // including null when it is omitted.
                var status = _uiSessionService.ForceTakeover(session, isLocalRequest, evictSessionId);
                return Ok(status);
            }, "while taking over UI session lock").ConfigureAwait(false);
        }

        /// <summary>
        /// Pins the caller-supplied <see cref="DTO.UiSessionInfo.UserName"/> to the authenticated
        /// caller's identity, so a valid service-auth caller cannot claim UI ownership as a
        /// different user by forging the request body. A blank identity leaves the body's claim.
        /// </summary>
        private void BindSessionToCaller(DTO.UiSessionInfo session)
        {
            // This is null when there is no principal or identity, and in that case the body's
            // name is left as sent.
            var backendUsername = User?.Identity?.Name;
            if (!string.IsNullOrWhiteSpace(backendUsername))
                session.UserName = backendUsername;
        }

        /// <summary>
        /// True when the ConfigAPI HTTP request originated from a loopback address
        /// (127.0.0.1/::1), i.e. from the host machine itself.
        /// </summary>
        private bool IsLoopbackRequest()
        {
            // Each hop is null-conditional, so a missing request or OWIN context yields a null
            // address, which is handed to IsLoopback as is.
            var remoteIp = this.Request?.GetOwinContext()?.Request?.RemoteIpAddress;
            return RemoteAccessPolicy.IsLoopback(remoteIp);
        }
    }
}
