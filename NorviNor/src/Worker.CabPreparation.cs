/*
 * Drains prepared CAB packages from a shared queue and publishes each one to WSUS, turning every
 * outcome into a notification. PrepareCabsAsync feeds the queue through the preparation service,
 * and StartCabConsumers runs several copies of the consume loop in parallel against it. The
 * consumers share a publish counter, the activePublishes map and one lock that serializes updates
 * to shared domain and republish state. Each dequeued item ends with exactly one of three results:
 * paused, failed or published. The preparation service's Cleanup runs on every one of those
 * outcomes.
 */
using System;
using System.Collections.Concurrent;
using System.Collections.Generic;
using System.Linq;
using System.Threading;
using System.Threading.Tasks;
using Microsoft.Extensions.Hosting;
using Microsoft.UpdateServices.Administration;
using AlroRex.Net;
using AlroRex.Notifications;
using TorriLor;
using CylaTra;
using TordeNia.Internet;
using NorviNor.Publishing;
using Enums = PelbeFen.Enums;
using velveren.Logger.Extensions;

namespace NorviNor
{
    public partial class Worker : BackgroundService
    {
        #region Methods

        /// <summary>
        /// Producer side of the pipeline: hands the pending packages to the preparation service,
        /// which fills cabQueue while the consumers drain it.
        /// </summary>
        private async Task PrepareCabsAsync(
            List<PendingWsusPublish> pendingPackages,
            BlockingCollection<PreparedCab> cabQueue,
            IDownloader syncDownloader,
            ConcurrentDictionary<Guid, Tuple<string, string, DateTime>> activePublishes)
        {
            // The lambda reads activePublishes.Values at call time, so the service sees the
            // packages currently being published rather than a snapshot taken here.
            await _cabPreparationService.PrepareAsync(
                    pendingPackages,
                    cabQueue,
                    syncDownloader,
                    CancellationMgr.CancellationToken,
                    () => activePublishes.Values)
                .ConfigureAwait(false);
        }

        private Task[] StartCabConsumers(int consumerCount, Action consumeCabs)
        {
            // Starts consumerCount tasks that all run the same loop on the same queue; a count of
            // zero returns an empty array. Passing the token to Task.Run means a task that has not
            // started yet is cancelled instead of run.
            return Enumerable.Range(0, consumerCount)
                .Select(_ => Task.Run(consumeCabs, CancellationMgr.CancellationToken))
                .ToArray();
        }

