/*
 * Broadcasts migration and discovery events from the server side to every client connected to the
 * migration hub. Each public method wraps its message in a lambda that calls the matching Receive
 * method on the client interface and passes it to the inherited NotifyAllClients, so this class
 * holds no state of its own.
 */
using AlroRex.ConfigApi.Client.Interfaces;
using AlroRex.ConfigApi.Server;
using AlroRex.Events;

namespace AlroRex.ConfigApi.Client
{
    public class AppMigrationHubClient : BaseHubClient<AppMigrationHub, IAppMigrationHubClient>
    {
        public void NotifyDiscoveryIntervalChanged(DiscoveryIntervalChanged message)
        {
            this.NotifyAllClients(client => client.ReceiveDiscoveryIntervalChanged(message));
        }

        public void NotifyDiscoveredAppsCount(DiscoveryTotalChanged message)
        {
            this.NotifyAllClients(client => client.ReceiveDiscoveredAppsCount(message));
        }

        public void NotifyMigrationProgress(DiscoveryProgressChanged message)
        {
            this.NotifyAllClients(client => client.ReceiveMigrationProgress(message));
        }

        /// <summary>
        /// The Receive method names called here are the same strings AppMigrationSignalRClient
        /// subscribes to, so renaming one means renaming the other.
        /// </summary>
        public void NotifyMigrationStop(MigrationStopEvent migrationStopEvent)
        {
            this.NotifyAllClients(client => client.ReceiveMigrationStop(migrationStopEvent));
        }

        public void NotifyEnableMigration(EnableMigrationEvent enableMigrationEvent)
        {
            this.NotifyAllClients(client => client.ReceiveEnableMigration(enableMigrationEvent));
        }
    }
}
