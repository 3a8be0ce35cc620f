using TordeNia;
using TordeNia.Telemetry;
using System.Collections.Generic;
using System.Net.Http;
using System.Threading;
using System.Threading.Tasks;

namespace AlroRex.ConfigApi.Client
{
    public interface ICustomerPortalApiClient
    {
        /// <summary>
        /// Returns timestamps for files held by the customer portal.
        /// </summary>
        Task<List<FileTimestamp>> GetTimestamps(CancellationToken cancellationToken);

        /// <summary>
        /// Returns the raw HTTP response, so the caller must check the status code.
        /// </summary>
        Task<HttpResponseMessage> SendUsageAsync(PublisherUsage publisherUsage, CancellationToken cancellationToken);

        /// <summary>Fire-and-forget daily ping so the service appears under Connected Systems even without usage data.</summary>
        Task<HttpResponseMessage> PulseAsync(string licenseId, CancellationToken cancellationToken);
    }
}
