using AlroRex.ConfigApi.Controllers;
using AlroRex.ConfigApi.Server;
using AlroRex.Factories;
using velveren.Logger.Extensions;
using AlroRex.Services.Interfaces;
using System;
using System.Collections.Generic;
using System.Linq;
using System.Net;
using System.Net.Http;
using System.Web;
using System.Web.Http;
using System.Web.Http.Controllers;
using System.Web.Http.Dependencies;
using System.Web.Http.Filters;

namespace AlroRex.ConfigApi.Controllers
{
    /// <summary>
    /// Runs before the normal authorization filters and rejects any write request without an
    /// X-VELVEREN-Client client header with HTTP 403. Every VELVEREN client sends this header,
    /// so a request without it is either a third-party script call (e.g. Invoke-RestMethod
    /// scraping) or a hand-crafted request - none of which the Config API supports.
    /// CORS is unaffected: a browser cross-origin request carrying extra headers triggers
    /// a preflight that fails on the missing Access-Control-Allow-Headers grant, while a
    /// third-party non-browser client never sends a preflight at all. Read-only
    /// (UI-session-mode) rejection additionally applies on this same gated path for
    /// state-changing methods.
    /// </summary>
    public sealed class ReadOnlyUiSessionAuthorizationFilter : AuthorizationFilterAttribute
    {
        private const string MissingClientHeaderError = "Config API write requests must include the Contoso client header.";

        public override void OnAuthorization(HttpActionContext actionContext)
        {
            HttpRequestMessage request = actionContext?.Request;

            // With no request there is nothing to inspect, so the pipeline continues unchanged.
            if (request == null)
            {
                return;
            }

            // Only write verbs are gated; read requests skip both the header check and the session
            // check.
            if (!UiSessionWriteGuard.IsWriteVerb(request.Method))
            {
                return;
            }

            // X-VELVEREN-Client gate: every VELVEREN client (WinForms UI, Publisher UI, scripts
            // going through the modules) sends this header, so a write request without it
            // is either a third-party script or a hand-crafted request - neither of which
            // the Config API supports.
            if (!request.Headers.Contains(UiSessionHeaders.ClientMarker))
            {
                // Drained before the 403 is set so the response is not stuck behind unread body
                // bytes.
                DrainRequestBody(request);

                // If no ILoggerFactory is registered the request is still denied, only without a
                // log entry.
                IDependencyResolver missingHeaderResolver = actionContext.ControllerContext?.Configuration?.DependencyResolver;

                if (missingHeaderResolver?.GetService(typeof(ILoggerFactory)) is ILoggerFactory missingHeaderLoggerFactory)
                {
                    missingHeaderLoggerFactory.CreateInstance(nameof(ReadOnlyUiSessionAuthorizationFilter))?.LogWarning(
                        $"Blocked write request without {UiSessionHeaders.ClientMarker} ({request.Method} {request.RequestUri?.AbsolutePath}).");
                }

                // Setting Response short-circuits the pipeline, so later filters and the action
                // never run.
                actionContext.Response = request.CreateResponse(HttpStatusCode.Forbidden, new
                {
                    error = MissingClientHeaderError,
                    detail = "Add the X-VELVEREN-Client header when using the Config API for state-changing requests."
                });

                // Tag the deny with the authenticated identity so the trend API's
                // per-actor view (the dashboard's Top Denied actors drilldown) sees it.
                string missingHeaderActor = actionContext.RequestContext?.Principal?.Identity?.Name;

                if (!string.IsNullOrWhiteSpace(missingHeaderActor))
                {
                    // Both deny paths use this same property key for the actor.
                    request.Properties[AuditDelegatingHandler.DeniedActorKey] = missingHeaderActor;
                }

                // Returning here keeps the read-only session check from running and replacing this
                // 403.
                return;
            }

            // This exemption is checked after the header gate, so AllowReadOnlyUiSessionAttribute
            // never lets a write through without the client header.
            if (HasAllowReadOnly(actionContext))
            {
                return;
            }

            string uiSessionId = null;

            if (request.Headers.TryGetValues(UiSessionHeaders.SessionId, out IEnumerable<string> uiSessionIdValues))
            {
                // Only the first value is used when the header appears more than once.
                uiSessionId = uiSessionIdValues?.FirstOrDefault();
            }

            // Write requests that carry the client header but no session id are allowed through.
            if (string.IsNullOrWhiteSpace(uiSessionId))
            {
                // No UI session id - not a UI-session-driven request, so nothing to gate here.
                return;
            }

            IDependencyResolver resolver = actionContext.ControllerContext?.Configuration?.DependencyResolver;

            IUiSessionService uiSessionService = resolver?.GetService(typeof(IUiSessionService)) as IUiSessionService;

            // The service may be null if unregistered; it is passed to ShouldBlock as is.
            if (!UiSessionWriteGuard.ShouldBlock(uiSessionService, uiSessionId))
            {
                return;
            }

            DrainRequestBody(request);

            if (resolver?.GetService(typeof(ILoggerFactory)) is ILoggerFactory loggerFactory)
            {
                loggerFactory.CreateInstance(nameof(ReadOnlyUiSessionAuthorizationFilter))?.LogWarning(
                    $"Blocked write request from read-only UI session (SessionId: {uiSessionId}, {request.Method} {request.RequestUri?.AbsolutePath}).");
            }

            actionContext.Response = request.CreateResponse(HttpStatusCode.Forbidden, new
            {
                error = "Your UI session is in read-only mode because another user holds the session lock.",
                detail = "This action requires a read/write session. Wait for the active session to end, or take it over from the session info dialog once it has been idle long enough."
            });

            // Tag the deny with the authenticated identity so the trend API's per-actor
            // view (the dashboard's Top Denied actors drilldown) can attribute this block -
            // the request carries no username otherwise.
            string authenticatedActor = actionContext.RequestContext?.Principal?.Identity?.Name;

            if (!string.IsNullOrWhiteSpace(authenticatedActor))
            {
                request.Properties[AuditDelegatingHandler.DeniedActorKey] = authenticatedActor;
            }
        }

