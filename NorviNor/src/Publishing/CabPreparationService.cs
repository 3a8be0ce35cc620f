/*
 * Turns a batch of pending WSUS packages into signed CAB files on disk and feeds each result into
 * a blocking queue read by a separate publisher. PrepareAsync runs one task per package, lets at
 * most the computed parallelism into PrepareSingleCabAsync, queues every returned PreparedCab
 * including failed ones, then calls CompleteAdding. Each package goes through download and
 * staging, SDP build, compression and signing, with signing further limited by an instance-wide
 * throttle. Trackers updated by a phase callback feed a timer that logs pipeline status. Cleanup
 * releases a CAB's temp folder after publishing.
 */
using System;
using System.Collections.Concurrent;
using System.Collections.Generic;
using System.Drawing;
using System.IO;
using System.Linq;
using System.Security.Authentication;
using System.Security.Cryptography.X509Certificates;
using System.Security.Principal;
using System.Text;
using System.Threading;
using System.Threading.Tasks;
using Microsoft.UpdateServices.Administration;
using AlroRex;
using AlroRex.Certificate;
using AlroRex.Net;
using AlroRex.Notifications;
using AlroRex.Repositories.Interfaces;
using AlroRex.Services.Interfaces;
using AlroRex.Settings;
using static PelbeFen.Enums;
using TorriLor;
using CylaTra;
using TordeNia;
using velveren.Logger;
using velveren.Logger.Extensions;

namespace NorviNor.Publishing
{
    /// <summary>
    /// Service for preparing CAB files completely independent of WSUS publishing.
    /// This service handles download, staging, CAB creation, and signing operations,
    /// producing PreparedCab objects that can be queued for publishing.
    /// Implements capped parallelism to bound thread pool usage while
    /// allowing overlap of CPU-bound CAB compression with network-bound downloads.
    /// </summary>
    public class CabPreparationService : ICabPreparationService
    {
        /// <summary>
        /// Required; read for the temp folder location, content repository, timestamp options and
        /// concurrency setting on every preparation and every parallelism lookup.
        /// </summary>
        private readonly ICoreSettingsService _coreSettingsService;
        /// <summary>
        /// Required; performs the actual signing in SignCabFileAsync and returns a numeric result
        /// that this class treats as success only when it is zero.
        /// </summary>
        private readonly IWsusCabPublisher _wsusCabPublisher;
        /// <summary>
        /// Required, but only handed on to SynchronizationHelper.CopyScriptFiles when a custom
        /// update needs script files staged.
        /// </summary>
        private readonly ICertificateValidationManager _certificateValidator;
        /// <summary>
        /// This and the next service are optional, may stay null, and are only handed to
        /// SynchronizationHelper.GetPayloadFile when resolving a package's payload.
        /// </summary>
        private readonly IVelverenCloudCatalogService _velverenCloudCatalogService;
        private readonly IVelverenStorageService _velverenStorageService;
        /// <summary>
        /// Null when no logger factory is given; every log call and perf timer below is guarded so
        /// the service runs silently in that case.
        /// </summary>
        private readonly VelverenLogger _logger;
        /// <summary>
        /// Shared by every PrepareAsync call on this instance, unlike the per-call preparation
        /// semaphore, so concurrent batches together still sign at most SigningParallelism CABs at
        /// a time.
        /// </summary>
        private readonly SemaphoreSlim _signingThrottle;

        /// <summary>
        /// Maximum concurrent <c>SignCabExForPublishingWithTimeStamp</c> calls.
        /// Limits the signing request rate independently of <see cref="GetMaxParallelism"/>.
        /// </summary>
        private const int SigningParallelism = 3;

        /// <summary>
        /// Initializes a new instance of the <see cref="CabPreparationService"/> class.
        /// </summary>
        /// <param name="coreSettingsService">Service for accessing core settings.</param>
        /// <param name="wsusCabPublisher">Service for signing CAB files.</param>
        /// <param name="certificateValidator">Service for certificate validation.</param>
        /// <param name="velverenCloudCatalogService">Service for resolving VELVERENCatalog repository items.</param>
        /// <param name="velverenStorageService">Service for resolving VELVERENStorage repository items.</param>
        /// <param name="loggerFactory">Logger factory (optional).</param>
        public CabPreparationService(
            ICoreSettingsService coreSettingsService,
            IWsusCabPublisher wsusCabPublisher,
            ICertificateValidationManager certificateValidator,
            IVelverenCloudCatalogService velverenCloudCatalogService = null,
            IVelverenStorageService velverenStorageService = null,
            AlroRex.Factories.ILoggerFactory loggerFactory = null)
        {
            // The first three dependencies are mandatory and fail fast at construction; the
            // catalog, storage and logger services are optional.
            _coreSettingsService = coreSettingsService ?? throw new ArgumentNullException(nameof(coreSettingsService));
            _wsusCabPublisher = wsusCabPublisher ?? throw new ArgumentNullException(nameof(wsusCabPublisher));
            _certificateValidator = certificateValidator ?? throw new ArgumentNullException(nameof(certificateValidator));
            _velverenCloudCatalogService = velverenCloudCatalogService;
            _velverenStorageService = velverenStorageService;
            _logger = loggerFactory?.CreateInstance(GetType().Name);
            // Initial count equals the maximum, so up to three signers enter at once; each
            // WaitAsync in PrepareSingleCabAsync is paired with a Release in a finally block.
            _signingThrottle = new SemaphoreSlim(SigningParallelism, SigningParallelism);
        }

