using System;
using System.Threading.Tasks;

namespace AlroRex.Services.Interfaces
{
    /// <summary>
    /// Registered as a hosted service, so the host starts and stops it. Refreshes can also be
    /// started on demand through the methods below.
    /// </summary>
    public interface IIntuneReportBackgroundService : Microsoft.Extensions.Hosting.IHostedService
    {
        /// <summary>
        /// Triggers an immediate refresh of all cached Intune reports
        /// </summary>
        Task GenerateCachedReports(System.Threading.CancellationToken cancellationToken);

        /// <summary>
        /// Generates/refreshes the cached Intune releases for a specific tenant.
        /// Called immediately after connector resolves to compute filtered results.
        /// </summary>
        /// <param name="tenantId">The unique identifier of the tenant.</param>
        /// <param name="useCache">If true, uses cached delta query results
        /// (performance optimization for connect/disconnect cycles). Set to false for forensic/audit scenarios.</param>
        /// <param name="cancellationToken">Cancellation token</param>
        Task GenerateReportForTenantAsync(Guid tenantId, bool useCache, System.Threading.CancellationToken cancellationToken);
    }
}
