/*
 * Decides where downloaded payloads are cached and serves them from that location. There are two
 * locations: a per-run folder derived from the core settings' temporary location, and, for
 * payloads that the optional shared installer cache reports as eligible, a shared entry leased
 * under a per-instance owner id. Exceptions from the shared cache during eligibility checks, path
 * resolution or verification are logged and treated as "not shared" or "not present", so a run
 * falls back to the per-run cache. Exists verifies shared entries before reporting them but
 * accepts per-run files as they are. Dispose logs the cache size at debug level, ends this run's
 * leases, and then removes the per-run folder, in that order.
 */
using System;
using System.IO;
using velveren.Logger;
using velveren.Logger.Extensions;
using AlroRex.Factories;
using AlroRex.Services.Interfaces;
using AlroRex.Settings;
using CylaTra;

namespace AlroRex.Net
{
    public class FileCacheManager : IFileCacheManager, IDisposable
    {
        /// <summary>
        /// Owned by this instance and disposed last in Dispose(bool), after the shared leases are
        /// released.
        /// </summary>
        private DisposableFolder _cacheFolder;
        private bool disposedValue;
        private readonly ICoreSettingsService _coreSettingsService;
        private readonly VelverenLogger _logger;
        /// <summary>
        /// Optional; when it is null, IsShared returns false and every payload uses the per-run
        /// cache.
        /// </summary>
        private readonly ISharedInstallerCache _sharedCache;

        // Per-instance identity that owns the shared-cache leases taken by this instance; released on Dispose.
        private readonly Guid _owner = Guid.NewGuid();

        public FileCacheManager(ICoreSettingsService coreSettingsService, ILoggerFactory loggerFactory = null, ISharedInstallerCache sharedCache = null)
        {
            _coreSettingsService = coreSettingsService;
            _logger = loggerFactory?.CreateInstance(nameof(FileCacheManager));
            _sharedCache = sharedCache;
            // The folder is resolved once at construction, so later changes to the settings do not
            // move the cache.
            InitializeCacheFolder();
        }

        private void InitializeCacheFolder()
        {
            CoreSettings settings = _coreSettingsService.GetCoreSettings();
            string temporaryFolderLocation = settings.TemporaryFolderLocation;

            // Environment variables such as %TEMP% in the configured location are expanded before
            // it is used as a path.
            string expandedTempFolder = Environment.ExpandEnvironmentVariables(temporaryFolderLocation);

            DirectoryInfo dirInfo = new DirectoryInfo(expandedTempFolder);

            _cacheFolder = new DisposableFolder(expandedTempFolder);
            // DisposableFolder may settle on a folder outside the configured root. When its path
            // does not begin with the expanded root (compared case-insensitively), the alternative
            // folder is still used and only a warning is logged.
            if (!_cacheFolder.FullName.StartsWith(dirInfo.FullName, StringComparison.InvariantCultureIgnoreCase))
            {
                _logger?.LogWarning(
                    $"The cache folder root directory was changed to: [{_cacheFolder.FullName}]. Please ensure the root directory {temporaryFolderLocation} exists and is accessible.");
            }
        }

        public void CopyTo(PayloadFile @file, FileInfo destination)
        {
            // Resolving the path can take a shared-cache lease as a side effect.
            FileInfo source = new FileInfo(GetCachedFilePath(@file));
            _logger?.LogInformation($"Copying file from: [{source.FullName}] to [{destination.FullName}]");

            destination.Directory.Create();

            // Overwrite is true, so an existing file at the destination is replaced;
            // Directory.Create does nothing if the folder already exists.
            source.CopyTo(destination.FullName, true);
        }

        public bool Exists(PayloadFile @file)
        {
            // Exists also goes through GetCachedFilePath, so checking a shared payload already
            // leases its entry.
            var cachedFilePath = GetCachedFilePath(@file);
            if (!File.Exists(cachedFilePath))
            {
                return false;
            }
            // A shared-cache entry must be verified before it is served; a per-run copy is trusted as is.
            if (!IsSharedPath(cachedFilePath))
            {
                return true;
            }
            try
            {
                // An exception during verification counts as "not cached", so the caller treats
                // the payload as absent.
                return _sharedCache.VerifyEntry(@file, cachedFilePath);
            }
            catch (Exception e)
            {
                _logger?.LogException($"while verifying shared installer cache entry [{cachedFilePath}]", e);
                return false;
            }
        }