        /// <summary>
        /// Gets the effective parallelism value based on registry configuration and defaults.
        /// Priority: 1. Registry WsusCabPreparationMaxParallelism, 2. Settings WsusPublishingConcurrency, 3. Dynamic default.
        /// </summary>
        /// <returns>The effective parallelism value to use.</returns>
        public int GetEffectiveParallelism()
        {
            // Reads registry and settings afresh on every call and logs the choice, so the value
            // can differ from the one a running PrepareAsync already took.
            return GetMaxParallelism(_logger);
        }

        /// <summary>
        /// Tracks per-CAB progress within the pipeline for periodic status logging.
        /// </summary>
        private class CabProgressTracker
        {
            /// <summary>
            /// One tracker exists per package while it is in flight; Phase and PhaseStartTime are
            /// rewritten by the phase callback on the worker task while the status timer reads them
            /// from another thread.
            /// </summary>
            public string Title { get; set; }
            /// <summary>
            /// Main file size in bytes, or zero when the package or SDP is missing; zero suppresses
            /// the size text in the debug status lines.
            /// </summary>
            public long Size { get; set; }
            public CabPreparationPhase Phase { get; set; }
            public DateTime PhaseStartTime { get; set; }
            /// <summary>
            /// Set once when the package passes the semaphore, so the listed running time includes
            /// waiting to sign but not time spent queued before entry.
            /// </summary>
            public DateTime OverallStartTime { get; set; }
        }

