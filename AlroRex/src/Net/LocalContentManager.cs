/*
 * Finds payload files in a local folder tree named in core settings, and deletes files that
 * callers have marked as used. The constructor reads the settings once.
 * ConfigureLocalContentManager must run before RetrieveFile or RootPath, because it creates the
 * root DirectoryInfo; it also saves a default path to settings when none is set. RetrieveFile
 * searches by name through all subfolders, retries with the URI-unescaped name, and chooses among
 * several matches by comparing digests. MarkForDeletion adds paths to a list that DeleteUsedFiles
 * later walks, and LocalContentManagerBase checks whether a URI points at the local repository
 * share.
 */
using Microsoft.Win32;

using velveren.Logger;
using velveren.Logger.Extensions;

using AlroRex.Factories;
using AlroRex.Net;
using AlroRex.Settings;

using TallaLin.Implementations;
using TallaLin.Interfaces;

using AlroRex.Services.Interfaces;

using System;
using System.Collections.Generic;
using System.IO;

namespace AlroRex.Net
{
  /// <summary>
  /// Provides access to a Local Content Manager that can be used to store and retrieve files from a local directory.
  /// </summary>
  public class LocalContentManager : LocalContentManagerBase, ILocalContentManager
  {
    #region -- Attributes
    /// <summary>
    /// Stays null until ConfigureLocalContentManager runs, and RetrieveFile and RootPath both
    /// dereference it.
    /// </summary>
    private DirectoryInfo _rootFolder;
    private readonly ICoreSettingsService _coreSettingsService;

    /// <summary>
    /// Filled by MarkForDeletion and read by DeleteUsedFiles and UsedFilesCount; paths are kept as
    /// given, duplicates included.
    /// </summary>
    private readonly List<string> _usedFiles = new List<string>();
    /// <summary>
    /// If the registry lookup returns an empty string, Path.Combine yields the relative path
    /// "StagedContent".
    /// </summary>
    private readonly string _defaultLocalContentPath = Path.Combine(GetInstallDirectory(), "StagedContent");

    private readonly VelverenLogger _logger;
    #endregion -- Attributes
    public LocalContentManager(ICoreSettingsService coreSettingsService, ILoggerFactory loggerFactory = null)
    {
      // Without a factory the logger is null, and every log call uses ?. so logging stays
      // optional.
      _logger = loggerFactory?.CreateInstance(nameof(LocalContentManager));
      _coreSettings = coreSettingsService.GetCoreSettings();
      _coreSettingsService = coreSettingsService;
      // These values are taken from the settings read at construction;
      // ConfigureLocalContentManager reads them again from fresh settings.
      IsPrimarySource = _coreSettings.UseLocalContentRepositoryAsPrimarySource;
      LocalContentPath = _coreSettings.LocalContentRepository;
      FileSystemProvider = new FileSystemProvider();
      CryptoProvider = new CryptographyProvider();
    }
    #region -- Methods
    public void ConfigureLocalContentManager()
    {
      // Reloads the settings so that changes saved since construction are seen.
      _coreSettings = _coreSettingsService.GetCoreSettings();

      // Logs LocalContentPath as it stood before a default could replace it.
      _logger?.LogInformation("Initializing LocalContentManager with path: [" + LocalContentPath + "]");

      // A null or empty path is replaced by the default, which is stored in the property and saved
      // through SaveCoreSettings so later loads see it too.
      if (string.IsNullOrEmpty(_coreSettings.LocalContentRepository))
      {
        _logger?.LogWarning("LocalContentPath is not configured. Setting to default " + _defaultLocalContentPath);
        LocalContentPath = _defaultLocalContentPath;

        _coreSettings.LocalContentRepository = LocalContentPath;
        _coreSettingsService.SaveCoreSettings(_coreSettings);

      }
      // A missing folder is only logged here; RetrieveFile checks Exists and returns null in that
      // case.
      _rootFolder = new DirectoryInfo(_coreSettings.LocalContentRepository);
      if (!_rootFolder.Exists)
      {
        _logger?.LogWarning("The local content directory " + LocalContentPath + " does not exist.");
      }

      IsPrimarySource = _coreSettings.UseLocalContentRepositoryAsPrimarySource;
    }

    /// <summary>
    /// Method that deletes the files marked for deletion.
    /// </summary>
    public void DeleteUsedFiles()
    {
      // The outer try guards the loop itself, and the inner try handles each file, so one failed
      // delete does not stop the rest.
      try
      {
        _logger?.LogInformation("Cleaning the local content folder...");
        foreach (string filePath in _usedFiles)
        {
          // Paths that no longer exist are skipped without logging.
          if (File.Exists(filePath))
          {
            try
            {
              _logger?.LogDebug("Deleting " + filePath);
              FileSystemProvider.DeleteFile(filePath);
            }
            catch (Exception ex)
            {
              _logger?.LogException("while deleting a file from the local content folder", ex);
            }
          }
        }

      }
      catch (Exception ex)
      {
        _logger?.LogException("while deleting files from the local content folder", ex);
      }
    }

