/*
 * Declares the contracts and enums for publishing packages to WSUS, ConfigMgr and Intune, with no
 * implementations. A dispatcher picks the enabled targets for a gate, hands back one publisher per
 * target and orders packages for that target. A publisher turns packages into an ordered list of
 * work items that a queue can hold and hand out by priority. Cab preparation runs separately and
 * feeds prepared cabs into a blocking collection that a consumer can take from while preparation
 * continues.
 */
using System;
using System.Collections.Concurrent;
using System.Collections.Generic;
using System.Threading;
using System.Threading.Tasks;
using TordeNia;

namespace NorviNor
{
    #region Interfaces

    internal interface IWsusFullContentPublishOperations
    {
        bool IsAlreadyPublished(string sdpFile);
        void PublishWithTimestamp(string sdpFile, string folder, string timestampServerUrl);
        void PublishWithoutTimestamp(string sdpFile, string folder, bool isRetryAfterFailure);
        /// <summary>
        /// The nullable result gives callers three outcomes, so null must be handled apart from
        /// false.
        /// </summary>
        bool? PublishedContentHasTimestamp(string sdpFile);
        void ExpirePublishedUpdate(string sdpFile);
    }

    #endregion

    #region Enums

    public enum MetadataPublishedUpdateAction
    {
        /// <summary>
        /// Zero makes None the default value of an uninitialised field of this enum.
        /// </summary>
        None = 0,
        PublishFullContent = 1,
        RepublishMetadata = 2,
        ReviseMetadata = 3,
    }

    #endregion
}

namespace NorviNor.Publishing
{
    #region PublishingQueue Types

    public interface ICabPreparationService
    {
        /// <summary>
        /// Prepared cabs are written into the caller's outputQueue rather than returned, so the
        /// caller owns that collection and reads from it. The getActivePublishes callback may be
        /// omitted and is then null.
        /// </summary>
        Task PrepareAsync(List<PendingWsusPublish> packages, BlockingCollection<PreparedCab> outputQueue, AlroRex.Net.IDownloader downloader, CancellationToken cancellationToken, Func<IEnumerable<Tuple<string, string, DateTime>>> getActivePublishes = null);

        /// <summary>
        /// The optional onPhaseChanged callback takes CabPreparationPhase values.
        /// </summary>
        Task<PreparedCab> PrepareSingleCabAsync(Package package, ProductFlags flags, RepublishedUpdate republishedInfo, AlroRex.Net.IDownloader downloader, CancellationToken cancellationToken, Action<CabPreparationPhase> onPhaseChanged = null);

        int GetEffectiveParallelism();

        void Cleanup(PreparedCab preparedCab);
    }

    public interface IPublishingDispatcher
    {
        IPublisher GetPublisher(PublishingTarget target);
        IReadOnlyList<PublishingTarget> GetEnabledTargets(PublishGate gate);
        List<Package> OrderForPublishing(PublishingTarget target, IEnumerable<Package> packages);
    }

    public interface IPublishingQueue
    {
        void Enqueue(PublishWorkItem item);
        void EnqueueRange(IEnumerable<PublishWorkItem> items);
        bool TryDequeue(out PublishWorkItem item);
        PublishWorkItem Peek();
        int Count { get; }
        IReadOnlyList<PublishWorkItem> DrainInPriorityOrder();
    }

    public interface IPublishPriorityStrategy
    {
        PublishPriority Evaluate(Package package);
    }

    #endregion

    #region Interfaces

    public interface IPublisher
    {
        PublishingTarget Target { get; }
        bool IsEnabled(PublishGate gate);
        IReadOnlyList<PublishWorkItem> BuildOrderedPlan(IEnumerable<Package> packages);
    }

    #endregion

    #region Enums

    /// <summary>
    /// The members are listed in the order a cab moves through preparation.
    /// </summary>
    public enum CabPreparationPhase
    {
        Starting,
        Downloading,
        Compressing,
        WaitingToSign,
        Signing,
        Publishing,
    }

    /// <summary>
    /// All publishing destinations the application supports.
    /// </summary>
    public enum PublishingTarget
    {
        Wsus,
        ConfigMgr,
        Intune,
        /// <summary>No single target: the packages of a run that spans the targets.</summary>
        None
    }

    public enum SyncEnqueueResult
    {
        Queued,
        Duplicate,
        SkippedOverlap
    }

    public enum UpdateSeverity
    {
        /// <summary>
        /// The explicit ascending values let numeric comparisons rank severity, with Critical
        /// highest and Unspecified lowest.
        /// </summary>
        Unspecified = 0,
        Low = 1,
        Moderate = 2,
        Important = 3,
        Critical = 4
    }

    #endregion
}