        /// <summary>
        /// Prepares multiple packages for WSUS publishing with capped parallelism.
        /// Uses a <see cref="SemaphoreSlim"/> to bound concurrent CAB preparation tasks,
        /// allowing CPU-bound compression to overlap with network-bound downloads.
        /// </summary>
        /// <param name="packages">List of packages to prepare.</param>
        /// <param name="outputQueue">Queue for passing prepared CABs to the publisher.</param>
        /// <param name="downloader">Downloader instance.</param>
        /// <param name="cancellationToken">Cancellation token.</param>
        /// <param name="getActivePublishes">Optional callback to retrieve active publish operations for pipeline status logging.</param>
        /// <returns>A task representing the asynchronous operation.</returns>
        public async Task PrepareAsync(
            List<PendingWsusPublish> packages,
            BlockingCollection<PreparedCab> outputQueue,
            IDownloader downloader,
            CancellationToken cancellationToken,
            Func<IEnumerable<Tuple<string, string, DateTime>>> getActivePublishes = null)
        {
            // Fixed for the whole batch; registry or setting changes made while it runs do not
            // alter this preparation.
            var maxParallelism = GetMaxParallelism(_logger);
            var totalCount = packages.Count;
            // Captured as a shared variable by the timer lambda and every worker task, so
            // Interlocked.Increment in a task is seen by status logging without any extra field.
            var completedCount = 0;
            // Keyed by package ID and holding only packages that have passed the semaphore and not
            // yet finished, which lets status logging tell running work from queued work. Two
            // packages with the same ID would share one entry.
            var inProgress = new ConcurrentDictionary<Guid, CabProgressTracker>();

            _logger?.LogInformation($"Starting CAB preparation for {totalCount} packages with parallelism={maxParallelism}");

            // Start periodic pipeline status logging timer
            var statusIntervalSeconds = GetStatusIntervalSeconds(_logger);
            // A registry interval of zero turns periodic logging off entirely; otherwise the first
            // tick fires one interval after start, not immediately.
            Timer statusTimer = statusIntervalSeconds > 0
                ? new Timer(_ => LogPipelineStatus(totalCount, completedCount, inProgress, getActivePublishes),
                    null, TimeSpan.FromSeconds(statusIntervalSeconds), TimeSpan.FromSeconds(statusIntervalSeconds))
                : null;

            try
            {
                // Local to this call, so each batch gets its own limit; with parallelism 3 and 10
                // packages, all ten tasks start but seven wait on this semaphore.
                var semaphore = new SemaphoreSlim(maxParallelism, maxParallelism);

                // Passing the token to Task.Run means a task not yet started when cancellation is
                // requested is cancelled without running its body.
                var tasks = packages.Select(item => Task.Run(async () =>
                {
                    // Throttle entry into the pipeline so we never exceed the allowed parallelism
                    await semaphore.WaitAsync(cancellationToken).ConfigureAwait(false);
                    // The tracker is registered only after the semaphore is acquired; a cancelled
                    // wait throws before this point, so that package never enters inProgress, is
                    // never counted as completed, and releases no slot it did not take.
                    var packageId = item.Package.Sdp.PackageId;
                    var tracker = new CabProgressTracker
                    {
                        Title = item.Package.Sdp.Title,
                        Size = item.Package?.Sdp?.GetMainFileSize() ?? 0,
                        Phase = CabPreparationPhase.Starting,
                        PhaseStartTime = DateTime.Now,
                        OverallStartTime = DateTime.Now,
                    };
                    inProgress[packageId] = tracker;
                    try
                    {
                        // PrepareSingleCabAsync catches its own failures and returns a PreparedCab
                        // carrying PreparationError, so failed packages reach the queue too and
                        // the consumer decides how to report them.
                        var prepared = await PrepareSingleCabAsync(
                            item.Package,
                            item.Flags,
                            item.RepublishedInfo,
                            downloader,
                            cancellationToken,
                            phase =>
                            {
                                // Runs on the worker task; the status timer picks up the new phase
                                // on its next tick.
                                tracker.Phase = phase;
                                tracker.PhaseStartTime = DateTime.Now;
                            }).ConfigureAwait(false);

                        try
                        {
                            // Blocks while a bounded queue is full and honours cancellation; an
                            // InvalidOperationException here means CompleteAdding has already been
                            // called, so the CAB is only logged and not handed on.
                            outputQueue.Add(prepared, cancellationToken);
                        }
                        catch (InvalidOperationException)
                        {
                            _logger?.LogWarning($"Cannot add CAB to queue - queue is complete: {item.Package.Sdp?.Title}");
                        }
                    }
                    finally
                    {
                        // Runs even when preparation or queuing throws, so the semaphore slot is
                        // freed and the package leaves the active set and counts as completed
                        // exactly once.
                        inProgress.TryRemove(packageId, out _);
                        Interlocked.Increment(ref completedCount);
                        semaphore.Release();
                    }
                }, cancellationToken));

                try
                {
                    // If several tasks fail, awaiting WhenAll rethrows only the first exception,
                    // which the catch blocks below log and rethrow.
                    await Task.WhenAll(tasks).ConfigureAwait(false);
                    _logger?.LogInformation($"CAB preparation completed for all {totalCount} packages");
                }
                catch (OperationCanceledException)
                {
                    _logger?.LogWarning("CAB preparation was cancelled");
                    throw;
                }
                catch (Exception ex)
                {
                    _logger?.LogException("Unhandled exception during CAB preparation batch", ex);
                    throw;
                }
                finally
                {
                    // Final status is logged whether the batch succeeded or failed, and
                    // CompleteAdding then tells the consumer that no more CABs will arrive,
                    // letting its enumeration of the queue end.
                    LogPipelineStatus(totalCount, completedCount, inProgress, getActivePublishes);
                    outputQueue.CompleteAdding();
                }
            }
            finally
            {
                // Disposing the timer stops future ticks; a tick already running may still finish
                // after this point.
                statusTimer?.Dispose();
            }
        }

