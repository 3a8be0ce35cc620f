using Microsoft.AspNet.SignalR;

using AlroRex.ConfigApi.Client.Interfaces;
using AlroRex.Factories;

using velveren.Logger;
using velveren.Logger.Extensions;

using System.Security.Principal;
using System.Threading.Tasks;

namespace AlroRex.ConfigApi.Server
{
    /// <summary>
    /// SignalR hub for self-update status notifications.
    /// Allows remote clients to receive real-time updates about self-update progress,
    /// including downloading, installing, and completion states.
    /// </summary>
    [VelverenSignalRAuthorize]
    public class SelfUpdateHub : Hub<ISelfUpdateHubClient>
    {
        /// <summary>
        /// The logger is static and shared by all hub instances. SignalR creates a new hub per
        /// invocation, so only the first construction creates it. The null check is not
        /// synchronized, so concurrent first constructions may each create one, with the last write
        /// winning.
        /// </summary>
        private static VelverenLogger _logger;

        public SelfUpdateHub(ILoggerFactory loggerFactory)
        {
            if (_logger == null)
            {
                _logger = loggerFactory.CreateInstance(nameof(SelfUpdateHub));
            }
        }

        public override Task OnConnected()
        {
            // If no instance has been constructed yet, _logger is null here and this call throws.
            _logger.LogDebug($"SelfUpdateHub client connected: {Context.ConnectionId}");
            return base.OnConnected();
        }

        public override Task OnDisconnected(bool stopCalled)
        {
            _logger.LogDebug($"SelfUpdateHub client disconnected: {Context.ConnectionId} (stopCalled={stopCalled})");
            return base.OnDisconnected(stopCalled);
        }

    }
}
