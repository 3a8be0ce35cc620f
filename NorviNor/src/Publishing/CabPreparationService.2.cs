/*
 * Turns a list of pending update packages into signed CAB files for WSUS and hands each result to
 * a consumer through a blocking queue. PrepareAsync runs one task per package, and a semaphore
 * sized by GetMaxParallelism limits how many run at once. Each task calls PrepareSingleCabAsync,
 * which stages the payload through PrepareBinaryFilesAsync, writes sdp.xml, compresses the bin
 * folder with CreateCabFile and signs the CAB with SignCabFileAsync. Signing is further limited by
 * a second semaphore that the whole instance shares. Failures are recorded on the returned
 * PreparedCab instead of thrown, and a timer logs progress from a dictionary of per-package
 * trackers.
 */
using Microsoft.UpdateServices.Administration;
using Microsoft.Win32;
using AlroRex;
using AlroRex.Certificate;
using AlroRex.Factories;
using AlroRex.Net;
using AlroRex.Notifications;
using AlroRex.Repositories.Interfaces;
using AlroRex.Services.Interfaces;
using AlroRex.Settings;
using PelbeFen;
using static PelbeFen.Enums;
using TorriLor;
using CylaTra;
using TordeNia;
using velveren.Logger;
using velveren.Logger.Extensions;
using System;
using System.Collections.Concurrent;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Security.Cryptography.X509Certificates;
using System.Text;
using System.Threading;
using System.Threading.Tasks;

namespace NorviNor.Publishing
{
    /// <summary>
    /// Implementation of <see cref="ICabPreparationService"/>. Handles the download-from-CDN,
    /// build-sdp, and compress phases of the WSUS publishing pipeline.
    /// </summary>
    public class CabPreparationService : ICabPreparationService
    {
        private readonly ICoreSettingsService _coreSettingsService;
        private readonly IWsusCabPublisher _wsusCabPublisher;
        private readonly ICertificateValidationManager _certificateValidator;
        private readonly IVelverenCloudCatalogService _velverenCloudCatalogService;
        private readonly IVelverenStorageService _velverenStorageService;
        private readonly VelverenLogger _logger;

        /// <summary>
        /// Instance-wide gate on concurrent signing, separate from the per-batch preparation
        /// semaphore: it holds SigningParallelism slots across every PrepareAsync call made on this
        /// instance, so with 6 preparation workers at most 3 sign at once and the rest wait in the
        /// WaitingToSign phase.
        /// </summary>
        private readonly SemaphoreSlim _signingThrottle;
        private const int SigningParallelism = 3;

        public CabPreparationService(
            ICoreSettingsService coreSettingsService,
            IWsusCabPublisher wsusCabPublisher,
            ICertificateValidationManager certificateValidator,
            IVelverenCloudCatalogService velverenCloudCatalogService = null,
            IVelverenStorageService velverenStorageService = null,
            ILoggerFactory loggerFactory = null)
        {
            // The three required collaborators are checked here; the catalog service, storage
            // service and logger factory may be null, and every direct log call in this class
            // tolerates a null logger.
            _coreSettingsService = coreSettingsService ?? throw new ArgumentNullException(nameof(coreSettingsService));
            _wsusCabPublisher = wsusCabPublisher ?? throw new ArgumentNullException(nameof(wsusCabPublisher));
            _certificateValidator = certificateValidator ?? throw new ArgumentNullException(nameof(certificateValidator));
            _velverenCloudCatalogService = velverenCloudCatalogService;
            _velverenStorageService = velverenStorageService;
            // The logger is named after the runtime type, so a derived class logs under its own
            // name.
            _logger = loggerFactory?.CreateInstance(GetType().Name);

            _signingThrottle = new SemaphoreSlim(SigningParallelism, SigningParallelism);
        }

        /// <summary>
        /// Gets the effective parallelism that will be used for CAB preparation.
        /// Reads from registry override or settings, falling back to a processor-based default.
        /// </summary>
        public int GetEffectiveParallelism()
        {
            // Re-reads the registry and settings on each call, so the value can differ from the
            // one a PrepareAsync already running is using.
            return GetMaxParallelism(_logger);
        }

