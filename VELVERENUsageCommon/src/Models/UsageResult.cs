using System.Net;

namespace VELVEREN.Usage.Common.Models;

/// <summary>
/// Outcome of posting a usage report. Callers that want structured retry
/// inspect Success and IsRetryable.
/// </summary>
[System.Obsolete("Use velveren.usage.common.UsageResult. Retained for backward compatibility.")]
public sealed record UsageResult
{
    /// <summary>
    /// Nothing here ties Success to StatusCode or to the error fields. Whoever builds the result
    /// sets each one independently.
    /// </summary>
    public bool Success { get; init; }
    public HttpStatusCode? StatusCode { get; init; }
    public string? RecordId { get; init; }
    public string? ErrorType { get; init; }
    public string? ErrorMessage { get; init; }

    /// <summary>
    /// True when the failure is transient and a retry is meaningful.
    /// </summary>
    public bool IsRetryable { get; init; }
}
