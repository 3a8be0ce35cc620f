/*
 * Receives self-update notifications: a new version is available, and a service update is starting
 * or has completed.
 */
namespace AlroRex.ConfigApi.Client.Interfaces;

using AlroRex.Events;

public interface ISelfUpdateHubClient
{
    void NewVersionAvailable(NewVersionAvailableEvent updateEvent);
    void ServiceUpdateStarting(ServiceUpdateStartingEvent updateEvent);
    void ServiceUpdateComplete(ServiceUpdateCompleteEvent updateEvent);
}