    public void MarkForDeletion(string filePath)
    {
      // The path is not checked, so null, missing or repeated paths are all accepted.
      _usedFiles.Add(filePath);
    }
    /// <summary>
    /// Method that retrieves a file from the local content repository. If the file is not found, the unescaped file name is searched. If several files match, it compares their digest with the expected digest.
    /// </summary>
    /// <param name="filename"></param>
    /// <param name="expectedDigest"></param>
    /// <returns></returns>
    public FileInfo RetrieveFile(string filename, string expectedDigest)
    {
      // A missing root gives null, the same result as a file that is not found.
      if (!_rootFolder.Exists)
      {
        _logger?.LogWarning($"The local content folder {_rootFolder.FullName} does not exist.");
        return null;
      }

      _logger?.LogInformation($"Searching {filename} in {_rootFolder.FullName} or one of its subfolders…");

      // Searches the whole tree under the root, not just the top folder.
      FileInfo[] files = FileSystemProvider.GetFiles(_rootFolder, filename, SearchOption.AllDirectories);
      if (files.Length == 0)
      {
        // For example, "My%20File.zip" becomes "My File.zip" for the second search, and later log
        // lines use the unescaped name.
        filename = Uri.UnescapeDataString(filename);
        _logger?.LogDebug($"Trying to search for the unescaped file name: {filename}");
        files = FileSystemProvider.GetFiles(_rootFolder, filename, SearchOption.AllDirectories);
        if (files.Length == 0)
        {
          _logger?.LogInformation("Cannot find " + filename + " in the local content repository.");
          return null;
        }

        _logger?.LogInformation($"Found {filename} in the local content repository with the unescaped file name.");
      }

      // A single match is returned without checking its digest.
      if (files.Length == 1)
      {
        _logger?.LogDebug("Found " + filename + " in the local content repository [FullName: " + files[0].FullName + "]");
        return files[0];
      }
      // With several matches, the first one whose digest equals expectedDigest is returned, in the
      // order GetFiles gives; the comparison is an exact string match.
      _logger?.LogInformation(string.Format("{0} files have been found in the local content repository. Trying to identify the right file with the digest…", files.Length));
      foreach (FileInfo file in files)
      {
        string actualDigest = CryptoProvider.GetDigest(file.FullName);
        if (actualDigest == expectedDigest)
        {
          _logger?.LogInformation(file.FullName + " has a matching digest.");
          return file;
        }
        else
        {
          _logger?.LogWarning("Digest of " + file.FullName + " doesn't match the expected digest.");
          _logger?.LogDebug("Actual digest: [" + actualDigest + "], expected digest: [" + expectedDigest + "]");
        }
      }

      // If no digest matches, the result is null, as it is when nothing is found.
      _logger?.LogWarning("Unable to guess which file is the right one (based on digest).");
      return null;
    }

    /// <summary>
    /// Reads the "Path" value under the HKLM key. Any exception is swallowed and an empty string is
    /// returned. The method is static because a field initializer calls it.
    /// </summary>
    private static string GetInstallDirectory()
    {
      var path = string.Empty;
      try
      {
        using (RegistryKey registryKey = Microsoft.Win32.Registry.LocalMachine)
        {
          using (RegistryKey key = registryKey.OpenSubKey(@"SOFTWARE\RallaTix Publishing Service"))
          {
            if (key != null)
            {
              path = key.GetValue("Path", string.Empty).ToString();
            }
          }
        }

      }
      catch (Exception)
      {

      }
      return path;

    }

    #endregion -- Methods

    #region -- Properties
    /// <summary>
    /// Replaced each time ConfigureLocalContentManager runs.
    /// </summary>
    public CoreSettings _coreSettings { get; set; }
    public ICryptographyProvider CryptoProvider { get; set; }
    public IFileSystemProvider FileSystemProvider { get; set; }
    public bool IsPrimarySource { get; set; }
    /// <summary>
    /// Dereferences _rootFolder, so it needs ConfigureLocalContentManager to have run first.
    /// </summary>
    public string RootPath => _rootFolder.FullName;
    public string LocalContentPath { get; set; }
    public int UsedFilesCount => _usedFiles.Count;

    #endregion -- Properties
  }

  public class LocalContentManagerBase
  {
    public const string LOCAL_CONTENT_URI = @"\\localhost\rallatixrepository";
    /// <summary>
    /// Lowercases the URI and tests whether it starts with the share either in its UNC form or in
    /// its file: URI form.
    /// </summary>
    public bool RequiresManualDownload(Uri uri) =>
      uri.OriginalString.ToLower(System.Globalization.CultureInfo.InvariantCulture).StartsWith(LOCAL_CONTENT_URI) ||
      uri.OriginalString.ToLower(System.Globalization.CultureInfo.InvariantCulture).StartsWith(new Uri(LOCAL_CONTENT_URI).AbsoluteUri);
  }
}
