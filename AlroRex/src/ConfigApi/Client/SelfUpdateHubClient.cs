/*
 * Broadcasts self-update events from the service side. Each Notify method logs the event and then
 * pushes it, through the inherited NotifyAllClients, to the matching method on the
 * ISelfUpdateHubClient proxy. The proxy method names match the event names that
 * SelfUpdateSignalRClient subscribes to.
 */
using AlroRex.ConfigApi.Client.Interfaces;
using AlroRex.ConfigApi.Server;
using AlroRex.Events;
using AlroRex.Factories;
using velveren.Logger;
using velveren.Logger.Extensions;

namespace AlroRex.ConfigApi.Client
{
    /// <summary>
    /// Hub client provider for sending self-update events to connected clients.
    /// </summary>
    public class SelfUpdateHubClient : BaseHubClient<SelfUpdateHub, ISelfUpdateHubClient>
    {
        private readonly VelverenLogger _logger;

        public SelfUpdateHubClient(ILoggerFactory loggerFactory)
        {
            // One logger, named after this class, is created in the constructor and used by all
            // three Notify methods.
            _logger = loggerFactory.CreateInstance(nameof(SelfUpdateHubClient));
        }

        public void NotifyNewVersionAvailable(NewVersionAvailableEvent updateEvent)
        {
            // updateEvent must be non-null; only Status is guarded with ?., so a missing status
            // logs an empty version instead of throwing.
            _logger.LogDebug("Broadcasting NewVersionAvailable: Production=" + updateEvent.Status?.LatestProductionVersion);
            NotifyAllClients(client => client.NewVersionAvailable(updateEvent));
        }

        public void NotifyServiceUpdateStarting(ServiceUpdateStartingEvent updateEvent)
        {
            _logger.LogInformation("Broadcasting ServiceUpdateStarting: target=" + updateEvent.TargetVersion + ", initiatedBy=" + updateEvent.InitiatedBy);
            NotifyAllClients(client => client.ServiceUpdateStarting(updateEvent));
        }

        public void NotifyServiceUpdateComplete(ServiceUpdateCompleteEvent updateEvent)
        {
            // Success is logged beside the version, so a failed update is still broadcast, only
            // with success=False.
            _logger.LogInformation($"Broadcasting ServiceUpdateComplete: version={updateEvent.NewVersion}, success={updateEvent.Success}");
            NotifyAllClients(client => client.ServiceUpdateComplete(updateEvent));
        }
    }
}
