/*
 * Queues log lines from any thread and writes them to files on one background thread, which groups
 * each batch by path, appends the lines and rotates files by size. Callers add items under _gate.
 * WriterLoop takes the whole queue under the same lock and then does the file work outside it, so
 * callers only wait for list operations. Per-path LogFileState keeps the open writer, an estimated
 * file length and the rotation-check timing between batches. Flush queues a marker and waits until
 * everything before it is written and all writers are closed, while Shutdown lets the worker drain
 * the queue before it exits.
 */
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Text.RegularExpressions;
using System.Threading;

namespace velveren.Logger
{
    /// <summary>
    /// Process-wide file logging sink: dedicated worker thread owns open <see cref="StreamWriter"/>s,
    /// so log I/O does not block the calling threads.
    /// </summary>
    internal static class VelverenLogFileSink
    {
        /// <summary>
        /// When the queue holds this many items, each new Enqueue first evicts one queued write.
        /// </summary>
        private const int QueueCapacity = 8192;
        private static readonly TimeSpan RotationCheckInterval = TimeSpan.FromSeconds(30);
        private const int NewLineByteEstimate = 2; // CRLF on Windows

        private static readonly object _gate = new object();
        private static readonly LinkedList<WorkItem> _queue = new LinkedList<WorkItem>();
        /// <summary>
        /// Keyed case-insensitively, so paths that differ only in letter case share one writer and
        /// one rotation state.
        /// </summary>
        private static readonly Dictionary<string, LogFileState> _states = new Dictionary<string, LogFileState>(StringComparer.OrdinalIgnoreCase);
        private static Thread _writerThread;
        private static bool _shutdown;

        static VelverenLogFileSink()
        {
            _writerThread = new Thread(WriterLoop)
            {
                IsBackground = true,
                Name = "VelverenLogFileSink"
            };
            _writerThread.Start();
            // Both events call Shutdown, and its _shutdown check makes the second call return at
            // once.
            AppDomain.CurrentDomain.ProcessExit += (_, __) => Shutdown();
            AppDomain.CurrentDomain.DomainUnload += (_, __) => Shutdown();
        }

        internal static void Enqueue(string fullPath, string text, long maxFileSizeBytes, int maxFileCount)
        {
            // A null or empty path is dropped silently instead of reaching the worker.
            if (string.IsNullOrEmpty(fullPath))
            {
                return;
            }

            WorkItem item = new WorkItem(fullPath, text, maxFileSizeBytes, maxFileCount, null);
            lock (_gate)
            {
                if (_queue.Count >= QueueCapacity)
                {
                    // Flush markers are skipped when evicting, so a pending Flush keeps its place
                    // while the oldest write line is lost.
                    DropOldestWrite();
                }

                _queue.AddLast(item);
                // Wakes the worker if it is blocked in Monitor.Wait in WriterLoop.
                Monitor.Pulse(_gate);
            }
        }

        internal static void Flush()
        {
            ManualResetEventSlim done;
            lock (_gate)
            {
                // After Shutdown the worker may have exited, and nothing would ever set the event.
                if (_shutdown)
                {
                    return;
                }

                done = new ManualResetEventSlim(false);
                // A WorkItem with only a signal is a flush marker: ProcessBatch sets it after
                // writing its batch, including lines queued before the marker.
                _queue.AddLast(new WorkItem(null, null, 0, 0, done));
                Monitor.Pulse(_gate);
            }

            // Waits at most 30 seconds and then returns whether or not the worker has signalled.
            done.Wait(TimeSpan.FromSeconds(30));
            done.Dispose();
        }

        internal static void Shutdown()
        {
            Thread thread;
            lock (_gate)
            {
                if (_shutdown)
                {
                    return;
                }

                _shutdown = true;
                thread = _writerThread;
                // PulseAll releases the worker from Monitor.Wait so it can see _shutdown.
                Monitor.PulseAll(_gate);
            }

            try
            {
                // Join waits up to 10 seconds; the thread is a background thread, so it does not
                // keep the process alive.
                thread?.Join(TimeSpan.FromSeconds(10));
            }
            catch
            {
            }
        }

        /// <summary>Unit tests only: drain queue and close file handles.</summary>
        internal static void ResetForTests()
        {
            // Flush first so that no queued line is written to a writer that is about to be
            // closed.
            Flush();
            lock (_gate)
            {
                foreach (LogFileState state in _states.Values)
                {
                    CloseWriter(state);
                }
                _states.Clear();
            }
        }

        private static void WriterLoop()
        {
            while (true)
            {
                List<WorkItem> batch;
                lock (_gate)
                {
                    while (_queue.Count == 0 && !_shutdown)
                    {
                        Monitor.Wait(_gate);
                    }

                    // The loop only exits once the queue is empty, so items queued before Shutdown
                    // are still written.
                    if (_queue.Count == 0 && _shutdown)
                    {
                        break;
                    }

                    // Copying and clearing the whole queue in one lock lets ProcessBatch do slow
                    // I/O while Enqueue keeps running.
                    batch = new List<WorkItem>(_queue.Count);
                    foreach (WorkItem item in _queue)
                    {
                        batch.Add(item);
                    }

                    _queue.Clear();
                }

                ProcessBatch(batch);
            }

            lock (_gate)
            {
                foreach (LogFileState state in _states.Values)
                {
                    CloseWriter(state);
                }
            }
        }