        /// <summary>
        /// Logs current pipeline status including phase breakdown and per-CAB progress.
        /// </summary>
        private void LogPipelineStatus(int total, int completed, ConcurrentDictionary<Guid, CabProgressTracker> inProgress, Func<IEnumerable<Tuple<string, string, DateTime>>> getActivePublishes = null)
        {
            // Without a logger there is nothing to write, so the snapshot and the publisher
            // callback are skipped entirely.
            if (_logger == null) return;

            // Takes a snapshot so the counts and the listing below come from one set even while
            // tasks add and remove entries.
            var activeItems = inProgress.Values.ToList();

            // Retrieve active publish operations from the publisher service
            List<Tuple<string, string, DateTime>> activePublishes = null;
            try
            {
                // The callback comes from the publisher side; any failure in it is reduced to a
                // debug message so status logging does not break the pipeline.
                activePublishes = getActivePublishes?.Invoke()?.ToList();
            }
            catch (Exception ex)
            {
                _logger.LogDebug($"Could not retrieve active publishes for pipeline status: {ex.Message}");
            }

            // Starting is not counted in any phase bucket, so a package that has just entered
            // shows only in the in-progress total.
            var downloading = activeItems.Count(p => p.Phase == CabPreparationPhase.Downloading);
            var compressing = activeItems.Count(p => p.Phase == CabPreparationPhase.Compressing);
            var waitingToSign = activeItems.Count(p => p.Phase == CabPreparationPhase.WaitingToSign);
            var signing = activeItems.Count(p => p.Phase == CabPreparationPhase.Signing);
            // Publishing counts come from the callback, not from inProgress, because a CAB leaves
            // the tracker set once it has been queued.
            var publishing = activePublishes?.Count ?? 0;

            var phaseDetails = new List<string>();
            if (downloading > 0) phaseDetails.Add($"{downloading} downloading");
            if (compressing > 0) phaseDetails.Add($"{compressing} compressing");
            if (waitingToSign > 0) phaseDetails.Add($"{waitingToSign} waiting to sign");
            if (signing > 0) phaseDetails.Add($"{signing} signing");
            if (publishing > 0) phaseDetails.Add($"{publishing} publishing");

            // Packages still waiting at the semaphore or not yet started: with 10 total, 3
            // completed and 4 active, 3 are queued. Clamped at zero because the three values are
            // read at slightly different moments.
            var queued = Math.Max(0, total - completed - activeItems.Count);

            var sb = new StringBuilder();
            sb.Append($"CAB pipeline status: {completed}/{total} completed, {activeItems.Count} in progress, {queued} in queue");
            if (phaseDetails.Count > 0)
            {
                // The phase breakdown goes on a second line of the same log entry, and only when
                // at least one phase count is non-zero.
                sb.AppendLine();
                sb.Append("  Phases: " + string.Join(", ", phaseDetails));
            }

            _logger.LogInformation(sb.ToString());

            // Log per-CAB details if there are active items at debug level
            if (activeItems.Count > 0 || (activePublishes != null && activePublishes.Count > 0))
            {
                // Merges preparation items and publish operations into one list so the debug
                // output shows every in-flight CAB in a single ordering.
                var allActive = new List<(string title, string phase, string size, DateTime start)>();

                foreach (var p in activeItems)
                {
                    // Unknown sizes stay empty, which drops the size part of the debug line for
                    // that item.
                    var formattedSize = p.Size > 0 ? FileSystem.GetFormattedFileSize(p.Size) : string.Empty;
                    allActive.Add((p.Title, p.Phase.ToString(), formattedSize, p.OverallStartTime));
                }

                if (activePublishes != null)
                {
                    foreach (var pub in activePublishes)
                    {
                        // Publish tuples are read as title, preformatted size text and start time,
                        // and are labelled with the fixed phase name Publishing.
                        allActive.Add((pub.Item1, "Publishing", pub.Item2, pub.Item3));
                    }
                }

                // Largest elapsed time first, so the longest-running CAB heads the list.
                foreach (var item in allActive.OrderByDescending(p => DateTime.Now - p.start))
                {
                    // Truncated to whole seconds, so an item started 59.9 seconds ago shows as
                    // 59s.
                    var elapsed = (int)(DateTime.Now - item.start).TotalSeconds;
                    var sizeText = !string.IsNullOrEmpty(item.size) ? $", {item.size}" : string.Empty;
                    _logger.LogDebug($"  {item.title} [{item.phase}{sizeText}] (running for {elapsed}s)");
                }
            }
        }

        /// <summary>
        /// Gets the configured status interval from registry.
        /// </summary>
        private static int GetStatusIntervalSeconds(VelverenLogger logger = null)
        {
            // Used when the key or value is missing, is not an integer, is negative, or cannot be
            // read.
            const int DefaultValue = 60;
            const string RegistryPath = @"SOFTWARE\RallaTix Publishing Service";
            const string RegistryValueName = "WsusCabPipelineStatusIntervalSeconds";

            try
            {
                using (var baseKey = Microsoft.Win32.RegistryKey.OpenBaseKey(
                    Microsoft.Win32.RegistryHive.LocalMachine,
                    Microsoft.Win32.RegistryView.Default))
                {
                    using (var key = baseKey.OpenSubKey(RegistryPath, false))
                    {
                        // The pattern match accepts only a value read back as int, as a REG_DWORD
                        // is; a string value such as "30" fails it and falls through to the
                        // default. Zero is accepted and disables the timer in PrepareAsync.
                        if (key?.GetValue(RegistryValueName) is int intValue && intValue >= 0)
                        {
                            logger?.LogInformation($"Using custom {RegistryValueName}={intValue} from registry");
                            return intValue;
                        }
                    }
                }
            }
            catch (Exception ex)
            {
                // Registry access errors, such as missing permission, are logged at debug level
                // and do not stop preparation.
                logger?.LogDebug($"Could not read {RegistryValueName} from registry: {ex.Message}");
            }

            return DefaultValue;
        }

