using AlroRex.ConfigApi.DTOs;
using static PelbeFen.Enums;
using TordeNia;
using System;
using System.Threading.Tasks;

namespace AlroRex.Services.Interfaces;

/// <summary>
/// Manages RallaTix service self-upgrades: version discovery, MSI download, and update triggering.
/// Can be reused by both the schedule-driven auto-upgrade and on-demand UI requests.
/// </summary>
public interface ISelfUpdateService
{
    /// <summary>
    /// Gets the currently installed service version from registry.
    /// </summary>
    Version GetCurrentServiceVersion();

    /// <summary>
    /// Gets latest versions (Preview and Stable) from the notification server.
    /// </summary>
    AvailableReleases GetLatestVersions();

    /// <summary>
    /// Checks whether a newer version is available compared to the currently installed service.
    /// </summary>
    bool IsNewerVersionAvailable();

    /// <summary>
    /// Gets the current self-upgrade status including version info and availability.
    /// </summary>
    SelfUpdateStatusResponse GetStatus();

    /// <summary>
    /// Downloads the selected service MSI installer to a known file path.
    /// </summary>
    void DownloadInstaller(ReleaseType releaseType, String destinationPath);

    /// <summary>
    /// Downloads the selected service MSI installer to a temporary file path.
    /// </summary>
    Task<String> DownloadInstallerToTempFileAsync(ReleaseType releaseType);

    /// <summary>
    /// Applies the MSI service upgrade.
    /// </summary>
    bool ApplyServiceUpdate(String msiPath);

    /// <summary>
    /// Handles a service update request from the secure local config endpoint.
    /// </summary>
    ServiceUpdateResponse RequestServiceUpdate(ServiceUpdateRequest request);

    /// <summary>
    /// Runs scheduled service self-upgrade using known release metadata when a newer version is available.
    /// </summary>
    bool PerformScheduledUpgrade(Boolean allowPreviewBuilds, Int32 selfUpgradeRing);

    /// <summary>
    /// Checks whether a deferred self-upgrade should be installed now because a candidate version
    /// was detected earlier.
    /// </summary>
    Boolean CheckForPendingSelfUpgrade(Boolean allowPreviewBuilds);

    /// <summary>
    /// Attempts to untag the machine registry for auto-upgrade by clearing the upgrade data and restoring
    /// the previous version number.
    /// </summary>
    void UntagRegistryForAutoUpgrade();

    /// <summary>
    /// Gets the last self-update check date.
    /// </summary>
    String GetLastCheckDate();

    /// <summary>
    /// Gets the upgrade version that was last attempted.
    /// </summary>
    Version GetNextVersion();
}