        private static void ProcessBatch(List<WorkItem> batch)
        {
            // Items for one path stay in queue order, so lines in a file keep the order in which
            // they were enqueued.
            var byPath = new Dictionary<string, List<WorkItem>>(StringComparer.OrdinalIgnoreCase);
            List<ManualResetEventSlim> flushSignals = null;
            foreach (WorkItem item in batch)
            {
                if (item.FlushSignal != null)
                {
                    (flushSignals ?? (flushSignals = new List<ManualResetEventSlim>())).Add(item.FlushSignal);
                    continue;
                }

                if (!byPath.TryGetValue(item.Path, out var list))
                {
                    list = new List<WorkItem>();
                    byPath[item.Path] = list;
                }

                list.Add(item);
            }

            foreach (var kv in byPath)
            {
                try
                {
                    // An exception here abandons only this path's lines; the other paths in the
                    // batch are still written.
                    WritePathBatch(kv.Key, kv.Value);
                }
                catch (Exception)
                {
                    // Sink must not throw on file I/O failures.
                }
            }

            if (flushSignals != null)
            {
                // Closing every writer flushes it and releases the file handles, so a caller
                // returning from Flush can read, move or delete the files.
                foreach (LogFileState state in _states.Values)
                {
                    CloseWriter(state);
                }

                foreach (ManualResetEventSlim signal in flushSignals)
                {
                    signal.Set();
                }
            }
        }

        private static void WritePathBatch(string path, List<WorkItem> items)
        {
            LogFileState state = GetOrCreateState(path);
            // Size and count limits come from the newest item for the path, so a configuration
            // change takes effect from the next batch.
            WorkItem last = items[items.Count - 1];
            VelverenMutexLockProvider.ExecuteWithLock(path, () =>
            {
                EnsureDirectory(state, path);
                // Rotation runs before the writer is opened, because it may close the writer and
                // rename the file it pointed to.
                MaybeRotateAndCleanup(state, path, last.MaxFileSizeBytes, last.MaxFileCount);
                EnsureWriterOpen(state, path);
                StreamWriter w = state.Writer;
                if (w == null)
                {
                    return;
                }

                Stream baseStream = w.BaseStream;
                // Other writers can append through the shared file, so the stream is moved to its
                // real end and the length is read again.
                baseStream.Seek(0, SeekOrigin.End);
                state.TrackedLength = baseStream.Length;
                foreach (WorkItem item in items)
                {
                    w.WriteLine(item.Text);
                    // Counts characters, not encoded bytes, so this is an estimate: a
                    // 100-character line adds 102. The exact size is read again when
                    // MaybeRotateAndCleanup checks.
                    state.TrackedLength += (item.Text?.Length ?? 0) + NewLineByteEstimate;
                }

                // One flush per batch, since AutoFlush is off.
                w.Flush();
            });
        }

        private static LogFileState GetOrCreateState(string path)
        {
            if (!_states.TryGetValue(path, out LogFileState state))
            {
                state = new LogFileState();
                _states[path] = state;
            }

            return state;
        }

        private static void EnsureDirectory(LogFileState state, string path)
        {
            if (state.DirectoryEnsured)
            {
                return;
            }

            string dir = Path.GetDirectoryName(path);
            if (!string.IsNullOrEmpty(dir) && !Directory.Exists(dir))
            {
                Directory.CreateDirectory(dir);
            }

            state.DirectoryEnsured = true;
        }

        private static void EnsureWriterOpen(LogFileState state, string path)
        {
            if (state.Writer != null)
            {
                return;
            }

            // Append mode creates the file if needed. The sharing flags let other processes read,
            // append, rename or delete it while it is open.
            var fs = new FileStream(path, FileMode.Append, FileAccess.Write, FileShare.Read | FileShare.Write | FileShare.Delete);
            state.Writer = new StreamWriter(fs) { AutoFlush = false };
            // Starts the size estimate at the file's existing length, so a reopened file is not
            // counted as empty.
            state.TrackedLength = fs.Length;
        }

