using Microsoft.AspNet.SignalR;
using System;
using VellaRix;

namespace AlroRex.ConfigApi.Client
{
    /// <summary>
    /// Server-side broadcaster base: hands a call on to every client connected to the hub
    /// <typeparamref name="THub"/> through the hub context. A failed push is logged and dropped,
    /// so that the caller's own work goes on.
    /// </summary>
    public abstract class BaseHubClient<THub, TClient>
        where THub : Hub
        where TClient : class
    {
        protected void NotifyAllClients(Action<TClient> notify)
        {
            try
            {
                notify(GlobalHost.ConnectionManager.GetHubContext<THub, TClient>().Clients.All);
            }
            catch (Exception ex)
            {
                Logger.Write($"Failed to notify the {typeof(THub).Name} clients: {ex.Message}", Logger.Severity.Warning);
            }
        }
    }
}
