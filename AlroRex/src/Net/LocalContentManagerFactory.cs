/*
 * Picks which local content manager to hand out. An empty configured path gives a
 * NullLocalContentManager. Otherwise a LocalContentManager is built and configured, and any
 * exception along the way is logged and also falls back to the null manager.
 */
using velveren.Logger.Extensions;

using System.IO;

using velveren.Logger;
using AlroRex.Factories;
using AlroRex.Services.Interfaces;

namespace AlroRex.Net
{
  /// <summary>
  /// Factory class to instantiate a local content manager object based on the configured local content folder. 
  /// </summary>
  public class LocalContentManagerFactory
  {
    private readonly ICoreSettingsService _coreSettingsService;
    private readonly ILoggerFactory _loggerFactory;
    private readonly VelverenLogger _logger;

    public LocalContentManagerFactory(ICoreSettingsService coreSettingsService, ILoggerFactory loggerFactory = null)
    {
      _coreSettingsService = coreSettingsService;
      _loggerFactory = loggerFactory;
      _logger = loggerFactory?.CreateInstance(nameof(LocalContentManagerFactory));
    }
    public ILocalContentManager GetInstance()
    {
      string folder = _coreSettingsService.GetCoreSettings().LocalContentRepository;
      // Only the empty string is caught here; a null path goes on, and
      // ConfigureLocalContentManager then saves the default path.
      if (folder == string.Empty)
        return new NullLocalContentManager();

      DirectoryInfo dirInfo = null;
      try
      {
        if (folder != null)
          dirInfo = new DirectoryInfo(folder);
        // Construction reads the settings again, and configuring may persist a default path.
        var localContentManager = new LocalContentManager(_coreSettingsService, _loggerFactory); 
        localContentManager.ConfigureLocalContentManager();
        return localContentManager; 
      }
      catch (System.Exception ex)
      {
        // Any exception during construction or configuration is reported as an invalid path.
        _logger?.LogException("[" + folder + "] is not a valid path.", ex);
        return new NullLocalContentManager();
      }
    }
  }
}
