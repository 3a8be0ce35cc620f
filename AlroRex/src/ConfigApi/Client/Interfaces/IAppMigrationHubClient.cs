/*
 * Receive callbacks, each returning nothing and taking one event object: discovery interval and
 * count changes, migration progress, a stop, and enabling migration.
 */
using AlroRex.Events;

namespace AlroRex.ConfigApi.Client.Interfaces
{
    public interface IAppMigrationHubClient
    {
        void ReceiveDiscoveryIntervalChanged(DiscoveryIntervalChanged interval);
        void ReceiveDiscoveredAppsCount(DiscoveryTotalChanged count);
        void ReceiveMigrationProgress(DiscoveryProgressChanged progress);
        void ReceiveMigrationStop(MigrationStopEvent migrationStopEvent);
        void ReceiveEnableMigration(EnableMigrationEvent enableMigrationEvent);
    }
}