        /// <summary>
        /// Prepares a single package as a CAB file.
        /// This method downloads the binary, stages files, creates the CAB, and signs it.
        /// </summary>
        /// <param name="package">The package to prepare.</param>
        /// <param name="flags">Product flags (IsZipped, IsLenovo, etc.).</param>
        /// <param name="republishedInfo">Information about republished updates, if applicable.</param>
        /// <param name="downloader">The downloader instance.</param>
        /// <param name="cancellationToken">Cancellation token.</param>
        /// <param name="onPhaseChanged">Optional callback invoked when the pipeline phase changes (e.g., Downloading, Compressing, Signing).</param>
        /// <returns>A task representing the asynchronous operation with the prepared CAB details.</returns>
        public async Task<PreparedCab> PrepareSingleCabAsync(
            Package package,
            ProductFlags flags,
            RepublishedUpdate republishedInfo,
            IDownloader downloader,
            CancellationToken cancellationToken,
            Action<CabPreparationPhase> onPhaseChanged = null)
        {
            // Created before any work so that a failure at any later step still returns an object
            // carrying the package, flags and start time.
            var preparedCab = new PreparedCab
            {
                PackageId = package.Sdp.PackageId,
                Package = package,
                Flags = flags,
                RepublishedInfo = republishedInfo,
                PreparationStartTime = DateTime.Now
            };

            try
            {
                // A using over null is legal in C# and disposes nothing, which is how the perf
                // timer is skipped when there is no logger.
                using (_logger == null ? null : new VelverenPerfTimerLogger(
                    _logger,
                    $"Preparing CAB for {package.Sdp.Title}", 0, true, true, true))
                {
                    // Create temp folder
                    var settings = _coreSettingsService.GetCoreSettings();
                    // Owned by preparedCab from here on: success leaves it alive for the publisher
                    // and Cleanup, while the catch block disposes it.
                    var tempFolder = new DisposableFolder(settings.TemporaryFolderLocation);
                    preparedCab.DisposableFolder = tempFolder;
                    preparedCab.TempFolderPath = tempFolder.FullName;

                    // Layout: the package folder holds sdp.xml and the .cab, and its bin subfolder
                    // holds only the payload that gets compressed, so neither sdp.xml nor the CAB
                    // is packed into the CAB.
                    var packageFolder = Path.Combine(tempFolder.FullName, "PreparedCABs", package.Sdp.PackageId.ToString());
                    var binFolder = new DirectoryInfo(Path.Combine(packageFolder, "bin"));
                    binFolder.Create();
                    preparedCab.BinFolderPath = binFolder.FullName;

                    // Fix CVE format
                    Worker.FixCveFormat(ref package, _logger);

                    // Download and prepare binary files
                    onPhaseChanged?.Invoke(CabPreparationPhase.Downloading);
                    // Throws on a failed download or failed ZIP validation, which skips every
                    // later step and lands in the catch block below.
                    await PrepareBinaryFilesAsync(package, binFolder, settings, downloader, preparedCab, cancellationToken)
                        .ConfigureAwait(false);

                    // Build SDP and save to disk
                    var mainFileExtension = package.Sdp.GetMainFileExtension();
                    SoftwareDistributionPackage sdp;
                    // Same MSI/MSP test as in PrepareBinaryFilesAsync: a custom update gets a
                    // generated SDP from Worker.BuildCustomActionSdp, matching the script runner
                    // and scripts staged there; otherwise the package's own SDP is used unchanged.
                    if (package.MatchingSearchPattern.IsCustomUpdate(
                        mainFileExtension.EndsWith(".msi") || mainFileExtension.EndsWith(".msp")))
                    {
                        sdp = Worker.BuildCustomActionSdp(package, settings, _logger);
                    }
                    else
                    {
                        sdp = package.Sdp;
                    }

                    // Set return codes
                    if (sdp.GetInstallableItemType() == InstallableItemType.EXE)
                    {
                        // Only EXE installables get return codes; customer-defined codes replace
                        // the standard set whenever any exist.
                        if (package.MatchingSearchPattern.ReturnCodes.Any())
                        {
                            _logger?.LogDebug("Applying customer-defined return codes");
                            // ToDictionary throws on two entries with the same code, which ends
                            // this package's preparation with a recorded error.
                            sdp.SetCustomerReturnCodes(package.MatchingSearchPattern.ReturnCodes
                                .ToDictionary(item => item.Code.Value, item => item.Type));
                        }
                        else
                        {
                            sdp.SetStandardReturnCodes();
                        }
                    }

                    // Save SDP
                    var sdpFilePath = Path.Combine(packageFolder, "sdp.xml");
                    // Saved beside bin, not inside it, so it reaches the publisher through
                    // SdpFilePath but is not compressed into the CAB.
                    sdp.Save(sdpFilePath);
                    preparedCab.SdpFilePath = sdpFilePath;

                    // Copy additional files/folders
                    if (package.MatchingSearchPattern.AdditionalFiles.Count > 0)
                    {
                        // Extra files and folders are staged after the payload so they sit
                        // alongside it in bin and are included in the CAB.
                        SynchronizationHelper.CopyAdditionalFiles(
                            package.MatchingSearchPattern.AdditionalFiles,
                            binFolder.FullName,
                            settings.AdditionalContentRepository,
                            _logger);
                    }

                    if (package.MatchingSearchPattern.AdditionalFolders.Count > 0)
                    {
                        SynchronizationHelper.CopyAdditionalFolders(
                            package.MatchingSearchPattern.AdditionalFolders,
                            binFolder.FullName,
                            settings.AdditionalContentRepository,
                            _logger);
                    }

                    // Remove any files at package root that are assigned to other WSUS payload slots (e.g. a stray \-named file).
                    SynchronizationHelper.EnsurePackageRootHasNoReservedFiles(binFolder.FullName, _logger);

                    // Create CAB file
                    var cabFile = Path.Combine(packageFolder, $"{sdp.PackageId}.cab");
                    onPhaseChanged?.Invoke(CabPreparationPhase.Compressing);
                    // Compression runs on a pool thread so the calling task is not blocked; the
                    // token is only checked before it starts, so a running compression finishes
                    // even after cancellation.
                    await Task.Run(() =>
                    {
                        CreateCabFile(binFolder.FullName, cabFile);
                    }, cancellationToken).ConfigureAwait(false);

                    // Sign CAB file (throttled per signing operation; see SigningParallelism)
                    onPhaseChanged?.Invoke(CabPreparationPhase.WaitingToSign);
                    // Waiting here is reported as its own phase, so status logs show CABs held
                    // back by the three-slot signing limit separately from those being signed.
                    await _signingThrottle.WaitAsync(cancellationToken).ConfigureAwait(false);
                    try
                    {
                        onPhaseChanged?.Invoke(CabPreparationPhase.Signing);
                        await SignCabFileAsync(cabFile, settings).ConfigureAwait(false);
                    }
                    finally
                    {
                        // Released in finally so a failed or throwing signing call still frees its
                        // slot for the next CAB.
                        _signingThrottle.Release();
                    }
                    // Set only after signing returned success; on any earlier failure it is left
                    // unassigned.
                    preparedCab.SignedCabPath = cabFile;

                    preparedCab.PreparationEndTime = DateTime.Now;

                    _logger?.LogInformation(
                        $"CAB prepared successfully in {preparedCab.PreparationDuration.TotalSeconds:F2}s: {package.Sdp.Title}");
                }
            }
            catch (Exception ex)
            {
                // Any failure, including cancellation inside this method, is caught: the temp
                // folder is disposed at once and the error is stored instead of thrown, so the
                // caller gets a PreparedCab back rather than an exception.
                preparedCab.Dispose();
                preparedCab.PreparationError = ex;
                preparedCab.PreparationEndTime = DateTime.Now;

                _logger?.LogException($"Error preparing CAB for {package.Sdp.Title}", ex);
            }

            return preparedCab;
        }

