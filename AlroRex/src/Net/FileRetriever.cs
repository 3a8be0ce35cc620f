/*
 * Runs queued download jobs one at a time through a loop that StartMonitoring drives until
 * StopMonitoring closes the queue. For each job it takes a per-cache-path lock from the shared
 * DownloadCacheCoordinator, polling with growing waits and sending the job to the back of the
 * queue when other work is waiting. It then copies a cached copy to the destination, or downloads
 * to a private staging file and publishes it into the cache, or downloads straight to the
 * destination. Downloads come from the local content repository or through FileDownloader, and
 * their digests are checked, with a gzip or deflate body decompressed and checked again. The
 * outcome goes into the job's Result, and the job is then removed from the QueueManager and from
 * the pending count.
 */
using LiteDB;
using velveren.Logger;
using velveren.Logger.Extensions;
using System;
using System.Collections.Concurrent;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Threading;

namespace AlroRex.Net
{
    /// <summary>
    /// Owns the job queue and the pending-job counter. On disposal it also disposes the file cache
    /// manager it was given.
    /// </summary>
    public class FileRetriever : IDisposable
    {
        /// <summary>
        /// The first wait on a busy cache entry's lock. NextEntryWait doubles it after each failed
        /// attempt.
        /// </summary>
        private static readonly TimeSpan BUSY_CACHE_ENTRY_WAIT = TimeSpan.FromMilliseconds(250);
        /// <summary>
        /// The cap for the doubling wait. From 250 ms the waits run 250, 500, 1000, 2000, and then
        /// stay at 2000 ms.
        /// </summary>
        private static readonly TimeSpan MAX_BUSY_CACHE_ENTRY_WAIT = TimeSpan.FromSeconds(2);
        /// <summary>
        /// The pause between failed attempts to rename a staging file onto its cache path.
        /// </summary>
        private static readonly TimeSpan PUBLISH_RETRY_DELAY = TimeSpan.FromMilliseconds(200);
        private const string PARTIAL_DOWNLOAD_EXTENSION = ".part";
        /// <summary>
        /// The number of hex characters taken from the job id to make each staging file name unique
        /// per job.
        /// </summary>
        private const int STAGING_NAME_LENGTH = 8;
        /// <summary>
        /// The number of rename attempts before PublishToCache falls back to copying the file.
        /// </summary>
        private const int PUBLISH_ATTEMPTS = 5;

        /// <summary>
        /// An unbounded queue that StartMonitoring consumes. Deferred jobs are added to its end
        /// again, so one job can pass through it many times.
        /// </summary>
        private readonly BlockingCollection<DownloadJob> _awaitingJobs = new BlockingCollection<DownloadJob>();
        private readonly VelverenLogger _logger;
        private readonly FileDownloader _fileDownloader;
        private readonly QueueManager _queueMgr;
        private readonly IFileCacheManager _fileCacheMgr;
        private readonly ILocalContentManager _localContentManager;
        private readonly DownloadCacheCoordinator _cacheCoordinator;
        /// <summary>
        /// Ids of jobs that have been set aside at least once. It is used only to log the first
        /// deferral, and ProcessJob removes the id once the job finishes.
        /// </summary>
        private readonly HashSet<Guid> _deferredJobs = new HashSet<Guid>();
        /// <summary>
        /// Counts jobs that have been added but not yet finished, including one that is running or
        /// deferred. It is changed only through Interlocked and read through Volatile.
        /// </summary>
        private int _pendingJobs;
        private bool disposedValue;

        /// <summary>
        /// Reads the pending count without locking. The value can change straight after it is read.
        /// </summary>
        public int JobCount { get { return Volatile.Read(ref _pendingJobs); } }

        /// <summary>
        /// The logger factory is optional; with no factory, every log call is skipped through the
        /// null-conditional operator. Without a coordinator this instance makes its own, so its
        /// entry locks are shared only with code that uses that same instance.
        /// </summary>
        internal FileRetriever(FileDownloader fileDownloader, QueueManager queueMgr, IFileCacheManager fileCacheMgr, ILocalContentManager localContentMgr, DownloadCacheCoordinator cacheCoordinator, Factories.ILoggerFactory loggerFactory = null)
        {
            _logger = loggerFactory?.CreateInstance(nameof(FileRetriever));
            _fileDownloader = fileDownloader;
            _queueMgr = queueMgr;
            _fileCacheMgr = fileCacheMgr;
            _localContentManager = localContentMgr;
            // Two retrievers serialise work on the same cache path only if they were built with
            // the same coordinator.
            _cacheCoordinator = cacheCoordinator ?? new DownloadCacheCoordinator();
        }

