/*
 * Receives notifications from the sync worker: sync progress, completion, errors, events and
 * resets, flag updates, cloud connection changes, and product, schedule and lock changes. Every
 * method returns void and takes at most one payload, so a handler cannot send data back.
 */
using AlroRex.Events;

namespace AlroRex.ConfigApi.Client.Interfaces;

using AlroRex.ConfigApi.DTOs;

public interface IWorkerSyncHubClient
{
    void SyncComplete(SyncCompleted syncCompleted);
    void SyncProgress(SyncProgressChanged syncProgressChanged);
    void SyncError(SyncErrored syncErrored);
    void SyncEvent(SyncEvent syncEvent);
    void SyncReset(SyncReset syncReset);
    void FlagsUpdated(FlagsUpdated flagsUpdated);
    void CloudConnectionCleared();
    void CloudConnectionUpdated(CloudConfigDto cloudConfig);
    void PublisherStatisticsRefreshed(PublisherStatisticsRefreshed publisherStatisticsRefreshed);
    void ExpiredProductsMarked(ExpiredProductsMarkedEvent expiredProductsMarked);
    void CustomAppContentMissing(CustomAppContentMissingEvent customAppContentMissing);
    void ProductsAutoEnrolled(ProductsAutoEnrolledEvent productsAutoEnrolled);
    void SyncScheduleRecalculated(SyncScheduleRecalculated syncScheduleRecalculated);
    void OperationLockChanged(OperationLockStateDto operationLockState);
}