        /// <inheritdoc />
        public async Task PrepareAsync(
            List<PendingWsusPublish> packages,
            BlockingCollection<PreparedCab> outputQueue,
            IDownloader downloader,
            CancellationToken cancellationToken,
            Func<IEnumerable<Tuple<string, string, DateTime>>> getActivePublishes = null)
        {
            // Read once per batch: registry or settings changes made during the run do not resize
            // the semaphore created below.
            int maxParallelism = GetMaxParallelism(_logger);
            int totalCount = packages.Count;
            int completedCount = 0;
            // Keyed by PackageId; a second package with the same id replaces the first tracker,
            // and whichever of them finishes first removes the entry, so the status log shows only
            // one of them.
            var inProgress = new ConcurrentDictionary<Guid, CabProgressTracker>();

            _logger?.LogInformation($"Starting CAB preparation for {totalCount} packages with parallelism={maxParallelism}");

            // Start periodic status timer
            int intervalSeconds = GetStatusIntervalSeconds(_logger);
            // An interval of 0 from the registry creates no timer, so only the final status line
            // is logged; the callback captures completedCount as a variable, so each tick reads
            // its current value rather than the value at creation.
            Timer statusTimer = intervalSeconds > 0 ? new Timer(_ =>
                LogPipelineStatus(totalCount, completedCount, inProgress, getActivePublishes), null, TimeSpan.FromSeconds(intervalSeconds), TimeSpan.FromSeconds(intervalSeconds)) : null;

            try
            {
                // Local to this batch, unlike _signingThrottle; every package task is started at
                // once with Task.Run, and each one waits here, so no more than maxParallelism run
                // PrepareSingleCabAsync together.
                var semaphore = new SemaphoreSlim(maxParallelism, maxParallelism);
                var tasks = packages.Select(item => Task.Run(async () =>
                {
                    // Acquired before the try, so a wait cancelled here throws without releasing a
                    // slot it never took; the tracker is only created once a slot is held, so
                    // waiting tasks count as "in queue", not "in progress".
                    await semaphore.WaitAsync(cancellationToken).ConfigureAwait(false);
                    var packageId = item.Package.Sdp.PackageId;
                    var tracker = new CabProgressTracker
                    {
                        Title = item.Package.Sdp.Title,
                        Size = item.Package?.Sdp?.GetMainFileSize() ?? 0,
                        Phase = CabPreparationPhase.Starting,
                        PhaseStartTime = DateTime.Now,
                        OverallStartTime = DateTime.Now
                    };
                    inProgress[packageId] = tracker;

                    try
                    {
                        // PrepareSingleCabAsync records its own failures on the PreparedCab
                        // instead of throwing, so failed packages still reach the queue and the
                        // consumer must check PreparationError.
                        var preparedCab = await PrepareSingleCabAsync(
                            item.Package,
                            item.Flags,
                            item.RepublishedInfo,
                            downloader,
                            cancellationToken,
                            phase => {
                                // Runs on the worker thread while the timer thread may read the
                                // tracker; the callback only assigns the phase and its start time.
                                tracker.Phase = phase;
                                tracker.PhaseStartTime = DateTime.Now;
                            }).ConfigureAwait(false);

                        // Add the prepared CAB to the output queue for the synchronization thread
                        try
                        {
                            // If the token is already cancelled, Add throws
                            // OperationCanceledException, which the catch below does not handle,
                            // so it faults this task and surfaces through Task.WhenAll.
                            outputQueue.Add(preparedCab, cancellationToken);
                        }
                        catch (InvalidOperationException)
                        {
                            // Queue was completed (e.g., due to cancellation)
                            _logger?.LogWarning($"Cannot add CAB to queue - queue is complete: {item.Package.Sdp?.Title}");
                        }
                    }
                    finally
                    {
                        // Cleanup runs in this order whether or not preparation or enqueueing
                        // threw: the tracker is removed, then the completed count is raised
                        // atomically, then the slot is freed for the next waiting package.
                        inProgress.TryRemove(packageId, out _);
                        Interlocked.Increment(ref completedCount);
                        semaphore.Release();
                    }
                }, cancellationToken)).ToArray();

                // Task.WhenAll rethrows the first failure, so one cancelled or faulted package
                // task ends the whole batch after every task has finished.
                await Task.WhenAll(tasks).ConfigureAwait(false);
                _logger?.LogInformation($"CAB preparation completed for all {totalCount} packages");
            }
            catch (OperationCanceledException)
            {
                _logger?.LogWarning($"CAB preparation was cancelled");
                // Rethrown after logging so the caller still sees cancellation; the finally block
                // below still completes the queue.
                throw;
            }
            catch (Exception ex)
            {
                _logger?.LogException("Unhandled exception during CAB preparation batch", ex);
                throw;
            }
            finally
            {
                // Log final status (should show 0 in progress, N completed)
                LogPipelineStatus(totalCount, completedCount, inProgress, getActivePublishes);

                // Signal the synchronization thread that no more items will be added.
                // This allows it to drain remaining items and exit gracefully.
                outputQueue.CompleteAdding();
                // Disposed after the final status line, so the last report is the one logged from
                // this finally block.
                statusTimer?.Dispose();
            }
        }