        /// <summary>
        /// Counts the job and then queues it. If the queue has been closed, the caller gets the
        /// InvalidOperationException and the count is restored.
        /// </summary>
        public void AddJob(DownloadJob downloadJob)
        {
            _logger?.LogInformation($"Adding download job {downloadJob.Id} : ({downloadJob.PayloadFile.Source.AbsoluteUri}) : [{downloadJob.PayloadFile.DestinationFile.Name}] to the download queue.");

            // The counter goes up before the add, because the monitoring loop could take and
            // finish the job before a later increment, which would briefly make the count too low.
            Interlocked.Increment(ref _pendingJobs);
            try
            {
                // The queue is unbounded, so TryAdd without a timeout fails only when adding has
                // been completed, and that case throws instead.
                if (!_awaitingJobs.TryAdd(downloadJob))
                {
                    Interlocked.Decrement(ref _pendingJobs);
                    _logger?.LogError("Unable to add this download job to the queue."); // This should never happen.
                }
            }
            catch (InvalidOperationException)
            {
                // The queue was closed by a shutdown; the job is not counted and the caller gets the exception.
                Interlocked.Decrement(ref _pendingJobs);
                _logger?.LogWarning($"The file retriever is shutting down and cannot accept download job {downloadJob.Id}.");
                throw;
            }
        }

        /// <summary>
        /// Blocks the calling thread for the life of the retriever, so it has to run on a thread of
        /// its own.
        /// </summary>
        internal void StartMonitoring()
        {
            try
            {
                while (true)
                {
                    // Take waits for a job. It throws InvalidOperationException once
                    // CompleteAdding has been called and the queue is empty, which is how the loop
                    // ends normally.
                    DownloadJob currentJob = _awaitingJobs.Take();
                    // False means the job was deferred and is back in the queue, so it still
                    // counts as pending.
                    if (ProcessJob(currentJob))
                    {
                        Interlocked.Decrement(ref _pendingJobs);
                    }
                }
            }
            catch (ThreadAbortException) { }
            catch (InvalidOperationException)
            {
                // Any other exception ends the loop after being logged, and jobs still queued are
                // then not processed by this loop.
                _logger?.LogInformation("The FileRetriever has received a CompleteAdding signal and is shutting down.");
            }
            catch (Exception ex)
            {
                _logger?.LogException("while processing a download job", ex);
            }
        }

        /// <summary>
        /// Only closes the queue to new jobs. The loop keeps draining the jobs already queued,
        /// including deferred ones, before Take throws.
        /// </summary>
        internal void StopMonitoring()
        {
            try
            {
                _logger?.LogDebug("Stopping file retriever.");
                // After this call, AddJob throws and TryDeferJob can no longer put jobs back in
                // the queue.
                _awaitingJobs.CompleteAdding();
            }
            catch (Exception ex)
            {
                _logger?.LogException("while stopping to monitor download job", ex);
            }
        }

        /// <summary>
        /// Returns true when the job is finished, whether it succeeded or failed, and false when it
        /// went back into the queue. Every failure ends up in currentJob.Result rather than
        /// escaping. The cache-path lock is held through the download and copy, and it is released
        /// in the finally block.
        /// </summary>
        private bool ProcessJob(DownloadJob currentJob)
        {
            bool entryLockAcquired = false;
            object entryLock = null;
            try
            {
                // The lock key is the cache path even when the payload is not cached, so two jobs
                // for the same payload never run at the same time in either mode.
                string cacheFilePath = _fileCacheMgr.GetCachedFilePath(currentJob.PayloadFile);

                // Serialise work per cache path inside this process. Polling rather than
                // blocking keeps one busy entry from stalling every queued job behind it.
                entryLock = _cacheCoordinator.GetEntryLock(cacheFilePath);
                // The wait starts at 250 ms and grows each time the entry is still busy.
                TimeSpan entryWait = BUSY_CACHE_ENTRY_WAIT;
                while (!entryLockAcquired)
                {
                    // This overload sets entryLockAcquired itself, so the finally block releases
                    // the lock only if it was actually taken.
                    Monitor.TryEnter(entryLock, entryWait, ref entryLockAcquired);
                    if (entryLockAcquired)
                    {
                        break;
                    }

                    // Deferring returns the thread to the queue. When deferring is not possible,
                    // the loop keeps waiting on this same job with a longer timeout.
                    if (TryDeferJob(currentJob, cacheFilePath))
                    {
                        return false;
                    }

                    // The waits run 250, 500, 1000, 2000 and then 2000 ms for each later poll.
                    entryWait = NextEntryWait(entryWait);
                }

                _logger?.LogInformation($"Processing download job {currentJob.Id}");

                // The cache manager decides whether an entry counts as present. RetrieveFromCache
                // still checks the file on disk as well.
                if (_fileCacheMgr.Exists(currentJob.PayloadFile))
                {
                    RetrieveFromCache(currentJob, cacheFilePath);
                }
                else
                {

                    _logger?.LogInformation("The file is not present in the cache: " + currentJob.PayloadFile.DestinationFile.Name);

                    // The destination directory is needed in both branches, because even a cached
                    // download ends with a copy to the destination.
                    if (!currentJob.PayloadFile.DestinationFile.Directory.Exists)
                    {
                        currentJob.PayloadFile.DestinationFile.Directory.Create();
                    }

                    // Cached payloads are staged and published before being copied on, while the
                    // others are written straight to the destination.
                    if (currentJob.PayloadFile.CacheFile)
                    {
                        DownloadIntoCache(currentJob, cacheFilePath);
                    }
                    else
                    {
                        _logger?.LogInformation("Downloading the file to the final destination [Destination: " + currentJob.PayloadFile.DestinationFile.FullName + "]");
                        DownloadPayloadFile(currentJob, currentJob.PayloadFile.DestinationFile.FullName);
                    }

                }
            }
            catch (Exception ex)
            {
                // Any exception, including a failed fallback copy during publishing, is recorded
                // with cause Other and does not stop the monitoring loop.
                currentJob.Result.IsSuccessful = false;
                currentJob.Result.Cause = DownloadResult.Causes.Other;
                currentJob.Result.ErrorMessage = $"An error occurred while processing a download job: {ex.Message} [{ex.GetType()}]";
                _logger?.LogException("while processing a download job", ex);
            }
            finally
            {
                // Releasing without holding the lock would throw SynchronizationLockException, so
                // the flag guards the exit.
                if (entryLockAcquired)
                {
                    Monitor.Exit(entryLock);
                }
            }

            // Only reached when the job ran to completion or faulted - a job that was deferred returns
            // before this and stays in the queue.
            _deferredJobs.Remove(currentJob.Id);
            // This runs only after the lock has been released, and the job leaves the queue
            // manager whatever its result.
            _queueMgr.RemoveDownloadJob(currentJob);
            return true;
        }

