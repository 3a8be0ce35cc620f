using System.Net.Http;
using System.Web;
using System.Web.Http;
using Newtonsoft.Json.Linq;
using AlroRex.Events;
using AlroRex.Factories;
using AlroRex.ConfigApi.DTOs;
using AlroRex.ConfigApi.Server;
using AlroRex.Services.Interfaces;

namespace AlroRex.ConfigApi.Controllers
{
    /// <summary>
    /// UI-session lock endpoints. Marked <see cref="AllowReadOnlyUiSessionAttribute"/>
    /// so a read-only viewer can always see who owns the management UI.
    /// </summary>
    [AllowReadOnlyUiSession]
    public class UiSessionController : VelverenApiController
    {
        private readonly IUiSessionService _uiSessionService;

        public UiSessionController(IUiSessionService uiSessionService, IEventAggregator eventAggregator, ILoggerFactory loggerFactory, System.Threading.CancellationTokenSource cancellationTokenSource)
            : base(eventAggregator, cancellationTokenSource.Token, loggerFactory.CreateInstance("UiSessionController"))
        {
            _uiSessionService = uiSessionService;
        }

        /// <summary>Returns the current lock status.</summary>
        [HttpGet]
        [Authorize]
        public async System.Threading.Tasks.Task<IHttpActionResult> GetAsync()
        {
            return await ExecuteServiceMethodAsync(async () =>
            {
                UiSessionLockResponse status = _uiSessionService.GetStatus();
                return Ok(status);
            }, "while getting UI session status").ConfigureAwait(false);
        }

        /// <summary>Attempts to acquire the write lock for <paramref name="session"/>.</summary>
        [HttpPost]
        [Authorize]
        [Route("api/uisession/acquire")]
        public async System.Threading.Tasks.Task<IHttpActionResult> AcquireAsync([FromBody] UiSessionInfo session)
        {
            return await ExecuteServiceMethodAsync(async () =>
            {
                ApiInputValidation.RequireBody(session, nameof(session));
                // Must run before TryAcquire so the lock is recorded under the authenticated
                // identity, not the name the client sent.
                BindSessionToCaller(session);
                UiSessionLockResponse response = _uiSessionService.TryAcquire(session);
                return Ok(response);
            }, "while acquiring UI session lock").ConfigureAwait(false);
        }

        /// <summary>Renews the lock held by <paramref name="sessionId"/>.</summary>
        [HttpPost]
        [Authorize]
        [Route("api/uisession/renew/{sessionId}")]
        public async System.Threading.Tasks.Task<IHttpActionResult> RenewAsync(string sessionId)
        {
            return await ExecuteServiceMethodAsync(async () =>
            {
                ApiInputValidation.RequireNonEmpty(sessionId, nameof(sessionId));
                UiSessionLockResponse response = _uiSessionService.Renew(sessionId);
                return Ok(response);
            }, "while renewing UI session").ConfigureAwait(false);
        }

        /// <summary>Releases the lock held by <paramref name="sessionId"/>.</summary>
        [HttpPost]
        [Authorize]
        [Route("api/uisession/release/{sessionId}")]
        public async System.Threading.Tasks.Task<IHttpActionResult> ReleaseAsync(string sessionId)
        {
            return await ExecuteServiceMethodAsync(async () =>
            {
                ApiInputValidation.RequireNonEmpty(sessionId, nameof(sessionId));
                bool released = _uiSessionService.Release(sessionId);
                // Wrapped as {"released": bool} so that a lock which was not held still returns
                // 200 with false.
                return Ok(new { released });
            }, "while releasing UI session lock").ConfigureAwait(false);
        }

        /// <summary>Demotes <paramref name="sessionId"/> from write access to read-only.</summary>
        [HttpPost]
        [Authorize]
        [Route("api/uisession/demote/{sessionId}")]
        public async System.Threading.Tasks.Task<IHttpActionResult> DemoteAsync(string sessionId)
        {
            return await ExecuteServiceMethodAsync(async () =>
            {
                ApiInputValidation.RequireNonEmpty(sessionId, nameof(sessionId));
                UiSessionLockResponse response = _uiSessionService.Demote(sessionId);
                return Ok(response);
            }, "while demoting UI session to read-only").ConfigureAwait(false);
        }

        /// <summary>
        /// Forcibly takes over the lock for <paramref name="session"/>, optionally evicting
        /// <paramref name="evictSessionId"/>, telling the service whether the request came
        /// from the local host.
        /// </summary>
        [HttpPost]
        [Authorize]
        [Route("api/uisession/takeover")]
        public async System.Threading.Tasks.Task<IHttpActionResult> TakeoverAsync(
            [FromBody] UiSessionInfo session, [FromUri] string evictSessionId = null)
        {
            return await ExecuteServiceMethodAsync(async () =>
            {
                ApiInputValidation.RequireBody(session, nameof(session));
                // Bound before ForceTakeover so any eviction is attributed to the real caller.
                BindSessionToCaller(session);
                // Computed on the server from the connection's remote address rather than trusted
                // from the request body.
                bool isLocalHost = IsLoopbackRequest();
                // Passing a null evictSessionId is allowed. How it is handled is left to the
                // service.
                UiSessionLockResponse response = _uiSessionService.ForceTakeover(session, isLocalHost, evictSessionId);
                return Ok(response);
            }, "while taking over UI session lock").ConfigureAwait(false);
        }

        /// <summary>
        /// Overrides the client-asserted <see cref="UiSessionInfo.UserName"/> with the
        /// Windows identity actually behind this request, so the name in the body
        /// can't be spoofed.
        /// </summary>
        private void BindSessionToCaller(UiSessionInfo session)
        {
            // If the request has no identity name, the name from the body is kept.
            string userName = User?.Identity?.Name;
            if (!string.IsNullOrWhiteSpace(userName))
            {
                session.UserName = userName;
            }
        }

        /// <summary>
        /// True when this request's remote address is a loopback address, i.e. the
        /// management UI is running on the same host as the service.
        /// </summary>
        private bool IsLoopbackRequest()
        {
            // The remote address comes from the OWIN request. The null-conditionals give null when
            // there is no OWIN context, and that null is passed straight to
            // RemoteAccessPolicy.IsLoopback.
            string remoteIp = Request?.GetOwinContext()?.Request?.RemoteIpAddress;
            return RemoteAccessPolicy.IsLoopback(remoteIp);
        }
    }
}