        /// <summary>
        /// Cleans up a prepared CAB and its temporary files.
        /// Call this after the CAB has been published to WSUS.
        /// </summary>
        /// <param name="preparedCab">The prepared CAB to clean up.</param>
        public void Cleanup(PreparedCab preparedCab)
        {
            // A null argument is ignored, so callers may pass the result of a failed preparation
            // without checking it first.
            if (preparedCab == null)
                return;

            try
            {
                // Dispose the temp folder (this will delete the folder)
                preparedCab.Dispose();

                // Ensure the folder is deleted
                if (!string.IsNullOrEmpty(preparedCab.TempFolderPath) && Directory.Exists(preparedCab.TempFolderPath))
                {
                    // Second pass in case Dispose left the directory behind; the recursive delete
                    // removes the bin folder, sdp.xml and the signed CAB together.
                    Directory.Delete(preparedCab.TempFolderPath, true);
                }

                _logger?.LogDebug($"Cleaned up CAB working folder for package {preparedCab.PackageId}: {preparedCab.TempFolderPath}");
            }
            catch (Exception ex)
            {
                // Cleanup errors are only logged and do not propagate to the publish step that
                // called this.
                _logger?.LogError($"Error cleaning up CAB files for package {preparedCab.PackageId}: {ex.Message}");
            }
        }