        /// <summary>
        /// Doubles the wait and caps it at MAX_BUSY_CACHE_ENTRY_WAIT. For example, 1000 ms becomes
        /// 2000 ms, and 2000 ms stays at 2000 ms instead of becoming 4000 ms.
        /// </summary>
        private static TimeSpan NextEntryWait(TimeSpan currentWait)
        {
            TimeSpan next = TimeSpan.FromMilliseconds(currentWait.TotalMilliseconds * 2);
            return next > MAX_BUSY_CACHE_ENTRY_WAIT ? MAX_BUSY_CACHE_ENTRY_WAIT : next;
        }

        /// <summary>
        /// Sets a job aside while the cache entry it needs is busy, so the jobs behind it keep moving.
        /// Returning true means the job went back to the end of the queue.
        /// </summary>
        private bool TryDeferJob(DownloadJob currentJob, string cacheFilePath)
        {
            // With nothing else queued, deferring gains nothing, so the job keeps waiting.
            if (_awaitingJobs.Count == 0)
            {
                // The count is read without a lock. A job that arrives just after this check is
                // only picked up once this job gets the entry lock.
                return false;
            }

            // A closed queue rejects the job; it then keeps waiting for the entry instead.
            try
            {
                // The job is added again at the tail, so every job queued behind it runs before it
                // is tried again.
                if (!_awaitingJobs.TryAdd(currentJob))
                {
                    return false;
                }
            }
            catch (InvalidOperationException)
            {
                return false;
            }

            // Once per contended job rather than once per poll - under sustained contention the same
            // job is set aside many times and logging every one of them buries everything else.
            if (_deferredJobs.Add(currentJob.Id))
            {
                _logger?.LogDebug($"The cache entry [{cacheFilePath}] is being populated by another job. Download job {currentJob.Id} goes back in the queue so the jobs behind it keep moving.");
            }

            return true;
        }

        /// <summary>
        /// Uses a cache entry that another job published. The cache manager copies it to the
        /// destination, and then the byte count is checked against the cached file.
        /// </summary>
        private void RetrieveFromCache(DownloadJob currentJob, string cacheFilePath)
        {
            _logger?.LogInformation("The file is already present in the cache: " + currentJob.PayloadFile.DestinationFile.Name);

            FileInfo cachedFile = new FileInfo(cacheFilePath);
            // The file is refreshed to drop any state cached by FileInfo, so the length reflects
            // the file on disk now.
            cachedFile.Refresh();

            // A missing or empty cache entry can't be handed on as if it were the installer.
            if (!cachedFile.Exists || cachedFile.Length == 0)
            {
                _logger?.LogError("The cached file is missing or empty and cannot be used: " + cacheFilePath);
                FailJob(currentJob, "The cached copy of " + currentJob.PayloadFile.DestinationFile.Name + " is missing or empty.");
                return;
            }

            // The copy is done by the cache manager, but the expected length comes from the file
            // at cacheFilePath. Both have to refer to the same entry for the check to pass.
            _fileCacheMgr.CopyTo(currentJob.PayloadFile, currentJob.PayloadFile.DestinationFile);

            if (!VerifyDestinationIsComplete(currentJob, cachedFile.Length))
            {
                return;
            }

            _logger?.LogDebug($"Copied {cachedFile.Length} bytes from the cache to [{currentJob.PayloadFile.DestinationFile.FullName}]");
            currentJob.Result.IsSuccessful = true;
            currentJob.Result.Cause = DownloadResult.Causes.Success;
            currentJob.Result.ContentSource = DownloadResult.FileOrigin.Online;
            currentJob.Result.Size = currentJob.PayloadFile.DestinationFile.Length;
        }