        private static void MaybeRotateAndCleanup(LogFileState state, string path, long maxFileSizeBytes, int maxFileCount)
        {
            // Size-based rotation is checked on first write, or when size cap crossed, or every RotationCheckInterval (directory scan).
            DateTime now = DateTime.UtcNow;
            // With the default 10 MB the limit is 10485760 bytes; an estimate at or above it
            // forces a check before the 30-second interval ends.
            bool needCheck = !state.EverChecked
                || (now - state.LastRotationCheckUtc) >= RotationCheckInterval
                || (maxFileSizeBytes > 0 && state.TrackedLength >= maxFileSizeBytes);

            if (!needCheck)
            {
                return;
            }

            state.EverChecked = true;
            state.LastRotationCheckUtc = now;

            string directoryName = Path.GetDirectoryName(path);
            if (string.IsNullOrEmpty(directoryName))
            {
                // A path without a directory part is neither rotated nor cleaned up.
                return;
            }

            long size;
            if (state.Writer != null)
            {
                // Flushing first makes the stream length include the buffered text.
                state.Writer.Flush();
                size = state.Writer.BaseStream.Length;
            }
            else
            {
                var fi = new FileInfo(path);
                size = fi.Exists ? fi.Length : 0L;
            }

            string nameWithoutExt = Path.GetFileNameWithoutExtension(path);
            // Rotation needs the real size to be strictly above the limit, even though the
            // estimate triggered the check at equal size.
            if (maxFileSizeBytes > 0 && size > maxFileSizeBytes)
            {
                CloseWriter(state);
                // The local-time stamp has one-second resolution; a file from an earlier rotation
                // in the same second is deleted so the move can succeed.
                string timestampedFileName = Path.Combine(directoryName, string.Format("{0}-{1:yyyy-MM-dd_HH-mm-ss}.log", nameWithoutExt, DateTime.Now));
                try
                {
                    if (File.Exists(timestampedFileName))
                    {
                        File.Delete(timestampedFileName);
                    }

                    if (File.Exists(path))
                    {
                        File.Move(path, timestampedFileName);
                    }
                }
                catch (Exception)
                {
                }
            }

            // Runs on every check, not only after a rotation, so the number of old files is kept
            // within the limit.
            RemoveOldLogs(directoryName, nameWithoutExt, maxFileCount);
        }

        private static void RemoveOldLogs(string directoryName, string fileNameWithoutExtension, int maxFileCount)
        {
            if (!Directory.Exists(directoryName))
            {
                return;
            }

            // Counts only names with the exact timestamp suffix. This keeps a split log such as
            // "RallaTix-Svc-..." from matching the base log "RallaTix" through the wildcard.
            Regex rotatedPattern = new Regex("^" + Regex.Escape(fileNameWithoutExtension) + @"-\d{4}-\d{2}-\d{2}_\d{2}-\d{2}-\d{2}\.log$", RegexOptions.IgnoreCase);
            // The wildcard narrows the listing and the regex then keeps only names of the exact
            // form name-yyyy-MM-dd_HH-mm-ss.log.
            var logFiles = Directory.EnumerateFiles(directoryName, fileNameWithoutExtension + "-*.log")
                .Where(f => rotatedPattern.IsMatch(Path.GetFileName(f)))
                .ToList();
            if (logFiles.Count <= maxFileCount)
            {
                return;
            }

            // The timestamp has a fixed width, so ordering by name sorts oldest first. With 12
            // files and a limit of 10, the two oldest are deleted; a limit of 0 deletes every
            // rotated file.
            foreach (var logFile in logFiles.OrderBy(f => f).Take(logFiles.Count - maxFileCount))
            {
                try
                {
                    File.Delete(logFile);
                }
                catch (Exception)
                {
                }
            }
        }

        private static void CloseWriter(LogFileState state)
        {
            if (state.Writer == null)
            {
                return;
            }

            try
            {
                state.Writer.Flush();
                state.Writer.Dispose();
            }
            catch
            {
            }
            finally
            {
                // Always cleared, even when Dispose throws, so the next write opens a fresh writer
                // and reads the file length again.
                state.Writer = null;
                state.TrackedLength = 0;
            }
        }

        private static void DropOldestWrite()
        {
            LinkedListNode<WorkItem> scan = _queue.First;
            while (scan != null && scan.Value.FlushSignal != null)
            {
                scan = scan.Next;
            }

            if (scan != null)
            {
                _queue.Remove(scan);
                return;
            }

            // Reached only when every queued item is a flush marker; the first one is removed.
            if (_queue.First != null)
            {
                _queue.RemoveFirst();
            }
        }

        /// <summary>
        /// Either a line write (Path, Text, limits) or a flush marker, which has a non-null
        /// FlushSignal and a null Path.
        /// </summary>
        private sealed class WorkItem
        {
            public WorkItem(string path, string text, long maxFileSizeBytes, int maxFileCount, ManualResetEventSlim flushSignal)
            {
                Path = path;
                Text = text;
                MaxFileSizeBytes = maxFileSizeBytes;
                MaxFileCount = maxFileCount;
                FlushSignal = flushSignal;
            }

            public string Path { get; }
            public string Text { get; }
            public long MaxFileSizeBytes { get; }
            public int MaxFileCount { get; }
            public ManualResetEventSlim FlushSignal { get; }
        }

        /// <summary>
        /// One per log path; holds the writer and the values MaybeRotateAndCleanup uses to decide
        /// when to check the file again.
        /// </summary>
        private sealed class LogFileState
        {
            public StreamWriter Writer { get; set; }
            public long TrackedLength { get; set; }
            public DateTime LastRotationCheckUtc { get; set; }
            public bool DirectoryEnsured { get; set; }
            public bool EverChecked { get; set; }
        }
    }
}