        public string GetCachedFilePath(PayloadFile @file)
        {
            if (IsShared(@file))
            {
                try
                {
                    // Resolve the shared entry and take this instance's lease on it.
                    string sharedPath = _sharedCache.GetEntryPath(@file);
                    _sharedCache.AcquireLease(_owner, sharedPath);
                    return sharedPath;
                }
                catch (Exception e)
                {
                    _logger?.LogException(
                        $"while resolving shared installer cache entry for [{@file.DestinationFile?.Name}], using per-run cache",
                        e);
                    // fall through: never fail a run because the shared cache itself had a problem
                }
            }

            // Per-run layout is cache folder, then FileId, then destination file name, so two
            // payloads with the same file name but different ids do not collide.
            return GetRunCachePath(@file);
        }

        public bool ShouldCache(PayloadFile @file)
        {
            // A null payload is never cached; otherwise it is cached when it is flagged for
            // caching or when it is eligible for the shared cache.
            return @file != null && (@file.CacheFile || IsShared(@file));
        }

        private string GetRunCachePath(PayloadFile @file)
        {
            return System.IO.Path.Combine(_cacheFolder.FullName, @file.FileId.ToString(), @file.DestinationFile.Name);
        }

        private bool IsShared(PayloadFile @file)
        {
            if (_sharedCache == null || @file == null)
            {
                return false;
            }

            try
            {
                return _sharedCache.IsEligible(@file);
            }
            catch (Exception e)
            {
                _logger?.LogException("while checking shared installer cache eligibility", e);
                return false;
            }
        }

        private bool IsSharedPath(string path)
        {
            string root = _sharedCache?.Root;
            // A null or empty root means no path counts as shared; otherwise the test is a
            // case-insensitive prefix match on the root.
            return !string.IsNullOrEmpty(root) && path.StartsWith(root, StringComparison.OrdinalIgnoreCase);
        }

        /// <summary>
        /// Sums file sizes recursively. A failure on one file skips only that file, while a failure
        /// in the enumeration itself discards the partial totals and returns (0, 0). Example: files
        /// of 10, 20 and 30 bytes give (60, 3); if the 20-byte file vanishes mid-walk, the result
        /// is (40, 2).
        /// </summary>
        internal static (long totalBytes, int fileCount) TryGetFolderSize(string path)
        {
            long totalBytes = 0;
            int fileCount = 0;
            try
            {
                if (string.IsNullOrEmpty(path) || !Directory.Exists(path))
                {
                    return (0, 0);
                }

                foreach (string file in Directory.EnumerateFiles(path, "*", SearchOption.AllDirectories))
                {
                    try
                    {
                        totalBytes += new FileInfo(file).Length;
                        fileCount++;
                    }
                    catch (IOException)
                    {
                        // file vanished mid-enumeration; ignore and keep counting
                    }
                    catch (UnauthorizedAccessException)
                    {
                        // ignore
                    }
                }
            }
            catch (IOException)
            {
                return (0, 0);
            }
            catch (UnauthorizedAccessException)
            {
                return (0, 0);
            }

            return (totalBytes, fileCount);
        }

        #region IDisposable Support

        public void Dispose()
        {
            Dispose(true);
            GC.SuppressFinalize(this);
        }

        protected virtual void Dispose(bool disposing)
        {
            if (!disposedValue)
            {
                if (disposing)
                {
                    try
                    {
                        string cacheFolderPath = _cacheFolder?.FullName;
                        // The whole tree is walked only when debug logging is enabled, because the
                        // walk costs I/O.
                        if (!string.IsNullOrEmpty(cacheFolderPath) && _logger != null && _logger.IsEnabled(Microsoft.Extensions.Logging.LogLevel.Debug))
                        {
                            var (totalBytes, fileCount) = TryGetFolderSize(cacheFolderPath);
                            _logger?.LogDebug($"Perf: content cache peak bytes={totalBytes} files={fileCount}");
                        }
                    }
                    catch (Exception e)
                    {
                        _logger?.LogException(
                            "while measuring the content cache size for perf logging", e);
                    }

                    // Release this instance's leases on shared installer-cache entries before the per-run cache is removed.
                    try
                    {
                        // Leases are released before the per-run folder is disposed; a failure
                        // here is logged and does not stop the folder removal.
                        _sharedCache?.EndRun(_owner);
                    }
                    catch (Exception e)
                    {
                        _logger?.LogException("while releasing shared installer cache leases", e);
                    }

                    _cacheFolder?.Dispose();
                }

                disposedValue = true;
            }
        }

        #endregion
    }
}