        /// <summary>
        /// Checks that the destination file exists and has as many bytes as the file it was copied from;
        /// otherwise the job fails.
        /// </summary>
        private bool VerifyDestinationIsComplete(DownloadJob currentJob, long expectedLength)
        {
            // Compares only lengths, not digests. For example, a 1048576-byte source and a
            // 524288-byte destination fail with "Expected 1048576 bytes, got 524288 bytes", and a
            // missing destination reports 0 bytes.
            FileInfo destinationFile = currentJob.PayloadFile.DestinationFile;
            destinationFile.Refresh();
            if (destinationFile.Exists && destinationFile.Length == expectedLength)
            {
                return true;
            }

            // A missing destination is reported as 0 bytes instead of reading Length, which would
            // throw.
            long actualLength = destinationFile.Exists ? destinationFile.Length : 0;
            string errorMessage = $"The copy of {destinationFile.Name} is incomplete. Expected {expectedLength} bytes, got {actualLength} bytes.";

            _logger?.LogError(errorMessage);
            FailJob(currentJob, errorMessage);
            return false;
        }

        /// <summary>
        /// Failures remove the destination file only. The shared cache entry is left alone, since
        /// other jobs may depend on it.
        /// </summary>
        private void FailJob(DownloadJob currentJob, string errorMessage)
        {
            // Every failure that goes through here gets cause DownloadFailed, whatever the actual
            // reason was.
            currentJob.Result.IsSuccessful = false;
            currentJob.Result.Cause = DownloadResult.Causes.DownloadFailed;
            currentJob.Result.ErrorMessage = errorMessage;

            DeleteDestinationFile(currentJob);
        }

        /// <summary>
        /// Refreshes the file before checking it, so an earlier FileInfo snapshot cannot hide a
        /// file that now exists. Any delete error is swallowed.
        /// </summary>
        private void DeleteDestinationFile(DownloadJob currentJob)
        {
            try
            {
                FileInfo destinationFile = currentJob.PayloadFile.DestinationFile;
                destinationFile.Refresh();
                if (destinationFile.Exists)
                {
                    destinationFile.Delete();
                    destinationFile.Refresh();
                    _logger?.LogDebug($"Removed the unusable destination file [{destinationFile.FullName}] of the failed job {currentJob.Id}.");
                }
            }
            catch (Exception ex)
            {
                // Best effort: the job has already been marked as failed.
                _logger?.LogDebug($"Unable to delete the destination file of the failed job {currentJob.Id}: {ex.Message}");
            }
        }

        /// <summary>
        /// Downloads to a private staging file and publishes to the cache only once that is complete.
        /// Neither job that asks for the same file, nor the later jobs that run with content already
        /// cached, can be left reading a cache entry that is still being written.
        /// </summary>
        private void DownloadIntoCache(DownloadJob currentJob, string cacheFilePath)
        {
            // Adds the first eight hex digits of the job id and ".part" to the cache path. A cache
            // path "setup.exe" with an id starting 0123abcd gives "setup.exe.0123abcd.part", so
            // jobs never share a staging file.
            string stagingFilePath = cacheFilePath + "." + currentJob.Id.ToString("N").Substring(0, STAGING_NAME_LENGTH) + PARTIAL_DOWNLOAD_EXTENSION;

            _logger?.LogInformation("Downloading the file to the cache [Destination: " + cacheFilePath + "]");
            _logger?.LogDebug("The download is staged at [" + stagingFilePath + "] and only published to the cache once it is complete and verified.");

            try
            {
                // The staging file is the download target, so a failed or partial download never
                // appears at the cache path.
                DownloadPayloadFile(currentJob, stagingFilePath);

                // On failure the Result already holds the cause. Only the finally block runs, and
                // it removes the staging file.
                if (!currentJob.Result.IsSuccessful)
                {
                    return;
                }

                // If another job published first, its file stays in place and is the one copied to
                // the destination below.
                PublishToCache(stagingFilePath, cacheFilePath);

                FileInfo cachedFile = new FileInfo(cacheFilePath);
                cachedFile.Refresh();
                _logger?.LogDebug($"Download succeeded for non-cached file. Copying file to destination - [Source: {cachedFile.FullName} ({cachedFile.Length} bytes)] [Destination: {currentJob.PayloadFile.DestinationFile}]");
                // Overwrites any earlier destination file with the published cache entry.
                cachedFile.CopyTo(currentJob.PayloadFile.DestinationFile.FullName, true);

                // The return value is not needed here, because on a mismatch the job has already
                // been failed and its destination removed.
                VerifyDestinationIsComplete(currentJob, cachedFile.Length);
            }
            finally
            {
                // A staging file must not be left behind where the next job could
                // mistake it for a cached payload.
                DeleteStagingFile(stagingFilePath);
            }
        }

