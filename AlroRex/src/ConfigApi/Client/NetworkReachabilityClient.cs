/*
 * Wraps the service's network reachability endpoints under api/diagnostics/network: one GET reads
 * a report, and two POSTs start a run or a debug sample. Each method hands an HTTP-verb lambda and
 * a route to the inherited ExecuteRequest, which supplies the uri and token the lambda uses and
 * yields the typed result. The caller's cancellation token is forwarded unchanged.
 */
using AlroRex.ConfigApi.Client.Interfaces;
using AlroRex.ConfigApi.DTOs;
using TallaLin.Interfaces;
using AlroRex.Factories;
using velveren.Logger.Extensions;
using System;
using System.Net.Http;
using System.Threading;
using System.Threading.Tasks;

namespace AlroRex.ConfigApi.Client
{
    /// <summary>
    /// Network reachability diagnostics API client.
    /// </summary>
    public class NetworkReachabilityClient : BaseApiClient, INetworkReachabilityClient
    {
        public NetworkReachabilityClient(
            HttpClient httpClient,
            IRegistry registry,
            ILoggerFactory loggerFactory)
            : base(httpClient, "api/diagnostics/network", registry, loggerFactory)
        {
        }

        /// <inheritdoc/>
        public async Task<EndpointReachabilityReport> GetLastReportAsync(CancellationToken cancellationToken = default(CancellationToken))
        {
            // GET on the bare base route with no suffix; unlike RunAsync it does not POST to /run,
            // yet both read the same report type.
            var report = await ExecuteRequest<EndpointReachabilityReport>(
                (uri, ct) => _httpClient.GetAsync(uri, ct),
                _baseRoute,
                cancellationToken).ConfigureAwait(false);
            return report;
        }

        /// <inheritdoc/>
        public async Task<EndpointReachabilityReport> RunAsync(CancellationToken cancellationToken = default(CancellationToken))
        {
            // POST with a null body; the route suffix /run and the verb are the only differences
            // from GetLastReportAsync.
            var report = await ExecuteRequest<EndpointReachabilityReport>(
                (uri, ct) => _httpClient.PostAsync(uri, null, ct),
                _baseRoute + "/run",
                cancellationToken).ConfigureAwait(false);
            return report;
        }

        /// <inheritdoc/>
        public async Task<NetworkReachabilityDebugSendResult> SendDebugSampleAsync(
            NetworkReachabilityDebugScenario scenario,
            CancellationToken cancellationToken = default(CancellationToken))
        {
            // string.Format turns the enum into its member name as the last path segment, e.g. a
            // member named X gives api/diagnostics/network/debug/X; an undefined numeric value
            // would appear as digits.
            return await ExecuteRequest<NetworkReachabilityDebugSendResult>(
                (uri, ct) => _httpClient.PostAsync(uri, null, ct),
                _baseRoute + string.Format("/debug/{0}", scenario),
                cancellationToken).ConfigureAwait(false);
        }
    }
}
