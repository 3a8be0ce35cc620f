using System;
using System.Collections.Concurrent;
using velveren.Logger;
using velveren.Logger.Extensions;

namespace AlroRex.Net
{
    /// <summary>
    /// Coordinates access to download cache entries to prevent race conditions
    /// when multiple concurrent downloads access the same cache file.
    /// 
    /// This class uses per-entry locking (keyed by cache file path) to allow
    /// concurrent downloads of different files while serializing access to the
    /// same cache entry. This prevents deadlocks caused by cross-entry lock nesting.
    /// </summary>
    internal sealed class DownloadCacheCoordinator
    {
        /// <summary>
        /// Gets or creates a lock object for a specific cache file entry.
        /// Uses a per-entry locking strategy to prevent deadlocks from nested lock acquisition.
        /// </summary>
        /// <param name="cacheFilePath">Full path to the cache file</param>
        /// <returns>Lock object for the cache entry</returns>
        internal object GetEntryLock(string cacheFilePath)
        {
            // A new object each call means callers with an empty path never share a lock and are
            // not serialized against each other.
            if (string.IsNullOrEmpty(cacheFilePath))
            {
                // Return a temporary lock if path is invalid
                return new object();
            }

            // GetOrAdd may run the factory more than once under a race, but only one object is
            // ever stored, so all callers for a path lock the same instance. Entries are never
            // removed, so the dictionary grows with each distinct path.
            return _entryLocks.GetOrAdd(cacheFilePath, _ => new object());
        }

        /// <summary>
        /// Thread-safe per-entry lock dictionary keyed by cache file path.
        /// </summary>
        private readonly ConcurrentDictionary<string, object> _entryLocks =
            new ConcurrentDictionary<string, object>(StringComparer.OrdinalIgnoreCase);
    }
}