        /// <inheritdoc />
        public async Task<PreparedCab> PrepareSingleCabAsync(
            Package package,
            ProductFlags flags,
            RepublishedUpdate republishedInfo,
            IDownloader downloader,
            CancellationToken cancellationToken,
            Action<CabPreparationPhase> onPhaseChanged = null)
        {
            // Created before the try so that a failure at any step still returns an object
            // carrying the package identity, the timing and the error.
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
                // The perf timer is created only when a logger exists; using accepts a null
                // resource and disposes nothing in that case.
                using (_logger != null ? new VelverenPerfTimerLogger(_logger, $"Preparing CAB for {package.Sdp.Title}") : null)
                {
                    var settings = _coreSettingsService.GetCoreSettings();

                    // Create a temporary folder scoped to this package's CAB preparation
                    var localTemporaryFolder = new DisposableFolder(settings.TemporaryFolderLocation);
                    // The folder is attached to the PreparedCab at once so that
                    // preparedCab.Dispose in the catch block, or a later Cleanup, can remove it if
                    // any later step fails.
                    preparedCab.DisposableFolder = localTemporaryFolder;
                    preparedCab.TempFolderPath = localTemporaryFolder.FullName;

                    // Create the bin folder structure for this package
                    var packageId = package.Sdp.PackageId.ToString();
                    // Layout is <temp>/PreparedCABs/<packageId>/bin; sdp.xml and the .cab are
                    // written beside bin rather than inside it, so they stay out of the archive,
                    // which CreateCabFile builds from bin only.
                    var packageFolder = Path.Combine(localTemporaryFolder.FullName, "PreparedCABs", packageId);
                    var binFolder = new DirectoryInfo(Path.Combine(packageFolder, "bin"));
                    binFolder.Create();
                    preparedCab.BinFolderPath = binFolder.FullName;

                    // Fix CVE formatting if needed
                    Worker.FixCveFormat(ref package, _logger);

                    // Phase: Download source file
                    onPhaseChanged?.Invoke(CabPreparationPhase.Downloading);

                    // Downloads, validates and stages the payload and any script files into bin;
                    // it throws on download or ZIP validation failure, and the catch below turns
                    // that into PreparationError.
                    await PrepareBinaryFilesAsync(
                        package,
                        binFolder,
                        settings,
                        downloader,
                        preparedCab,
                        cancellationToken).ConfigureAwait(false);

                    // Determine which SDP to use (custom update or original)
                    var mainFileExt = package.Sdp.GetMainFileExtension();
                    SoftwareDistributionPackage sdpToUse;

                    // Same test as in PrepareBinaryFilesAsync; both must agree so that a
                    // custom-action SDP always gets the script runner and script files staged for
                    // it.
                    if (package.MatchingSearchPattern.IsCustomUpdate(mainFileExt.EndsWith(".msi") || mainFileExt.EndsWith(".msp")))
                    {
                        sdpToUse = Worker.BuildCustomActionSdp(package, settings, _logger);
                    }
                    else
                    {
                        sdpToUse = package.Sdp;
                    }

                    // Apply return codes
                    if (sdpToUse.GetInstallableItemType() == Enums.InstallableItemType.Native)
                    {
                        if (package.MatchingSearchPattern.ReturnCodes.Any())
                        {
                            _logger?.LogDebug("Applying customer-defined return codes");
                            // ToDictionary throws on duplicate codes, so a search pattern listing
                            // the same code twice fails this package's preparation.
                            sdpToUse.SetCustomerReturnCodes(package.MatchingSearchPattern.ReturnCodes.ToDictionary(
                                item => item.Code.Value,
                                item => item.Type));
                        }
                        else
                        {
                            sdpToUse.SetStandardReturnCodes();
                        }
                    }

                    // Save the modified sdp.xml
                    var sdpFilePath = Path.Combine(packageFolder, "sdp.xml");
                    // Saved after the return codes are applied, so the file on disk reflects them.
                    sdpToUse.Save(sdpFilePath);
                    preparedCab.SdpFilePath = sdpFilePath;

                    // Copy additional content (required files and folders) into the CAB staging folder
                    var additionalFiles = package.MatchingSearchPattern.AdditionalFiles;
                    var additionalFolders = package.MatchingSearchPattern.AdditionalFolders;

                    // Additional files and folders go into bin, so they are compressed into the
                    // CAB alongside the payload.
                    if (additionalFiles.Count > 0)
                    {
                        SynchronizationHelper.CopyAdditionalFiles(additionalFiles, binFolder.FullName, settings.AdditionalContentRepository, _logger);
                    }

                    if (additionalFolders.Count > 0)
                    {
                        SynchronizationHelper.CopyAdditionalFolders(additionalFolders, binFolder.FullName, settings.AdditionalContentRepository, _logger);
                    }

                    // Create the CAB file
                    var cabFilePath = Path.Combine(packageFolder, $"{sdpToUse.PackageId}.cab");

                    onPhaseChanged?.Invoke(CabPreparationPhase.Compressing);
                    // Compression runs synchronously inside Task.Run; the token only stops it from
                    // starting and does not interrupt compression once it is running.
                    await Task.Run(() => CreateCabFile(binFolder.FullName, cabFilePath), cancellationToken).ConfigureAwait(false);

                    // Sign the CAB file
                    onPhaseChanged?.Invoke(CabPreparationPhase.WaitingToSign);
                    // The wait comes before the try so that a cancelled wait never releases a slot
                    // it did not acquire; the finally releases the slot even when signing throws,
                    // so a failure does not starve other packages.
                    await _signingThrottle.WaitAsync(cancellationToken).ConfigureAwait(false);
                    try
                    {
                        onPhaseChanged?.Invoke(CabPreparationPhase.Signing);
                        await SignCabFileAsync(cabFilePath, settings).ConfigureAwait(false);
                    }
                    finally
                    {
                        _signingThrottle.Release();
                    }

                    // SignedCabPath and the end time are set only after signing succeeds; on
                    // failure SignedCabPath stays unset.
                    preparedCab.SignedCabPath = cabFilePath;
                    preparedCab.PreparationEndTime = DateTime.Now;

                    _logger?.LogInformation($"CAB prepared successfully in {preparedCab.PreparationDuration.TotalSeconds:F2}s: {package.Sdp.Title}");
                }
            }
            catch (Exception ex)
            {
                // Clean up partial work immediately so failed packages do not leave
                // temp folders on disk. The error is recorded on the PreparedCab.
                preparedCab.Dispose();
                // The error is recorded after Dispose, so the temp folder is already gone when the
                // consumer sees the failure; cancellation inside this method is also caught here
                // and recorded rather than rethrown.
                preparedCab.PreparationError = ex;
                preparedCab.PreparationEndTime = DateTime.Now;
                _logger?.LogException($"Error preparing CAB for {package.Sdp.Title}", ex);
            }

