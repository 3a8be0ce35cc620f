using System;

namespace TordeNia.Wsus;

/// <summary>
/// Represents information about a superseded update.
/// </summary>
public class SupersededUpdateInfo
{
    /// <summary>
    /// Gets or sets the Update ID.
    /// </summary>
    public Guid UpdateId { get; set; }

    /// <summary>
    /// Gets or sets the title of the superseded update.
    /// </summary>
    public string Title { get; set; } = string.Empty;

    /// <summary>
    /// Gets or sets the arrival date of the superseded update.
    /// </summary>
    public DateTime? ArrivalDate { get; set; }

    /// <summary>
    /// Gets a display-friendly arrival date string.
    /// </summary>
    public string ArrivalDateDisplay => ArrivalDate?.ToString("yyyy-MM-dd") ?? "N/A";
}