        /// <summary>
        /// Reads the whole request body so the connection can be reused. Act-on-deny
        /// filters run before the action executes, so an unread POST body's remaining
        /// bytes would sit buffered on a keep-alive socket - the HTTP stack then hangs on
        /// them before it ever sends the 403, and the client sees a timeout instead of the
        /// error. Draining explicitly keeps the connection clean; errors are swallowed
        /// because an undrainable body just means the connection closes.
        /// </summary>
        private static void DrainRequestBody(HttpRequestMessage request)
        {
            try
            {
                // OnAuthorization is synchronous, so the read blocks until the whole body is
                // buffered in memory; the bytes are discarded. A null Content skips the read.
                byte[] drained = request.Content?.ReadAsByteArrayAsync().GetAwaiter().GetResult();
            }
            catch
            {
                // Ignore unreadable bodies.
            }
        }

        /// <summary>
        /// Checks whether the action or its controller is explicitly allowed through the
        /// read-only UI session gate (AllowReadOnlyUiSessionAttribute).
        /// </summary>
        private static bool HasAllowReadOnly(HttpActionContext actionContext)
        {
            HttpActionDescriptor actionDescriptor = actionContext.ActionDescriptor;

            if (actionDescriptor == null)
            {
                return false;
            }

            // An attribute on the action is enough; the controller is only checked when the action
            // has none.
            if (actionDescriptor.GetCustomAttributes<AllowReadOnlyUiSessionAttribute>().Any())
            {
                return true;
            }

            HttpControllerDescriptor controllerDescriptor = actionDescriptor.ControllerDescriptor;

            // Without a controller descriptor the request is not exempt.
            return controllerDescriptor != null
                && controllerDescriptor.GetCustomAttributes<AllowReadOnlyUiSessionAttribute>().Any();
        }
    }
}
