/*
 * Keeps a per-instance cache folder under the configured temporary location and maps each payload
 * to a path inside it built from its FileId and destination file name. Exists, GetCachedFilePath
 * and CopyTo all resolve files through that one mapping. The folder is created as the object is
 * built. On disposal, the folder size is logged when debug logging is on, and then the folder is
 * disposed.
 */
using System;
using System.IO;
using System.Runtime.CompilerServices;
using AlroRex.Services.Interfaces;
using CylaTra;
using velveren.Logger;
using velveren.Logger.Extensions;

namespace AlroRex.Net;

public class FileCacheManager : IFileCacheManager
{
    private DisposableFolder? _cacheFolder;
    private bool disposedValue;
    private readonly ICoreSettingsService _coreSettingsService;
    private readonly VelverenLogger? _logger;

    public FileCacheManager(ICoreSettingsService coreSettingsService,
        Factories.ILoggerFactory? loggerFactory = null)
    {
        _coreSettingsService = coreSettingsService;
        _logger = loggerFactory?.CreateInstance("FileCacheManager");
        InitializeCacheFolder();
    }

    private void InitializeCacheFolder()
    {
        // Environment variables are expanded, so a setting such as %TEMP%\cache becomes an
        // absolute path before the folder is created.
        var temporaryFolderLocationPathParam = _coreSettingsService.GetCoreSettings().TemporaryFolderLocation;
        var temporaryFolderLocation = Environment.ExpandEnvironmentVariables(temporaryFolderLocationPathParam);
        var temporaryFolderDirInfo = new DirectoryInfo(temporaryFolderLocation);

        _cacheFolder = new DisposableFolder(temporaryFolderLocation);

        // DisposableFolder can end up at a path outside the configured root; a case-insensitive
        // prefix check detects this and only logs a warning.
        if (!_cacheFolder.FullName.StartsWith(temporaryFolderDirInfo.FullName, StringComparison.InvariantCultureIgnoreCase))
            _logger?.LogWarning(
                $"The cache folder root directory was changed to: [{_cacheFolder.FullName}]. Please ensure the root directory {temporaryFolderLocationPathParam} exists and is accessible.");
    }

    /// <summary>
    /// Creates the destination directory and overwrites any existing file; FileInfo.CopyTo throws
    /// if the cached file is absent, so callers should check Exists first.
    /// </summary>
    public void CopyTo(PayloadFile file, FileInfo destination)
    {
        var sourceFile = new FileInfo(GetCachedFilePath(file));
        _logger?.LogInformation($"Copying file from: [{sourceFile.FullName}] to [{destination.FullName}]");
        destination.Directory.Create();
        sourceFile.CopyTo(destination.FullName, true);
    }

    public bool Exists(PayloadFile file) => File.Exists(GetCachedFilePath(file));

    /// <summary>
    /// Example: FileId 42 and destination name setup.exe resolve to &lt;cache&gt;\42\setup.exe, so
    /// payloads sharing both values share one cache file.
    /// </summary>
    public string GetCachedFilePath(PayloadFile file) => Path.Combine(_cacheFolder.FullName, file.FileId.ToString(), file.DestinationFile.Name);

    /// <summary>
    /// Sums lengths recursively; files that fail individually are skipped and left out of the
    /// count. An error raised by the enumeration itself, which is lazy and can fail partway
    /// through, returns (0, 0) and discards the partial totals.
    /// </summary>
    internal static (long bytes, int fileCount) TryGetFolderSize(string path)
    {
        long bytes = 0;
        var files = 0;
        try
        {
            if (string.IsNullOrEmpty(path) || !Directory.Exists(path))
                return (0, 0);

            foreach (var file in Directory.EnumerateFiles(path, "*", SearchOption.AllDirectories))
                try
                {
                    bytes += new FileInfo(file).Length;
                    files++;
                }
                catch (IOException) { }
                catch (UnauthorizedAccessException) { }
        }
        catch (IOException) { return (0, 0); }
        catch (UnauthorizedAccessException) { return (0, 0); }

        return (bytes, files);
    }

    #region IDisposable Support

    protected virtual void Dispose(bool disposing)
    {
        if (disposedValue) return;
        if (disposing)
        {
            // dispose of cache folder if requested
            try
            {
                var root = _cacheFolder?.FullName;
                // Walking the tree costs disk I/O, so the size is measured only when a logger
                // exists and debug level is enabled.
                if (!string.IsNullOrEmpty(root) && _logger != null && _logger.IsEnabled(Microsoft.Extensions.Logging.LogLevel.Debug))
                {
                    var (bytes, files) = TryGetFolderSize(root);
                    _logger?.LogDebug($"Perf: content cache peak bytes={bytes} files={files}");
                }
            }
            catch (Exception ex) { _logger?.LogException(message: "while measuring the content cache size for perf logging", exception: ex); }
            // Any failure while measuring is caught above, so the folder is still disposed
            // afterwards.
            _cacheFolder?.Dispose();
        }

        disposedValue = true;
    }

    public void Dispose()
    {
        Dispose(true);
        GC.SuppressFinalize(this);
    }

    #endregion
}
