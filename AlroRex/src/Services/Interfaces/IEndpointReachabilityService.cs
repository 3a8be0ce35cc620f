/*
 * Runs an endpoint reachability check asynchronously with cancellation, and exposes a LastReport
 * property beside it.
 */
using AlroRex.ConfigApi.DTOs;
using System.Threading;
using System.Threading.Tasks;

namespace AlroRex.Services.Interfaces
{
    public interface IEndpointReachabilityService
    {
        EndpointReachabilityReport LastReport { get; }

        Task<EndpointReachabilityReport> RunAsync(CancellationToken cancellationToken);
    }
}
