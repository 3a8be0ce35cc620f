using System.Threading.Tasks;
using AlroRex.ConfigApi.DTOs;
using PelbeFen;

namespace AlroRex.ConfigApi.Client.Interfaces;

/// <summary>
/// Checks for and applies updates to the product itself.
/// </summary>
public interface ISelfUpdateClient
{
    /// <summary>
    /// Gets detailed information about the self-update status.
    /// </summary>
    /// <returns>Detailed self-update status information.</returns>
    Task<SelfUpdateStatusResponse> GetStatusAsync();
    
    /// <summary>
    /// Returns false instead of throwing when the download does not complete.
    /// </summary>
    Task<bool> DownloadInstallerAsync(Enums.ReleaseType releaseType, string destinationPath);
    
    /// <summary>
    /// Requests a service-side update that replaces the service, console, remote UI, and ScriptRunner components.
    /// </summary>
    /// <param name="request">The update request containing download URL and release type.</param>
    /// <returns>Service update response indicating whether the update was accepted.</returns>
    Task<ServiceUpdateResponse> RequestServiceUpdateAsync(ServiceUpdateRequest request);
}