        /// <summary>
        /// Moves the staging file onto the cache path unless a file is already there, so the first
        /// published copy wins. A failed move is retried, and after that the file is copied.
        /// </summary>
        private void PublishToCache(string stagingFilePath, string cacheFilePath)
        {
            // This check and the move are separate steps. A file created between them makes the
            // move throw IOException, which leads into the retry loop.
            if (File.Exists(cacheFilePath))
            {
                _logger?.LogDebug("The cache entry [" + cacheFilePath + "] was already published by another job. Discarding the staged download.");
                return;
            }

            DirectoryInfo cacheDirectory = new FileInfo(cacheFilePath).Directory;
            if (!cacheDirectory.Exists)
            {
                cacheDirectory.Create();
            }

            // Publishing is a rename, but a concurrent job can hold the destination for a moment.
            // Retrying avoids falling back to a copy.
            for (int attempt = 1; attempt <= PUBLISH_ATTEMPTS; attempt++)
            {
                try
                {
                    // A rename makes the whole file appear at the cache path at once, so readers
                    // never see part of it.
                    File.Move(stagingFilePath, cacheFilePath);
                    _logger?.LogDebug("Published the completed download to the cache [" + cacheFilePath + "]");
                    return;
                }
                catch (Exception ex) when (ex is IOException || ex is UnauthorizedAccessException)
                {
                    _logger?.LogDebug($"Attempt {attempt} of {PUBLISH_ATTEMPTS} to move the completed download onto [{cacheFilePath}] failed: {ex.Message}");

                    // With five attempts there are at most four pauses, which adds at most about
                    // 800 ms before the fallback copy.
                    if (attempt < PUBLISH_ATTEMPTS)
                    {
                        Thread.Sleep(PUBLISH_RETRY_DELAY);
                    }
                }
            }

            _logger?.LogWarning("Unable to rename the completed download onto its cache path, copying it instead [" + cacheFilePath + "]");
            // The copy does not overwrite. If the cache path exists by now, IOException travels up
            // to ProcessJob and the job is recorded with cause Other.
            File.Copy(stagingFilePath, cacheFilePath, false);

            _logger?.LogDebug("Published the completed download to the cache [" + cacheFilePath + "]");
        }

        /// <summary>
        /// Runs from a finally block, so it swallows every error and never hides the exception that
        /// is already being thrown.
        /// </summary>
        private void DeleteStagingFile(string stagingFilePath)
        {
            try
            {
                if (File.Exists(stagingFilePath))
                {
                    File.Delete(stagingFilePath);
                }
            }
            catch (Exception ex)
            {
                // Best effort only - leaving a staging file behind does not affect any valid payload.
                _logger?.LogDebug("Unable to delete the staging file [" + stagingFilePath + "]: " + ex.Message);
            }
        }

