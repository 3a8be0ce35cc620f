using AlroRex.ConfigApi.DTOs;
using System.Threading;
using System.Threading.Tasks;

namespace AlroRex.Services.Interfaces
{
    /// <summary>
    /// Sends one shape of fake <c>NetworkReachabilityModel</c> header to the hub
    /// per <see cref="NetworkReachabilityDebugScenario"/>. Lives in the service
    /// package so it can share the existing <c>VelverenCloudClientService._connection</c>
    /// — that's the only way the header-injection filter applies to
    /// service-originated calls (see the LoggingHttpMessageHandler comment
    /// block in <c>VelverenCloudClientService</c> for why).
    /// </summary>
    public interface INetworkReachabilityDebugSender
    {
        /// <summary>
        /// Sends one sample header for the given scenario and returns the result of the send. The
        /// call can be cancelled.
        /// </summary>
        Task<NetworkReachabilityDebugSendResult> SendSampleAsync(
            NetworkReachabilityDebugScenario scenario,
            CancellationToken cancellationToken);
    }
}
