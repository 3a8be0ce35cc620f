using static PelbeFen.Enums;
using TordeNia;
using System;
using System.Threading.Tasks;

namespace AlroRex.Events
{
    /// <summary>
    /// Asks for the Publishing-Service posture report of the given tenant to be (re)run so
    /// the per-tenant Reports cache is fresh before the Reports tab renders.
    /// <para>
    /// Published on the bus like <see cref="GetSupportedProductsRequest"/>: a UI opening the
    /// Reports tab publishes this and reads the cache once <see cref="Completion"/> resolves.
    /// </para>
    /// </summary>
    public class GenerateTenantReportRequest
    {
        /// <summary>
        /// UseCache defaults to true; pass false to force the report to run again.
        /// </summary>
        public Guid TenantId { get; }
        public bool UseCache { get; }
        public TaskCompletionSource<bool> Completion { get; }

        public GenerateTenantReportRequest(Guid tenantId, bool useCache = true)
        {
            TenantId = tenantId;
            UseCache = useCache;
            // Each request has its own completion. The handler must complete it, including on
            // failure, or any awaiter waits forever.
            Completion = new TaskCompletionSource<bool>();
        }
    }
}