            // The same object is returned on success and on failure.
            return preparedCab;
        }

        /// <inheritdoc />
        public void Cleanup(PreparedCab preparedCab)
        {
            // A null argument is ignored.
            if (preparedCab == null) return;

            try
            {
                // Delete the entire temporary folder
                preparedCab.Dispose();
                // The path is checked after Dispose because the folder may already be gone; a
                // leftover directory is deleted recursively.
                if (!string.IsNullOrEmpty(preparedCab.TempFolderPath) && Directory.Exists(preparedCab.TempFolderPath))
                {
                    Directory.Delete(preparedCab.TempFolderPath, true);
                }

                _logger?.LogDebug($"Cleaned up CAB working folder for package {preparedCab.PackageId}: {preparedCab.TempFolderPath}");
            }
            catch (Exception ex)
            {
                // Errors are logged and swallowed so that a cleanup failure does not stop the
                // caller from processing other CABs.
                _logger?.LogError($"Error cleaning up CAB files for package {preparedCab.PackageId}: {ex.Message}");
            }
        }

        #region Private Methods

        /// <summary>
        /// Downloads and stages the requested update's binary (download + decompress + zip extraction)
        /// plus any script/logo/signer files needed for custom actions.
        /// </summary>
        private async Task PrepareBinaryFilesAsync(
            Package package,
            DirectoryInfo binFolder,
            CoreSettings settings,
            IDownloader downloader,
            PreparedCab preparedCab,
            CancellationToken cancellationToken)
        {
            // Only this method runs the download; it stages everything the CAB needs into
            // binFolder and reports failure by throwing InvalidOperationException.
            using (_logger != null ? new VelverenPerfTimerLogger(_logger, $"Downloading and staging binary for {package.Sdp.Title}") : null)
            {
                // Get the file to download
                var fileToDownload = SynchronizationHelper.GetPayloadFile(ref package, binFolder.FullName, _velverenCloudCatalogService, _velverenStorageService, cancellationToken);

                // Download the file
                var downloadOperation = downloader.RetrieveFile(fileToDownload);
                // The destination path is kept for the ZIP steps below, which extract from this
                // file and then delete it.
                var filePath = fileToDownload.DestinationFile.FullName;

                // WaitForCompletion blocks, so it runs on the thread pool to keep the caller's
                // async flow free; the token only prevents the wait from starting, not an
                // in-flight download.
                await Task.Run(() => downloadOperation.WaitForCompletion(), cancellationToken).ConfigureAwait(false);

                // Store download result
                preparedCab.DownloadResult = downloadOperation.Result;

                if (downloadOperation.Result.IsRedirected)
                {
                    preparedCab.RedirectedUrl = downloadOperation.Result.RedirectedURL;
                }

                // Handle compressed files (GZ, etc.)
                if (downloadOperation.Result.WasDecompressed)
                {
                    // Records the first installable item's source URI with the decompression
                    // algorithm used.
                    preparedCab.CompressedFileDetected = new Tuple<string, string>(
                        package.Sdp.InstallableItems[0].OriginalSourceFile.OriginUri.ToString(),
                        downloadOperation.Result.DecompressionAlgorithm.ToString());
                }

                if (!downloadOperation.Result.IsSuccessful)
                {
                    throw new InvalidOperationException($"Failed to download binary: {downloadOperation.Result.ErrorMessage}");
                }

                // Handle ZIP content extraction
                var isZippedContent = package.Sdp.IsZippedContent();
                if (isZippedContent)
                {
                    // Extraction goes into an "Extracted Files" subfolder of bin and is then
                    // merged up into bin itself, so the extracted files, not the ZIP, end up at
                    // the top of the CAB.
                    var extractFolder = new DirectoryInfo(Path.Combine(binFolder.FullName, "Extracted Files"));
                    var notification = new Notification(TaskKind.SynchronizationError, package, PublishingResult.Failed);

                    // The notification is passed by ref and carries the error message used in the
                    // exception when validation fails.
                    if (!SynchronizationHelper.ValidateZip(extractFolder, filePath, fileToDownload, ref notification, _logger, true))
                    {
                        throw new InvalidOperationException($"ZIP validation failed: {notification.ErrorMessage}");
                    }

                    // DirectoryInfo caches its state from when it was created, before extraction,
                    // so Refresh is needed for Exists to see the folder the validation step just
                    // wrote.
                    extractFolder.Refresh();
                    if (extractFolder.Exists)
                    {
                        extractFolder.CopyTo(binFolder, true, false);
                        extractFolder.Delete(true);

                        // Delete the original ZIP since we've extracted it
                        if (File.Exists(filePath))
                        {
                            // Removing the archive keeps both the ZIP and its extracted contents
                            // from being packed into the CAB together.
                            File.Delete(filePath);
                        }
                    }
                }

                // Copy transform files (MSI MST, VBS files)
                SynchronizationHelper.CopyTransformFiles(package, binFolder.FullName, settings.AdditionalContentRepository, _logger);

                // Copy script runner and dependencies for custom update types
                var mainFileExt = package.Sdp.GetMainFileExtension();
                // Must match the test in PrepareSingleCabAsync that picks the custom-action SDP,
                // since that SDP depends on the script runner and scripts copied here.
                if (package.MatchingSearchPattern.IsCustomUpdate(mainFileExt.EndsWith(".msi") || mainFileExt.EndsWith(".msp")))
                {
                    SynchronizationHelper.CopyScriptRunner(binFolder.FullName, "", _logger);

                    if (!string.IsNullOrWhiteSpace(settings.CompanyLogoImagePath))
                    {
                        SynchronizationHelper.CopyCompanyLogo(binFolder.FullName, settings.CompanyLogoImagePath, settings.AdditionalContentRepository, _logger);
                    }

                    // Use the WSUS certificate thumbprint for CAB scripts.
                    var wsusCert = CertManager.GetCodeSigningCertificateFromWsus();
                    // With no WSUS code-signing certificate available, an empty thumbprint is
                    // passed on; what the copy step does with it is decided inside that helper.
                    var certThumbprint = wsusCert?.Thumbprint ?? string.Empty;
                    var certIdentifier = "WSUS";

                    SynchronizationHelper.CopyScriptFiles(
                        package.MatchingSearchPattern,
                        binFolder.FullName,
                        certThumbprint,
                        certIdentifier,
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
        /// Creates a CAB file from the contents of a folder.
        /// </summary>
        private void CreateCabFile(string binFolderPath, string cabFilePath)
        {
            var binFolder = new DirectoryInfo(binFolderPath);
            // Paths are made relative to the bin folder and include every subdirectory, so the
            // folder layout inside bin is kept in the CAB.
            var filesToCompress = binFolder.GetFiles("*", SearchOption.AllDirectories)
                .Select(f => FileSystem.GetRelativePath(binFolderPath, f.FullName))
                .ToList();

            // An empty bin folder is treated as an error rather than producing an empty CAB; the
            // caller records it as PreparationError.
            if (!filesToCompress.Any())
            {
                throw new InvalidOperationException($"No files found in {binFolderPath} to create CAB");
            }

            using (_logger != null ? new VelverenPerfTimerLogger(_logger, $"Compressing {filesToCompress.Count} file(s) into CAB: {Path.GetFileName(cabFilePath)}") : null)
            {
                CylaTra.FileSystem.CompressFiles(binFolderPath, filesToCompress, cabFilePath);
            }
        }

        /// <summary>
        /// Signs a CAB file asynchronously using the WSUS certificate via WsusCabPublisher.
        /// </summary>
        private async Task SignCabFileAsync(string cabFilePath, CoreSettings settings)
        {
            // Checked first so that a missing file gives a clear FileNotFoundException rather than
            // a signing error code.
            if (!File.Exists(cabFilePath))
            {
                throw new FileNotFoundException($"CAB file not found: {cabFilePath}");
            }

            // An explicit timestamp URL from settings wins; otherwise the settings' default URL is
            // used.
            var timestampServerUrl = !string.IsNullOrWhiteSpace(settings.TimestampServerUrl)
                ? settings.TimestampServerUrl
                : settings.TimestampServerUrlOrDefault;

            // When bypass is requested, the log line shows "Disabled" instead of the URL, and the
            // flag is passed on to the publisher together with the enforce-timestamping setting.
            var bypassTimestamping = SynchronizationHelper.IsBypassTimestampingRequested(_logger);
            using (_logger != null
                ? new VelverenPerfTimerLogger(_logger, $"Signing CAB file: {Path.GetFileName(cabFilePath)} (Timestamp server: {(bypassTimestamping ? "Disabled" : timestampServerUrl)})")
                : null)
            {
                var resultCode = await _wsusCabPublisher
                    .SignCabExForPublishingWithTimeStamp(cabFilePath, timestampServerUrl, bypassTimestamping, settings.EnforceTimestamping)
                    .ConfigureAwait(false);

                // Any non-zero code from the publisher is a failure and is raised as an exception,
                // so SignedCabPath is never set for an unsigned CAB.
                if (resultCode != 0)
                {
                    throw new InvalidOperationException($"CAB signing failed with error code: {resultCode}");
                }
            }
        }

        /// <summary>
        /// Logs a one-liner with pipeline/system status for CAB preparation.
        /// Called periodically by a timer during PrepareAsync.
        /// </summary>
        private void LogPipelineStatus(
            int total,
            int completed,
            ConcurrentDictionary<Guid, CabProgressTracker> inProgress,
            Func<IEnumerable<Tuple<string, string, DateTime>>> getActivePublishes = null)
        {
            // Both the timer and PrepareAsync's finally call this, so without a logger it returns
            // at once and getActivePublishes is never invoked.
            if (_logger == null) return;

            // Copied to a list once so that every count and listing below uses the same snapshot
            // while workers keep adding and removing entries.
            var trackers = inProgress.Values.ToList();
            List<Tuple<string, string, DateTime>> activePublishes = null;

            try
            {
                // Errors from the caller-supplied delegate are logged at debug level and otherwise
                // ignored, so a failing callback cannot break a timer tick.
                activePublishes = getActivePublishes?.Invoke()?.ToList();
            }
            catch (Exception ex)
            {
                _logger.LogDebug($"Could not retrieve active publishes for pipeline status: {ex.Message}");
            }

            // Count trackers by phase
            int downloading = trackers.Count(p => p.Phase == CabPreparationPhase.Downloading);
            int compressing = trackers.Count(p => p.Phase == CabPreparationPhase.Compressing);
            int waitingToSign = trackers.Count(p => p.Phase == CabPreparationPhase.WaitingToSign);
            int signing = trackers.Count(p => p.Phase == CabPreparationPhase.Signing);
            // Publishes come from the delegate, not from trackers, so they are counted apart from
            // the in-progress figure.
            int publishing = activePublishes?.Count ?? 0;

            // Build the one-liner
            var phaseParts = new List<string>();
            if (downloading > 0) phaseParts.Add($"{downloading} downloading");
            if (compressing > 0) phaseParts.Add($"{compressing} compressing");
            if (waitingToSign > 0) phaseParts.Add($"{waitingToSign} waiting to sign");
            if (signing > 0) phaseParts.Add($"{signing} signing");
            if (publishing > 0) phaseParts.Add($"{publishing} publishing");

            // completed and the tracker snapshot are read at different moments without a lock, so
            // the difference is clamped at zero; e.g. total 10, completed 3 and 4 trackers gives 3
            // in queue.
            int inQueue = Math.Max(0, total - completed - trackers.Count);
            var msgBuilder = new StringBuilder();
            msgBuilder.Append($"CAB pipeline status: {completed}/{total} completed, {trackers.Count} in progress, {inQueue} in queue");
            // The phases line is added only when at least one phase count is non-zero.
            if (phaseParts.Count > 0)
            {
                msgBuilder.AppendLine();
                msgBuilder.Append($"  Phases: {string.Join(", ", phaseParts)}");
            }

            _logger.LogInformation(msgBuilder.ToString());

            // List active packages with their phase and elapsed time
            if (trackers.Count > 0 || (activePublishes != null && activePublishes.Count > 0))
            {
                var now = DateTime.Now;
                // Preparation trackers and publishes are merged into one list so that they can be
                // ordered together by start time.
                var activeList = new List<(string Title, string Phase, string Size, DateTime StartTime)>();
                foreach (var p in trackers)
                {
                    // A size of 0, used when the main file size is unknown, shows as no size.
                    var sizeStr = p.Size > 0 ? FileSystem.GetFormattedFileSize(p.Size) : string.Empty;
                    activeList.Add((p.Title, p.Phase.ToString(), sizeStr, p.OverallStartTime));
                }
                if (activePublishes != null)
                {
                    foreach (var p in activePublishes)
                    {
                        // The tuple is read by position: Item1 is the title, Item2 is shown in the
                        // size slot, and Item3 is the start time.
                        activeList.Add((p.Item1, "Publishing", p.Item2, p.Item3));
                    }
                }
                // Sorted by elapsed time, longest first, so the longest-running packages are
                // listed at the top.
                foreach (var item in activeList.OrderByDescending(p => now - p.StartTime))
                {
                    // Elapsed time runs from OverallStartTime for trackers, not from the start of
                    // the current phase, and the cast to int truncates the seconds.
                    var elapsedSec = (int)(now - item.StartTime).TotalSeconds;
                    var sizeInfo = !string.IsNullOrEmpty(item.Size) ? $", {item.Size}" : string.Empty;
                    _logger.LogDebug($"  {item.Title} [{item.Phase}{sizeInfo}] (running for {elapsedSec}s)");
                }
            }
        }

        #endregion
        /// <summary>
        /// Internal tracker for a package currently in progress during CAB preparation.
        /// </summary>
        private class CabProgressTracker
        {
            public string Title { get; set; }
            public long Size { get; set; }
            public CabPreparationPhase Phase { get; set; }
            public DateTime PhaseStartTime { get; set; }
            public DateTime OverallStartTime { get; set; }
        }

        /// <summary>
        /// Status interval in seconds. Registry-only, default 60 seconds.
        /// </summary>
        private static int GetStatusIntervalSeconds(VelverenLogger logger = null)
        {
            // Any registry error falls through to the 60-second default and is logged only at
            // debug level.
            try
            {
                using (var localMachine = Registry.LocalMachine)
                using (var key = localMachine.OpenSubKey("SOFTWARE\\RallaTix Publishing Service", false))
                {
                    var value = key?.GetValue("WsusCabPipelineStatusIntervalSeconds");
                    // Only an int (DWORD) value is used; 0 is accepted and turns the status timer
                    // off, while a negative or non-int value gives the default.
                    if (value is int intVal && intVal >= 0)
                    {
                        logger?.LogInformation($"Using custom WsusCabPipelineStatusIntervalSeconds={intVal} from registry");
                        return intVal;
                    }
                }
            }
            catch (Exception ex)
            {
                logger?.LogDebug($"Could not read WsusCabPipelineStatusIntervalSeconds from registry: {ex.Message}");
            }

            return 60;
        }

        /// <summary>
        /// Maximum parallelism for CAB preparation. Registry override first, then settings.
        /// </summary>
        private int GetMaxParallelism(VelverenLogger logger = null)
        {
            // Example: 4 cores gives default 3 and cap 3; 8 cores gives default 6 and cap 7; 16
            // cores gives default 6 and cap 15; 1 core gives 1 for both.
            int processorCount = Environment.ProcessorCount;

            // Default: aggressive at 7+ cores (6 workers), conservative below (leave 1 core free)
            int computedDefault = processorCount >= 7
                ? 6
                : Math.Max(1, processorCount - 1);

            // Cap at processors - 1 to prevent total CPU saturation
            int maxUpperBound = Math.Max(1, processorCount - 1);

            // Try registry first (highest priority)
            try
            {
                using (var localMachine = Registry.LocalMachine)
                using (var key = localMachine.OpenSubKey("SOFTWARE\\RallaTix Publishing Service", false))
                {
                    var value = key?.GetValue("WsusCabPreparationMaxParallelism");
                    // A positive int in the registry wins over settings but is still capped, so
                    // requesting 10 on 8 cores yields 7; 0, negative or non-int values fall
                    // through to settings.
                    if (value is int intVal && intVal > 0)
                    {
                        var capped = Math.Min(intVal, maxUpperBound);
                        logger?.LogInformation($"Using custom WsusCabPreparationMaxParallelism={capped} from registry (requested {intVal}, max {maxUpperBound})");
                        return capped;
                    }
                }
            }
            catch (Exception ex)
            {
                logger?.LogDebug($"Could not read WsusCabPreparationMaxParallelism from registry: {ex.Message}");
            }

            // Try settings second
            var settings = _coreSettingsService.GetCoreSettings();
            // A null settings object or a non-positive concurrency skips to the processor-based
            // default; settings values are capped by the same upper bound as registry values.
            if (settings?.WsusPublishingConcurrency > 0)
            {
                var capped = Math.Min(settings.WsusPublishingConcurrency, maxUpperBound);
                logger?.LogInformation($"Using WsusPublishingConcurrency={capped} from settings (max {maxUpperBound})");
                return capped;
            }

            // Reached only when neither source supplies a positive value; on 7 or more cores this
            // is 6, which is never above the cap of processorCount - 1.
            return computedDefault;
        }
    }
}
