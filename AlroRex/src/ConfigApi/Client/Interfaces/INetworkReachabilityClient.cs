/*
 * Reads the last endpoint reachability report or runs a new check that returns one. It can also
 * send a debug sample for a chosen scenario.
 */
using AlroRex.ConfigApi.DTOs;
using System.Threading;
using System.Threading.Tasks;

namespace AlroRex.ConfigApi.Client.Interfaces;

public interface INetworkReachabilityClient
{
    Task<EndpointReachabilityReport> GetLastReportAsync(CancellationToken cancellationToken = default);
    Task<EndpointReachabilityReport> RunAsync(CancellationToken cancellationToken = default);
    Task<NetworkReachabilityDebugSendResult> SendDebugSampleAsync(NetworkReachabilityDebugScenario scenario, CancellationToken cancellationToken = default);
}
