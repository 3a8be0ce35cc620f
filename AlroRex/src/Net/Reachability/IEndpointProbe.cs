/*
 * Declares one cancellable async check of a URI through a given web proxy, returning a
 * reachability result.
 */
using AlroRex.ConfigApi.DTOs;
using System;
using System.Net;
using System.Threading;
using System.Threading.Tasks;

namespace AlroRex.Net.Reachability
{
    public interface IEndpointProbe
    {
        Task<EndpointReachabilityResult> ProbeAsync(Uri uri, IWebProxy proxy, CancellationToken cancellationToken);
    }
}
