using System;

namespace AlroRex.ConfigApi.DTOs;

/// <summary>
/// Response model for the service self-update status query
/// </summary>
public class SelfUpdateStatusResponse
{
    /// <summary>
    /// Currently installed service version
    /// </summary>
    public string ServiceVersion { get; set; }

    /// <summary>
    /// Latest available production version
    /// </summary>
    public string LatestProductionVersion { get; set; }

    /// <summary>
    /// Latest available preview version
    /// </summary>
    public string LatestPreviewVersion { get; set; }

    /// <summary>
    /// Latest available Internal Preview version
    /// </summary>
    public string LatestInternalPreviewVersion { get; set; }

    /// <summary>
    /// Latest available Private Preview version
    /// </summary>
    public string LatestPrivatePreviewVersion { get; set; }

    /// <summary>
    /// True if update is available and can be applied
    /// </summary>
    public bool IsServiceUpdateAvailable { get; set; }

    /// <summary>
    /// True if preview updates are enabled in configuration
    /// </summary>
    public bool IsPreviewEnabled { get; set; }

    /// <summary>
    /// True if Internal Preview updates are enabled in configuration
    /// </summary>
    public bool IsInternalPreviewEnabled { get; set; }

    /// <summary>
    /// True if Private Preview updates are enabled in configuration
    /// </summary>
    public bool IsPrivatePreviewEnabled { get; set; }

    /// <summary>
    /// Minimum version for the active release type
    /// </summary>
    public string MinimumVersion { get; set; }

    /// <summary>
    /// UTC timestamp of last version check
    /// </summary>
    public DateTime? LastCheckUtc { get; set; }

    /// <summary>
    /// True if update is currently in progress
    /// </summary>
    public bool IsUpdateInProgress { get; set; }

    /// <summary>
    /// Username/source that initiated the update
    /// </summary>
    public string UpdateInitiatedBy { get; set; }
}