        /// <summary>
        /// Runs on each consumer task. completedPublishCount is shared by reference between
        /// consumers, and consumerLock is one object shared by all of them.
        /// </summary>
        private void ConsumePreparedCabs(
            BlockingCollection<PreparedCab> cabQueue,
            WsusSyncProgressReporter progressReporter,
            ConcurrentDictionary<Guid, Tuple<string, string, DateTime>> activePublishes,
            Notificator notifier,
            int totalCount,
            ref int completedPublishCount,
            object consumerLock)
        {
            // Blocks until an item arrives, and ends when the queue is marked complete and empty.
            // Cancellation while waiting surfaces as OperationCanceledException from the
            // enumerator.
            foreach (var preparedCab in cabQueue.GetConsumingEnumerable(CancellationMgr.CancellationToken))
            {
                // Covers an item taken just as cancellation fires: the loop returns without
                // publishing it.
                if (CancellationMgr.IsCancellationRequested)
                    return;

                progressReporter.ReportCompleted(preparedCab.Package.Sdp.GetCleanTitle());

                // Interlocked gives each consumer a distinct number. With three consumers and
                // totalCount 10, the numbers 1 to 10 are each logged once. Paused and failed items
                // count too, because the increment comes before the outcome is known.
                var publishNumber = Interlocked.Increment(ref completedPublishCount);
                _logger?.LogInformation($"Publishing update {publishNumber}/{totalCount} to WSUS: {preparedCab.Package.Sdp.Title}");

                // Serializes the domain-list and compressed-file bookkeeping so that parallel
                // consumers never run these updates at the same time.
                lock (consumerLock)
                {
                    if (preparedCab.RedirectedUrl != null)
                    {
                        WebDomainList.AddUniqueItem(new WebDownload(
                            preparedCab.Package.MatchingSearchPattern.Vendor,
                            preparedCab.Package.MatchingSearchPattern.Product,
                            new Uri(preparedCab.RedirectedUrl),
                            WebDownload.DownloadTarget.Binary));
                    }

                    if (preparedCab.CompressedFileDetected != null)
                    {
                        RecordCompressedFile(preparedCab.CompressedFileDetected.Item1, preparedCab.CompressedFileDetected.Item2);
                    }
                }

                // Starts as Failed with cause Other, and only the success path below switches it to
                // Success. A paused product is reported as paused; any other path that exits early
                // reports a failure.
                var notification = new Notification(
                    Enums.TaskKind.UpdateFullPublicationWithOnlineContent,
                    preparedCab.Package,
                    Enums.PublishingResult.Failed,
                    Enums.Causes.Other,
                    string.Empty);

                // Content source, size and error text are copied from the download whenever there
                // is one, so even paused or failed notifications carry them.
                if (preparedCab.DownloadResult != null)
                {
                    notification.ChangeContentSource(
                        preparedCab.DownloadResult.ContentSource == DownloadResult.FileOrigin.Online
                            ? Enums.ContentSource.Online
                            : Enums.ContentSource.Local);
                    notification.Size = preparedCab.DownloadResult.Size;
                    notification.ErrorMessage = preparedCab.DownloadResult.ErrorMessage;
                }

                try
                {
                    // Paused products get their own notification and skip publishing. The continue
                    // still passes through the finally, so Cleanup runs.
                    if (preparedCab.Flags?.IsPaused == true)
                    {
                        SynchronizationHelper.NotifyPausedProduct(preparedCab.Package, preparedCab.Flags.PauseFlag, notifier, Enums.TaskKind.UpdatePaused, _logger);
                        continue;
                    }

                    if (!preparedCab.IsSuccessful)
                    {
                        // A failed download takes priority over a generic preparation error. Its
                        // HTTP status is recorded against the origin URI of the first installable
                        // item only.
                        if (preparedCab.DownloadResult != null && !preparedCab.DownloadResult.IsSuccessful)
                        {
                            WebDomainList.UpdateHttpStatus(
                                preparedCab.Package.Sdp.InstallableItems[0].OriginalSourceFile.OriginUri,
                                preparedCab.DownloadResult.HttpStatusCode);

                            notification.Status = Enums.PublishingResult.Failed;
                            notification.Cause = MapDownloadFailureCause(preparedCab.DownloadResult.Cause);
                            notification.ErrorMessage = preparedCab.DownloadResult.ErrorMessage;

                            _logger?.LogError($"Download failed for {preparedCab.Package.Sdp.Title}: {preparedCab.DownloadResult.ErrorMessage}");

                            LastWsusErrorMessage = preparedCab.DownloadResult.ErrorMessage;
                            notifier.AddNotification(notification);
                            continue;
                        }

                        // Falls back to a fixed message when the service gave no exception.
                        var errorMessage = preparedCab.PreparationError?.Message ?? "CAB preparation failed";

                        _logger?.LogError($"CAB preparation failed for {preparedCab.Package.Sdp.Title}: {errorMessage}");

                        LastWsusErrorMessage = errorMessage;
                        notification.Status = Enums.PublishingResult.Failed;
                        notification.Cause = Enums.Causes.PackageFileCreationFailed;
                        notification.ErrorMessage = errorMessage;
                        notifier.AddNotification(notification);
                        continue;
                    }

                    // Results in an empty string when the size is zero, negative or unavailable: a
                    // null from ?. compares false with > 0.
                    var fileSize = preparedCab.Package?.Sdp?.GetMainFileSize() > 0
                        ? FileSystem.GetFormattedFileSize(preparedCab.Package.Sdp.GetMainFileSize())
                        : string.Empty;

                    // Registers the package as in flight while it publishes. The indexer
                    // overwrites any existing entry for the same id.
                    activePublishes[preparedCab.PackageId] = Tuple.Create(
                        preparedCab.Package.Sdp.GetCleanTitle(),
                        fileSize,
                        DateTime.Now);

                    // The finally removes the in-flight entry even when publishing throws; the
                    // exception then reaches the outer catch.
                    try
                    {
                        // GetAwaiter().GetResult() blocks this consumer thread and rethrows the
                        // original exception rather than an AggregateException.
                        Publisher.PublishSignedPackage(
                            preparedCab.SdpFilePath,
                            preparedCab.SignedCabPath,
                            preparedCab.PackageId.ToString()).GetAwaiter().GetResult();
                    }
                    finally
                    {
                        activePublishes.TryRemove(preparedCab.PackageId, out _);
                    }

                    preparedCab.Package.SuccessfullyPublished = true;
                    TryTrackWsusConfigurationIdentity(preparedCab.Package, preparedCab.PackageId);

                    // Republish tracking and console display are shared across consumers, so they
                    // use the same lock as above.
                    lock (consumerLock)
                    {
                        if (preparedCab.RepublishedInfo != null)
                        {
                            _republishedUpdatesMgr.RepublishedUpdates.Add(preparedCab.RepublishedInfo);
                        }

                        if (Settings.ShowUpdates)
                        {
                            // ShowInWsusConsole takes the id by ref, so it has to be held in a
                            // local variable.
                            var revisionId = new UpdateRevisionId(preparedCab.PackageId);
                            ShowInWsusConsole(ref revisionId);
                        }
                    }

                    // The only place the notification becomes a success; every earlier exit leaves
                    // it Failed or reports it as paused.
                    notification.Cause = Enums.Causes.Success;
                    notification.Status = Enums.PublishingResult.Success;
                    notification.ErrorMessage = string.Empty;
                    notifier.AddNotification(notification);

                    _logger?.LogInformation(My.Resources.Resources.Info_publishPackage_Published + preparedCab.Package.Sdp.Title);
                }
                catch (Exception ex)
                {
                    // Lets the handler rewrite the notification, or replace it through ref, before
                    // it is sent, so an exception still yields exactly one notification.
                    HandlePublishBinaryException(ex, ref notification);
                    notifier.AddNotification(notification);
                }
                finally
                {
                    // Runs for every dequeued item that reaches the try, including the paused,
                    // failed and exception paths.
                    _cabPreparationService.Cleanup(preparedCab);
                }
            }
        }

        #endregion
    }
}
