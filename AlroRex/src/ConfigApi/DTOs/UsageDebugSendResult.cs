namespace AlroRex.ConfigApi.DTOs;

/// <summary>
/// Result of building and posting one usage report for Diagnostics.
/// </summary>
public class UsageDebugSendResult
{
    /// <summary>Pretty-printed JSON when the payload could be built; otherwise an error summary.</summary>
    public string Report { get; set; }

    /// <summary><c>true</c> when the POST completed successfully.</summary>
    public bool Success { get; set; }

    /// <summary><c>true</c> when send was skipped.</summary>
    public bool Skipped { get; set; }

    /// <summary>Resolved usage endpoint URL when available.</summary>
    public string Endpoint { get; set; }

    /// <summary>HTTP status when a response was received.</summary>
    public int? StatusCode { get; set; }

    /// <summary>
    /// Reason the send was skipped, when <see cref="Skipped"/> is true.
    /// </summary>
    public string Reason { get; set; }

    /// <summary>Human-readable detail for skip or failure paths.</summary>
    public string ErrorMessage { get; set; }
}
