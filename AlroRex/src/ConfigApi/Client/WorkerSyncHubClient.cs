/*
 * Broadcasts sync and cloud-state notifications to every client connected to WorkerSyncHub. Each
 * method wraps one IWorkerSyncHubClient call in the base class's NotifyAllClients. Some methods
 * forward a caller-supplied DTO unchanged, while others build a fresh event object from simple
 * arguments or from none. The client method names used here are the same strings
 * WorkerSyncSignalRClient registers in OnConnected, for example SyncComplete and SyncError.
 */
using AlroRex.ConfigApi.DTOs;
using AlroRex.ConfigApi.Server;
using AlroRex.Events;
using AlroRex.ConfigApi.Client.Interfaces;

namespace AlroRex.ConfigApi.Client
{
    public class WorkerSyncHubClient : BaseHubClient<WorkerSyncHub, IWorkerSyncHubClient>
    {
        public void NotifySyncEvent(SyncEvent syncEvent)
        {
            NotifyAllClients(client => client.SyncEvent(syncEvent));
        }

        public void NotifySyncReset()
        {
            // SyncReset carries no data; the receiving client discards the instance and publishes
            // its own new SyncReset.
            NotifyAllClients(client => client.SyncReset(new SyncReset()));
        }

        public void NotifySyncProgress(SyncProgressChanged progress)
        {
            NotifyAllClients(client => client.SyncProgress(progress));
        }

        /// <summary>
        /// lastSyncDateIso defaults to null, so a caller without a date still sends a
        /// SyncCompleted, with a null LastSyncDateIso.
        /// </summary>
        public void NotifySyncComplete(string? lastSyncDateIso = null)
        {
            NotifyAllClients(client => client.SyncComplete(new SyncCompleted { LastSyncDateIso = lastSyncDateIso }));
        }

        // Sent separately from SyncComplete so the cached schedule is refreshed after the
        // "Complete" event.
        public virtual void NotifyScheduleRecalculated(string? nextSyncDateIso)
        {
            NotifyAllClients(client => client.SyncScheduleRecalculated(new SyncScheduleRecalculated { NextSyncDateIso = nextSyncDateIso }));
        }

        public void NotifySyncError(string errorMessage)
        {
            // The message is wrapped in a SyncErrored; on the receiving side, that arms a
            // 60-second fallback reset.
            NotifyAllClients(client => client.SyncError(new SyncErrored(errorMessage)));
        }

        public void NotifyCloudConnectionCleared()
        {
            // The message carries no payload; the receiver registers it with the non-generic On
            // overload.
            NotifyAllClients(client => client.CloudConnectionCleared());
        }

        public void NotifyCloudConnectionUpdated(CloudConfigDto cloudConfig)
        {
            NotifyAllClients(client => client.CloudConnectionUpdated(cloudConfig));
        }
        
        public void NotifyFlagsUpdated(FlagsUpdated flagsUpdated)
        {
            NotifyAllClients(client => client.FlagsUpdated(flagsUpdated));
        }

        public void NotifyPublisherStatisticsRefreshed()
        {
            NotifyAllClients(client => client.PublisherStatisticsRefreshed(new PublisherStatisticsRefreshed()));
        }

        public void NotifyExpiredProductsMarked(ExpiredProductsMarkedEvent expiredProductsMarked)
        {
            NotifyAllClients(client => client.ExpiredProductsMarked(expiredProductsMarked));
        }

        public void NotifyCustomAppContentMissing(CustomAppContentMissingEvent customAppContentMissing)
        {
            NotifyAllClients(client => client.CustomAppContentMissing(customAppContentMissing));
        }

        public void NotifyProductsAutoEnrolled(ProductsAutoEnrolledEvent productsAutoEnrolled)
        {
            NotifyAllClients(client => client.ProductsAutoEnrolled(productsAutoEnrolled));
        }

        // Live delivery of the central operation-lock DTO to all connected clients.
        public virtual void NotifyOperationLockChanged(OperationLockStateDto operationLockState)
        {
            NotifyAllClients(client => client.OperationLockChanged(operationLockState));
        }
    }
}
