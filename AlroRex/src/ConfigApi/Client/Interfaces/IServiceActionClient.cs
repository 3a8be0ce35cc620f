using AlroRex.ConfigApi.DTOs;
using System.Threading.Tasks;

namespace AlroRex.ConfigApi.Client.Interfaces;

/// <summary>
/// Sends operational commands to the running service.
/// </summary>
public interface IServiceActionClient
{

    /// <summary>
    /// Returns status used to tell whether the service is alive.
    /// </summary>
    Task<ServiceStatusDto> GetHeartbeatAsync();
    Task PublishCvePatchesAsync();
    Task ReloadSettings();
    /// <summary>
    /// When selectiveSync is true, only the selected products are synced.
    /// </summary>
    Task RunAsync(bool selectiveSync);
    Task RunScheduleAsync(System.Guid scheduleId);
    Task RestartServiceAsync();
    /// <summary>
    /// Registry writes are made by the service process, not by the client.
    /// </summary>
    Task SetRegistryValueAsync(string name, string value);
    Task DeleteRegistryValueAsync(string name);
    /// <summary>
    /// The path is checked on the service host, which can differ from the client machine.
    /// </summary>
    Task<bool> DirectoryExistsAsync(string path);
    /// <summary>
    /// Gets the last emitted service-log path from the running service.
    /// </summary>
    Task<string> GetServiceLogPathAsync();

    /// <summary>
    /// Gets the running service host's installation path from the active process image location.
    /// </summary>
    Task<string> GetServiceInstallPathAsync();

    /// <summary>
    /// Gets whether the running service reports Windows ARM support enabled.
    /// </summary>
    Task<bool> GetArmSupportEnabledAsync();
    /// <summary>
    /// Saves the exported settings to destinationPath and returns whether that succeeded.
    /// </summary>
    Task<bool> DownloadSettingsExportAsync(string destinationPath);
}