        /// <summary>
        /// Fills destinationFile from the local content repository or from the network and sets the
        /// job's Result. The local repository is tried first when it is the primary source or when
        /// the URL needs a manual download.
        /// </summary>
        private void DownloadPayloadFile(DownloadJob currentJob, string destinationFile)
        {
            var dirInfo = new FileInfo(destinationFile).Directory;
            if (!dirInfo.Exists)
            {
                dirInfo.Create();
            }

            // A source that needs a manual download never goes online. Failing that, it is either
            // served locally or reported as missing.
            if (_localContentManager.IsPrimarySource || _localContentManager.RequiresManualDownload(currentJob.PayloadFile.Source))
            {
                currentJob.Result.ContentSource = DownloadResult.FileOrigin.Local;

                // Both the file name and the expected digest are passed in. A null return means no
                // local candidate was found.
                FileInfo localFile = _localContentManager.RetrieveFile(currentJob.PayloadFile.DestinationFile.Name, currentJob.PayloadFile.ExpectedDigest);

                if (localFile != null)
                {
                    // The local file is hashed again here, and the digest decides whether it is
                    // used.
                    string hash = ComputeDigest(localFile.FullName, currentJob.PayloadFile.RandomByteCount, currentJob.PayloadFile.ExpectedDigestAlgorithm);

                    // The comparison is case-sensitive, so a digest written in upper-case hex does
                    // not match the same value in lower case.
                    if (string.Compare(currentJob.PayloadFile.ExpectedDigest, hash, false) == 0)
                    {
                        _logger?.LogDebug("File found in local content folder has the correct digest - Copying file - [Source: " + localFile.FullName + "] [Destination: " + destinationFile + "]");
                        localFile.CopyTo(destinationFile, true);

                        // The local source is only marked for deletion here and is not deleted
                        // yet.
                        _localContentManager.MarkForDeletion(localFile.FullName);

                        currentJob.Result.Cause = DownloadResult.Causes.Success;
                        currentJob.Result.IsSuccessful = true;
                        currentJob.Result.LocalContentPath = localFile.FullName;
                        currentJob.Result.Size = localFile.Length;
                    }
                    else
                    {
                        _logger?.LogWarning("The digest of the local content file does not match the expected one. Please ensure the latest version of " + currentJob.PayloadFile.Title + " is present in the configured local content repository.");
                        _logger?.LogDebug("Actual digest: [" + hash + "], expected digest: [" + currentJob.PayloadFile.ExpectedDigest + "]");

                        currentJob.Result.IsSuccessful = false;
                        currentJob.Result.Cause = DownloadResult.Causes.DigestsMismatch;
                        currentJob.Result.ErrorMessage = "The digest of the local content file does not match the expected one. Please ensure the latest version of " + currentJob.PayloadFile.Title + " is present in the configured local content repository.";

                        // The failure recorded above stays in place unless the download that
                        // follows sets the Result to success.
                        if (!_localContentManager.RequiresManualDownload(currentJob.PayloadFile.Source))
                        {
                            _logger?.LogInformation("Trying to download from the Internet…");
                            _fileDownloader.DownloadFile(currentJob, destinationFile);
                            VerifyDownloadedFileDigest(currentJob, destinationFile);
                        }
                        else
                        {
                            _logger?.LogError("There is no online content for this file.");
                        }
                    }
                }
                else
                {
                    // No local file was found, so a payload that can be downloaded goes online,
                    // and a manual-only payload fails as missing.
                    if (!_localContentManager.RequiresManualDownload(currentJob.PayloadFile.Source))
                    {
                        _fileDownloader.DownloadFile(currentJob, destinationFile);
                        VerifyDownloadedFileDigest(currentJob, destinationFile);
                    }
                    else
                    {
                        _logger?.LogWarning($"{currentJob.PayloadFile.Title} requires a manual download of {currentJob.PayloadFile.DestinationFile.Name}. Please see https://docs.example/ui-doc-licensed-applications-local-content-repository for the resolution.");
                        currentJob.Result.IsSuccessful = false;
                        currentJob.Result.Cause = DownloadResult.Causes.LocalFileMissing;
                        currentJob.Result.ErrorMessage = $"{currentJob.PayloadFile.Title} requires a manual download of {currentJob.PayloadFile.DestinationFile.Name}. Please see https://docs.example/ui-doc-licensed-applications-local-content-repository for the resolution.\r\n\r\n[{_localContentManager.RootPath}]";
                    }
                }
            }
            else
            {
                // A payload that needs no local content is always downloaded online and then
                // checked.
                _fileDownloader.DownloadFile(currentJob, destinationFile);
                VerifyDownloadedFileDigest(currentJob, destinationFile);
            }
        }

