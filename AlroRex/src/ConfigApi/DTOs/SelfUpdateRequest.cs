using static PelbeFen.Enums;

namespace AlroRex.ConfigApi.DTOs;

/// <summary>
/// Request model for a service self-update
/// </summary>
public class ServiceUpdateRequest
{
    /// <summary>
    /// Release type to update to
    /// </summary>
    public ReleaseType ReleaseType { get; set; }

    /// <summary>
    /// Username or source requesting the update
    /// </summary>
    public string RequestedBy { get; set; }

    /// <summary>
    /// True if initiated by a user in the UI, false if initiated by a schedule or internal process.
    /// </summary>
    public bool IsUserInitiated { get; set; }
}

/// <summary>
/// Response model for a service self-update request
/// </summary>
public class ServiceUpdateResponse
{
    /// <summary>
    /// True if update request was accepted
    /// </summary>
    public bool Accepted { get; set; }

    /// <summary>
    /// Human-readable message describing what happened
    /// </summary>
    public string Message { get; set; }

    /// <summary>
    /// Target version that will be installed (if accepted)
    /// </summary>
    public string TargetVersion { get; set; }
}
