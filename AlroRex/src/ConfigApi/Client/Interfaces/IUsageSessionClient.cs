using AlroRex.ConfigApi.DTOs;
using System.Threading.Tasks;

namespace AlroRex.ConfigApi.Client.Interfaces;

/// <summary>
/// Reports app-open usage sessions.
/// </summary>
public interface IUsageSessionClient
{
    /// <summary>
    /// Reports an app-open event authenticated as the MELBEREN tenant identified in the request.
    /// This is the trial-expiry path: it survives the license vanishing (the ProductCount=0
    /// zombie state) because the report is identified by tenant JWT rather than the license.
    /// </summary>
    /// <returns>The outcome of the report, used by the caller to gate its local stamp.</returns>
    Task<UsageSessionReportResult> ReportOpenedAuthenticatedAsync(UsageSessionOpenedRequest request);

    /// <summary>
    /// Anonymous app-open report kept only for backward compatibility with pre-tenant-JWT callers.
    /// Prefer <see cref="ReportOpenedAuthenticatedAsync"/>.
    /// </summary>
    Task<bool> ReportOpenedAsync(UsageSessionOpenedRequest request);
}

/// <summary>
/// Outcome of an authenticated app-open usage report.
/// </summary>
public enum UsageSessionReportResult
{
    /// <summary>MELBEREN accepted the report and recorded the session.</summary>
    Reported,

    /// <summary>
    /// MELBEREN actively rejected the report as unauthorized/expired (HTTP 401/403/404).
    /// Callers MUST NOT stamp local state on this outcome.
    /// </summary>
    Unauthorized,

    /// <summary>Transport or server failure (timeout, 5xx, connectivity loss); retryable.</summary>
    Failed,
}