        /// <summary>
        /// Downloads and prepares the binary files for a package.
        /// </summary>
        private async Task PrepareBinaryFilesAsync(
            Package package,
            DirectoryInfo binFolder,
            CoreSettings settings,
            IDownloader downloader,
            PreparedCab preparedCab,
            CancellationToken cancellationToken)
        {
            using (_logger == null ? null : new VelverenPerfTimerLogger(
                    _logger,
                    $"Downloading and staging binary for {package.Sdp.Title}", 0, true, true, true))
            {
                // Resolves the payload source, using the catalog and storage services when
                // present, and builds the download request with the bin folder given as the target
                // location.
                var fileToDownload = SynchronizationHelper.GetPayloadFile(
                    ref package,
                    binFolder.FullName,
                    _velverenCloudCatalogService,
                    _velverenStorageService,
                    cancellationToken);
                // Starts the download; the blocking wait is moved onto a pool thread below so the
                // async caller is not tied up while it runs.
                var downloadOperation = downloader.RetrieveFile(fileToDownload);
                string filePath = fileToDownload.DestinationFile.FullName;

                // Wait for download to complete
                await Task.Run(() =>
                {
                    downloadOperation.WaitForCompletion();
                }, cancellationToken).ConfigureAwait(false);

                // Download details are stored on preparedCab before the success check, so the
                // result, redirect and decompression information are kept even for a failed
                // download.
                preparedCab.DownloadResult = downloadOperation.Result;

                if (downloadOperation.Result.IsRedirected)
                {
                    preparedCab.RedirectedUrl = downloadOperation.Result.RedirectedURL;
                }

                if (downloadOperation.Result.WasDecompressed)
                {
                    // Records the first installable item's origin URI together with the
                    // decompression algorithm that was applied.
                    preparedCab.CompressedFileDetected = new Tuple<string, string>(
                        package.Sdp.InstallableItems[0].OriginalSourceFile.OriginUri.ToString(),
                        downloadOperation.Result.DecompressionAlgorithm.ToString());
                }

                if (!downloadOperation.Result.IsSuccessful)
                {
                    throw new InvalidOperationException($"Failed to download binary: {downloadOperation.Result.ErrorMessage}");
                }

                var isZip = package.Sdp.IsZippedContent();

                // Extract zip if needed
                if (isZip)
                {
                    // ZIP content is extracted into a subfolder of bin, then copied up into bin
                    // itself and the subfolder and archive deleted, so the CAB holds the extracted
                    // files at its root instead of the ZIP.
                    var extractedFolder = new DirectoryInfo(Path.Combine(binFolder.FullName, "Extracted Files"));
                    // Used only as a carrier for the validation error message; it is not sent
                    // anywhere in this method.
                    var notification = new Notification(TaskKind.UpdateFullPublicationWithOnlineContent, package, PublishingResult.Success);

                    if (!SynchronizationHelper.ValidateZip(extractedFolder, filePath, fileToDownload, ref notification, _logger))
                    {
                        throw new InvalidOperationException($"ZIP validation failed: {notification.ErrorMessage}");
                    }

                    // Move extracted files to main bin folder
                    extractedFolder.Refresh();
                    // Refresh above makes Exists reflect the extraction rather than the state
                    // cached earlier; if no folder was produced, the ZIP itself stays in bin and
                    // is compressed unchanged.
                    if (extractedFolder.Exists)
                    {
                        extractedFolder.CopyTo(binFolder, true);
                        extractedFolder.Delete(true);

                        // Delete the source ZIP file
                        if (File.Exists(filePath))
                        {
                            File.Delete(filePath);
                        }
                    }
                }

                // Copy transform files
                SynchronizationHelper.CopyTransformFiles(package, binFolder.FullName, settings.AdditionalContentRepository, _logger);

                // Handle custom action scripts
                var mainFileExtension = package.Sdp.GetMainFileExtension();
                // Same custom-update test as in PrepareSingleCabAsync, so the script runner, logo
                // and scripts are staged exactly when a custom-action SDP will be built.
                if (package.MatchingSearchPattern.IsCustomUpdate(
                    mainFileExtension.EndsWith(".msi") || mainFileExtension.EndsWith(".msp")))
                {
                    SynchronizationHelper.CopyScriptRunner(binFolder.FullName, "", _logger);

                    if (!string.IsNullOrWhiteSpace(settings.CompanyLogoImagePath))
                    {
                        SynchronizationHelper.CopyCompanyLogo(
                            binFolder.FullName,
                            settings.CompanyLogoImagePath,
                            settings.AdditionalContentRepository,
                            _logger);
                    }

                    // When no code signing certificate is found, an empty thumbprint is passed on
                    // instead.
                    var codeSignCert = CertManager.GetCodeSigningCertificateFromWsus();
                    SynchronizationHelper.CopyScriptFiles(
                        package.MatchingSearchPattern,
                        binFolder.FullName,
                        codeSignCert?.Thumbprint ?? string.Empty,
                        "WSUS",
                        settings.TimestampServerUrl,
                        settings.EnforceTimestamping,
                        settings.TemporaryFolderLocation,
                        settings.SignDetectionScripts,
                        downloader,
                        _certificateValidator,
                        settings.AdditionalContentRepository,
                        _logger);
                }
            }
        }

        /// <summary>
        /// Creates a CAB file from the bin folder contents.
        /// </summary>
        private void CreateCabFile(string binFolderPath, string cabFilePath)
        {
            var binFolder = new DirectoryInfo(binFolderPath);
            // Paths are made relative to bin so the CAB keeps the folder structure of the staged
            // files, including those copied from additional folders.
            var filesToCompress = binFolder.GetFiles("*", SearchOption.AllDirectories)
                .Select(f => FileSystem.GetRelativePath(binFolderPath, f.FullName))
                .ToList();

            // An empty bin folder is treated as a failure rather than producing an empty CAB.
            if (!filesToCompress.Any())
            {
                throw new InvalidOperationException($"No files found in {binFolderPath} to create CAB");
            }

            using (_logger == null ? null : new VelverenPerfTimerLogger(
                    _logger,
                    $"Compressing {filesToCompress.Count} file(s) into CAB: {Path.GetFileName(cabFilePath)}", 0, true, true, true))
            {
                FileSystem.CompressFiles(binFolderPath, filesToCompress, cabFilePath);
            }
        }

