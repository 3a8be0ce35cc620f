using AlroRex.ConfigApi.DTOs;
using System;
using System.Diagnostics;
using System.Net;
using System.Net.Http;
using System.Threading;
using System.Threading.Tasks;
using static PelbeFen.Enums;

namespace AlroRex.Net.Reachability
{
    /// <summary>
    /// Probes one endpoint with an HTTP HEAD request: any answer means the endpoint is reachable,
    /// a server error (5xx) that it is degraded, no answer that it is unreachable.
    /// </summary>
    public class EndpointProbe : IEndpointProbe
    {
        private static readonly TimeSpan _timeout = TimeSpan.FromSeconds(15);

        public async Task<EndpointReachabilityResult> ProbeAsync(Uri uri, IWebProxy proxy, CancellationToken cancellationToken)
        {
            var result = new EndpointReachabilityResult
            {
                Host = uri.Host,
                Port = uri.Port,
                Scheme = uri.Scheme,
                ViaProxy = proxy != null && !proxy.IsBypassed(uri)
            };

            var handler = new HttpClientHandler { Proxy = proxy, UseProxy = proxy != null, AllowAutoRedirect = false };
            using (var client = new HttpClient(handler) { Timeout = _timeout })
            using (var request = new HttpRequestMessage(HttpMethod.Head, uri))
            {
                var stopwatch = Stopwatch.StartNew();
                try
                {
                    using (HttpResponseMessage response = await client.SendAsync(request, cancellationToken).ConfigureAwait(false))
                    {
                        result.LatencyMs = stopwatch.ElapsedMilliseconds;
                        result.Status = (int)response.StatusCode >= 500
                            ? EndpointReachabilityStatus.Degraded
                            : EndpointReachabilityStatus.Reachable;
                        result.Detail = $"HTTP {(int)response.StatusCode}";
                    }
                }
                catch (Exception ex) when (!cancellationToken.IsCancellationRequested)
                {
                    // A timeout surfaces as a cancelled task whose token is not the caller's.
                    result.Status = EndpointReachabilityStatus.Unreachable;
                    result.Detail = ex is TaskCanceledException ? "Timed out" : (ex.InnerException ?? ex).Message;
                }
            }

            return result;
        }
    }
}