        /// <summary>
        /// Checks the digest only when the downloader reported success. On a mismatch it tries to
        /// decompress the file in place and checks again, so a gzip or deflate body sent by the
        /// server can still be accepted.
        /// </summary>
        private void VerifyDownloadedFileDigest(DownloadJob currentJob, string destinationFile)
        {
            // FileDownloader has to have marked the Result as successful, otherwise the file is
            // left unchecked and the earlier failure stands.
            if (!currentJob.Result.IsSuccessful)
            {
                return;
            }

            try
            {
                FileInfo downloadedFile = new FileInfo(destinationFile);

                // A successful result with no file on disk is turned into DownloadFailed.
                if (!downloadedFile.Exists)
                {
                    _logger?.LogError("Downloaded file does not exist: " + destinationFile);
                    currentJob.Result.IsSuccessful = false;
                    currentJob.Result.Cause = DownloadResult.Causes.DownloadFailed;
                    currentJob.Result.ErrorMessage = "Downloaded file does not exist.";
                    return;
                }

                // Uses the same trailing-byte count and algorithm as the local-content check, so
                // both paths judge files the same way.
                string calculatedDigest = ComputeDigest(destinationFile, currentJob.PayloadFile.RandomByteCount, currentJob.PayloadFile.ExpectedDigestAlgorithm);
                bool digestMatches = string.Compare(currentJob.PayloadFile.ExpectedDigest, calculatedDigest, false) == 0;

                if (!digestMatches)
                {
                    _logger?.LogWarning("Downloaded file digest mismatch. Expected: [" + currentJob.PayloadFile.ExpectedDigest + "], Actual: [" + calculatedDigest + "]");

                    // The size before decompression is kept for CompressedSize and for the ratio.
                    // For example, 500 bytes that become 2000 bytes log a ratio of -300.00%.
                    long originalSize = downloadedFile.Length;
                    // An empty result means the file was left as it was, because it was not
                    // compressed or could not be decompressed.
                    string decompressionAlgorithm = TryDecompressFile(destinationFile, currentJob.PayloadFile);

                    if (!string.IsNullOrEmpty(decompressionAlgorithm))
                    {
                        // Refresh the file info after decompression
                        downloadedFile.Refresh();

                        // The file at destinationFile has been replaced by its decompressed form,
                        // so this hashes the new content.
                        calculatedDigest = ComputeDigest(destinationFile, currentJob.PayloadFile.RandomByteCount, currentJob.PayloadFile.ExpectedDigestAlgorithm);

                        if (string.Compare(currentJob.PayloadFile.ExpectedDigest, calculatedDigest, false) == 0)
                        {
                            currentJob.Result.WasDecompressed = true;
                            currentJob.Result.DecompressionAlgorithm = decompressionAlgorithm;
                            currentJob.Result.CompressedSize = originalSize;
                            _logger?.LogInformation("File was server-side compressed with " + decompressionAlgorithm + ". Successfully decompressed and digest now matches.");
                            _logger?.LogInformation($"Decompression stats - Algorithm: {decompressionAlgorithm}, Compressed size: {originalSize} bytes, Decompressed size: {downloadedFile.Length} bytes, Compression ratio: {(originalSize > 0 ? ((1.0 - (double)downloadedFile.Length / (double)originalSize) * 100).ToString("F2") : "N/A")}%");
                            currentJob.Result.IsSuccessful = true;
                            currentJob.Result.Cause = DownloadResult.Causes.Success;
                            currentJob.Result.Size = downloadedFile.Length;
                        }
                        else
                        {
                            _logger?.LogWarning("After decompression with " + decompressionAlgorithm + ", digest still doesn't match. Expected: [" + currentJob.PayloadFile.ExpectedDigest + "], Actual: [" + calculatedDigest + "]");

                            currentJob.Result.IsSuccessful = false;
                            currentJob.Result.Cause = DownloadResult.Causes.DigestsMismatch;
                            currentJob.Result.ErrorMessage = DescribeDigestMismatch(currentJob.PayloadFile);

                            // Results smaller than 102400 bytes get cause PayloadSize in place of
                            // DigestsMismatch, and a pointer is added to the error message.
                            if (downloadedFile.Length < 102400)
                            {
                                _logger?.LogError("Downloaded file smaller than min payload size. This error appears to be a known error. Please see our KB article https://docs.example/ui-doc-digest-mismatch-download-url for the resolution.");
                                currentJob.Result.Cause = DownloadResult.Causes.PayloadSize;
                                currentJob.Result.ErrorMessage += Environment.NewLine + "This error appears to be a known error. Please see our KB article https://docs.example/ui-doc-digest-mismatch-download-url for the resolution.";
                            }
                        }
                    }
                    else
                    {
                        _logger?.LogWarning("Downloaded file digest mismatch and file is not compressed. Expected: [" + currentJob.PayloadFile.ExpectedDigest + "], Actual: [" + calculatedDigest + "]");

                        currentJob.Result.IsSuccessful = false;
                        currentJob.Result.Cause = DownloadResult.Causes.DigestsMismatch;
                        currentJob.Result.ErrorMessage = DescribeDigestMismatch(currentJob.PayloadFile);

                        if (downloadedFile.Length < 102400)
                        {

                            _logger?.LogError("Downloaded file smaller than min payload size. This error appears to be a known error. Please see our KB article https://docs.example/ui-doc-digest-mismatch-download-url for the resolution.");
                            currentJob.Result.Cause = DownloadResult.Causes.PayloadSize;
                            currentJob.Result.ErrorMessage += Environment.NewLine + "This error appears to be a known error. Please see our KB article https://docs.example/ui-doc-digest-mismatch-download-url for the resolution.";
                        }
                    }
                }
                else
                {
                    _logger?.LogInformation("Downloaded file digest verified successfully");
                }
            }
            catch (Exception ex)
            {
                _logger?.LogException("while verifying digest of downloaded file: " + destinationFile, ex);
                currentJob.Result.IsSuccessful = false;
                currentJob.Result.Cause = DownloadResult.Causes.Other;
                currentJob.Result.ErrorMessage = "An error occurred while verifying the downloaded file: " + ex.Message;
            }
        }

