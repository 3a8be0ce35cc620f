using Microsoft.AspNet.SignalR;

using AlroRex.ConfigApi.Client.Interfaces;
using AlroRex.Factories;
using AlroRex.Services.Interfaces;

using velveren.Logger;
using velveren.Logger.Extensions;

using System.Collections.Concurrent;
using System.Threading.Tasks;

namespace AlroRex.ConfigApi.Server
{
    /// <summary>
    /// Every connection registered here is bound to a UI session that the authenticated user owns,
    /// so the session can be released when the connection drops.
    /// </summary>
    [VelverenSignalRAuthorize]
    public class UiSessionHub : Hub<IUiSessionHubClient>
    {
        private static VelverenLogger _logger;
        private readonly IUiSessionService _uiSessionService;

        // Maps SignalR connection ID to UI session ID so we can release the session on disconnect
        private static readonly ConcurrentDictionary<string, string> _connectionSessionMap = new ConcurrentDictionary<string, string>();

        public UiSessionHub(IUiSessionService uiSessionService, ILoggerFactory loggerFactory)
        {
            _uiSessionService = uiSessionService;
            if (_logger == null) { _logger = loggerFactory.CreateInstance(nameof(UiSessionHub)); }
        }

        /// <summary>
        /// Called by the client after connecting to register its session ID
        /// so we can release it automatically when the WebSocket disconnects.
        /// </summary>
        public void RegisterSession(string sessionId)
        {
            // An anonymous connection gives a null userName, and the ownership check decides that
            // case.
            var userName = Context?.User?.Identity?.Name;
            if (!_uiSessionService.IsSessionOwnedByUser(sessionId, userName))
            {
                _logger.LogWarning($"Rejected SignalR session registration. Connection {Context.ConnectionId}, User: {userName ?? "(anonymous)"}, SessionId: {sessionId}.");
                throw new HubException("The SignalR connection is not authorized for this UI session.");
            }

            // Re-registering the same connection replaces its session, and the earlier session is
            // no longer released on disconnect.
            _connectionSessionMap[Context.ConnectionId] = sessionId;
            _logger.LogDebug($"Connection {Context.ConnectionId} registered for session {sessionId} by {userName}");
        }

        public override Task OnDisconnected(bool stopCalled)
        {
            // Only connections that registered successfully release a session. TryRemove stops a
            // repeated disconnect from releasing twice.
            if (_connectionSessionMap.TryRemove(Context.ConnectionId, out var sessionId))
            {
                _logger.LogInformation($"Connection {Context.ConnectionId} disconnected (stopCalled={stopCalled}), releasing session {sessionId}");
                _uiSessionService.Release(sessionId);
            }

            return base.OnDisconnected(stopCalled);
        }

        /// <summary>
        /// Removes all connection-to-session mappings for the given sessionId,
        /// so that a later disconnect does not attempt to release the session.
        /// </summary>
        internal static void UnmapSession(string sessionId)
        {
            // Enumerating a ConcurrentDictionary while removing from it is allowed. It sees a
            // moving snapshot, so a mapping added during the loop may survive.
            foreach (var kvp in _connectionSessionMap)
            {
                // Plain ordinal string equality, unlike the case-insensitive comparison used by
                // the notification policy.
                if (kvp.Value == sessionId)
                {
                    _connectionSessionMap.TryRemove(kvp.Key, out _);
                    _logger?.LogInformation($"Unmapped connection {kvp.Key} for evicted session {sessionId}");
                }
            }
        }
    }
}
