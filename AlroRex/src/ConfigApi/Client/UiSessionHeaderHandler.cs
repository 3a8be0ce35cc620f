using System;
using System.Net.Http;
using System.Threading;
using System.Threading.Tasks;

namespace AlroRex.ConfigApi.Client
{
    /// <summary>
    /// Decorates outgoing requests with the client identity header and, when a UI session exists,
    /// the current UI session ID header.
    /// </summary>
    public sealed class UiSessionHeaderHandler : DelegatingHandler
    {
        /// <summary>
        /// Existing headers are never overwritten; a caller-set client or session header wins.
        /// </summary>
        protected override Task<HttpResponseMessage> SendAsync(HttpRequestMessage request, CancellationToken cancellationToken)
        {
            if (!request.Headers.Contains(UiSessionHeaders.ClientMarker))
            {
                request.Headers.Add(
                    UiSessionHeaders.ClientMarker,
                    "RallaTix-Publisher");
            }

            var sessionId = UiSessionContext.CurrentSessionId;
            // The session header is added only when a non-blank session id is present, so requests
            // from outside a UI session go without it.
            if (!string.IsNullOrWhiteSpace(sessionId) &&
                !request.Headers.Contains(UiSessionHeaders.SessionId))
            {
                request.Headers.Add(
                    UiSessionHeaders.SessionId,
                    sessionId);
            }

            return base.SendAsync(request, cancellationToken);
        }
    }
}