        /// <summary>
        /// Returns "gzip" or "deflate" when the file was decompressed and replaced in place, and an
        /// empty string in every other case. On failure the original file is left as it was.
        /// </summary>
        private string TryDecompressFile(string filePath, PayloadFile payloadFile)
        {
            try
            {
                // The whole file is read into memory for the header check and for the size figures
                // logged later.
                byte[] fileBytes = File.ReadAllBytes(filePath);

                // Only the first two bytes are checked, against the pairs the code treats as gzip
                // and as zlib-wrapped deflate. Files shorter than two bytes match neither.
                bool isGzip = fileBytes.Length >= 2 && fileBytes[0] == 0x1F && fileBytes[1] == 0x8B;
                bool isDeflate = fileBytes.Length >= 2 && fileBytes[0] == 0x78 && (fileBytes[1] == 0x01 || fileBytes[1] == 0x9C || fileBytes[1] == 0xDA);

                if (!isGzip && !isDeflate)
                {
                    _logger?.LogDebug("File does not appear to be gzip, deflate, or brotli compressed based on magic bytes and size.");
                    return string.Empty;
                }

                string compressionType = isGzip ? "gzip" : isDeflate ? "deflate" : "unknown";

                _logger?.LogInformation("Detected " + compressionType + " compressed file. Attempting decompression for: " + payloadFile.Title);
                _logger?.LogDebug($"File: {payloadFile.DestinationFile.Name}, URL: {payloadFile.Source.AbsoluteUri}, Compressed size: {fileBytes.Length} bytes");

                // Output goes to a separate temporary file, so a failed decompression never
                // damages the downloaded file.
                string tempFilePath = filePath + ".decompressed.tmp";

                try
                {
                    using (FileStream compressedStream = new FileStream(filePath, FileMode.Open, FileAccess.Read))
                    using (FileStream decompressedStream = new FileStream(tempFilePath, FileMode.Create, FileAccess.Write))
                    {
                        if (isGzip)
                        {
                            using (System.IO.Compression.GZipStream decompressionStream = new System.IO.Compression.GZipStream(compressedStream, System.IO.Compression.CompressionMode.Decompress))
                            {
                                decompressionStream.CopyTo(decompressedStream);
                            }
                        }
                        else if (isDeflate)
                        {
                            // DeflateStream reads raw deflate data, so the two-byte zlib header is skipped first.
                            compressedStream.Seek(2, SeekOrigin.Begin);
                            using (System.IO.Compression.DeflateStream decompressionStream = new System.IO.Compression.DeflateStream(compressedStream, System.IO.Compression.CompressionMode.Decompress))
                            {
                                decompressionStream.CopyTo(decompressedStream);
                            }
                        }
                    }

                    // Check if decompressed file has content
                    FileInfo decompressedFile = new FileInfo(tempFilePath);
                    // A zero-byte result is treated as a failed detection, and the original file
                    // is kept.
                    if (decompressedFile.Length == 0)
                    {
                        _logger?.LogWarning("Decompression resulted in a zero-byte file. This may not be a valid " + compressionType + " compressed file.");
                        File.Delete(tempFilePath);
                        return string.Empty;
                    }

                    // The delete and move let the decompressed content take the original path.
                    // Both streams were closed at the end of the using blocks above, before this
                    // runs.
                    File.Delete(filePath);
                    File.Move(tempFilePath, filePath);

                    long decompressedSize = decompressedFile.Length;
                    // Computed against the compressed size. For example, 400 compressed bytes that
                    // become 1000 give (400 - 1000) / 400 * 100 = -150.00%.
                    double compressionRatio = ((double)(fileBytes.Length - decompressedSize) / fileBytes.Length) * 100;

                    _logger?.LogInformation($"Successfully decompressed {compressionType} file. Original size: {fileBytes.Length} bytes, Decompressed size: {decompressedSize} bytes, Compression ratio: {compressionRatio:F2}%");

                    return compressionType;
                }
                catch (Exception ex)
                {
                    _logger?.LogException("while decompressing " + compressionType + " file " + filePath, ex);

                    try
                    {
                        if (File.Exists(tempFilePath))
                            File.Delete(tempFilePath);
                    }
                    catch { }

                    return string.Empty;
                }
            }
            catch (Exception ex)
            {
                _logger?.LogException("while checking if file is compressed: " + filePath, ex);
                return string.Empty;
            }
        }

        /// <summary>
        /// Picks the user-facing mismatch text. Only an expected SHA256 digest gets the
        /// catalog-specific explanation, and a null payload gets the generic one.
        /// </summary>
        private static string DescribeDigestMismatch(PayloadFile payloadFile)
        {
            // A SHA256 expectation comes from the external catalog's metadata.
            if (payloadFile?.ExpectedDigestAlgorithm == DigestAlgorithm.Sha256)
            {
                return "The installer does not match the SHA256 hash published for this app by the external catalog, so it was not published. The hash comes from the app vendor's own WinGet metadata, so this usually means the vendor replaced the installer without that metadata being updated.";
            }

            return "The digest of the downloaded file does not match the expected one.";
        }

        /// <summary>
        /// Passes the trailing byte count and the algorithm to PayloadVerifier.ComputeDigest. The
        /// count is logged only when it is positive.
        /// </summary>
        private string ComputeDigest(string filePath, int randomByteCount, DigestAlgorithm algorithm = DigestAlgorithm.Sha1)
        {
            if (randomByteCount > 0)
            {
                _logger?.LogDebug($"Computing digest with hash issue mitigation, ignoring last {randomByteCount} bytes");
            }

            return PayloadVerifier.ComputeDigest(filePath, randomByteCount, algorithm);
        }

        /// <summary>
        /// Disposes the file cache manager passed to the constructor, so that object must not be
        /// used after this retriever is disposed. Later calls do nothing.
        /// </summary>
        protected virtual void Dispose(bool disposing)
        {
            if (!disposedValue)
            {
                if (disposing)
                {
                    _fileCacheMgr?.Dispose();
                }

                disposedValue = true;
            }
        }
        /// <summary>
        /// Suppressing finalization keeps the pattern's usual form even though the class declares
        /// no finalizer.
        /// </summary>
        public void Dispose()
        {
            Dispose(true);
            GC.SuppressFinalize(this);
        }
    }
}