        /// <summary>
        /// Signs the CAB file using the WSUS CAB publisher.
        /// </summary>
        private async Task SignCabFileAsync(string cabFilePath, CoreSettings settings)
        {
            // A missing file fails with FileNotFoundException, which PrepareSingleCabAsync records
            // as the preparation error.
            if (!File.Exists(cabFilePath))
            {
                throw new FileNotFoundException($"CAB file not found: {cabFilePath}");
            }

            // Get timestamp server URL
            string timeStampServerUrl = !string.IsNullOrWhiteSpace(settings.TimestampServerUrl)
                ? settings.TimestampServerUrl
                : settings.TimestampServerUrlOrDefault;

            // When bypass is requested the URL is still passed to the signer, but the log line
            // shows the timestamp server as Disabled.
            bool bypassTimestamping = SynchronizationHelper.IsBypassTimestampingRequested(_logger);

            using (_logger == null ? null : new VelverenPerfTimerLogger(
                    _logger,
                    $"Signing CAB file: {Path.GetFileName(cabFilePath)} (Timestamp server: {(bypassTimestamping ? "Disabled" : timeStampServerUrl)})", 0, true, true, true))
            {
                // Sign the CAB using WSUS method (SignCabExForPublishingWithTimeStamp)
                var signResult = await _wsusCabPublisher.SignCabExForPublishingWithTimeStamp(
                    cabFilePath,
                    timeStampServerUrl,
                    bypassTimestamping,
                    settings.EnforceTimestamping).ConfigureAwait(false);

                // Any non-zero result, positive or negative, is treated as failure and carried in
                // the exception message.
                if (signResult != 0)
                {
                    throw new InvalidOperationException($"CAB signing failed with error code: {signResult}");
                }
            }
        }

        /// <summary>
        /// Gets the maximum parallelism value from registry configuration.
        /// Priority: 1. Registry WsusCabPreparationMaxParallelism, 2. Settings WsusPublishingConcurrency, 3. Dynamic default.
        /// Limits concurrency even on high-core systems.
        /// </summary>
        private int GetMaxParallelism(VelverenLogger logger = null)
        {
            // Example: 16 cores give a default of 6 and a ceiling of 15; 4 cores give 3 and 3; 1
            // core gives 1 and 1, because Math.Max keeps both at least one.
            var coreCount = Environment.ProcessorCount;
            var dynamicDefault = coreCount >= 7 ? 6 : Math.Max(1, coreCount - 1);
            var maxAllowed = Math.Max(1, coreCount - 1); // Ceiling: leave 1 core for OS/IPC

            // 1. Check registry first (highest priority, clamped to system limit)
            const string RegistryValueName = "WsusCabPreparationMaxParallelism";
            const string RegistryPath = @"SOFTWARE\RallaTix Publishing Service";
            try
            {
                using (var baseKey = Microsoft.Win32.RegistryKey.OpenBaseKey(
                    Microsoft.Win32.RegistryHive.LocalMachine,
                    Microsoft.Win32.RegistryView.Default))
                {
                    using (var key = baseKey.OpenSubKey(RegistryPath, false))
                    {
                        // Only a positive integer value wins; zero, negative or non-integer values
                        // fall through to settings. A request of 20 on an 8-core machine is
                        // clamped to 7.
                        if (key?.GetValue(RegistryValueName) is int intValue && intValue > 0)
                        {
                            var clamped = Math.Min(intValue, maxAllowed);
                            logger?.LogInformation($"Using custom {RegistryValueName}={clamped} from registry (requested {intValue}, max {maxAllowed})");
                            return clamped;
                        }
                    }
                }
            }
            catch (Exception ex)
            {
                logger?.LogDebug($"Could not read {RegistryValueName} from registry: {ex.Message}");
            }

            // 2. Check settings (clamped to system limit)
            var settings = _coreSettingsService.GetCoreSettings();
            // The null-conditional comparison is false when settings is null, so a missing
            // settings object falls through to the CPU default; a positive setting is clamped to
            // the same ceiling as the registry value.
            if (settings?.WsusPublishingConcurrency > 0)
            {
                var clamped = Math.Min(settings.WsusPublishingConcurrency, maxAllowed);
                logger?.LogInformation($"Using WsusPublishingConcurrency={clamped} from settings (max {maxAllowed})");
                return clamped;
            }

            // 3. Default based on CPU count
            return dynamicDefault;
        }
    }
}
