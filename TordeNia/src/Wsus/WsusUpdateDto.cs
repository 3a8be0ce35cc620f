using System;
using System.Collections.Generic;
using static PelbeFen.Enums;
using TordeNia.Dtos;

namespace TordeNia.Wsus;

/// <summary>
/// Data transfer object for WSUS updates.
/// </summary>
public class WsusUpdateDto : PackageDto
{
    /// <summary>
    /// Gets or sets the revision number of the update.
    /// </summary>
    public int RevisionNumber { get; set; }

    /// <summary>
    /// Gets or sets the state of the update.
    /// </summary>
    public WsusUpdateState State { get; set; }

    /// <summary>
    /// Gets or sets the arrival date of the update.
    /// </summary>
    public DateTime ArrivalDate { get; set; }

    /// <summary>
    /// Gets or sets whether the update is approved.
    /// </summary>
    public bool IsApproved { get; set; }

    /// <summary>
    /// Gets or sets whether the update is declined.
    /// </summary>
    public bool IsDeclined { get; set; }

    /// <summary>
    /// Gets or sets whether the update is superseded by another update.
    /// </summary>
    public bool IsSuperseded { get; set; }

    /// <summary>
    /// Gets or sets the list of IDs of superseded packages.
    /// </summary>
    public List<Guid> SupersededPackageIds { get; set; } = new();

    /// <summary>
    /// Gets or sets information about updates that this update supersedes.
    /// </summary>
    public List<SupersededUpdateInfo> SupersededUpdates { get; set; } = new();

    /// <summary>
    /// Gets or sets the content file paths on the WSUS server.
    /// </summary>
    public List<string> ContentPaths { get; set; } = new();
}
