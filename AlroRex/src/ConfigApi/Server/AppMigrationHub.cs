using Microsoft.AspNet.SignalR;
using AlroRex.ConfigApi.Client.Interfaces;

namespace AlroRex.ConfigApi.Server
{
    /// <summary>
    /// SignalR hub for app migration notifications.
    /// Allows remote clients to receive real-time updates about the migration process,
    /// including uninstallation and upgrade phases.
    /// </summary>
    [VelverenSignalRAuthorize]
    public class AppMigrationHub : Hub<IAppMigrationHubClient>
    {
        public AppMigrationHub() { }
    }
}
