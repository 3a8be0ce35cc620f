using AlroRex.ConfigApi.DTOs;
using AlroRex.Extensions;
using AlroRex.Services.Interfaces;
using System;
using System.Net;
using System.Threading.Tasks;
using System.Web.Http;
using AlroRex.Events;
using AlroRex.Factories;

namespace AlroRex.ConfigApi.Controllers
{
    /// <summary>
    /// Network reachability diagnostics.
    /// </summary>
    public class NetworkReachabilityController : VelverenApiController
    {
        /// <summary>
        /// All routes sit under this prefix. None of the endpoints has a local group check, only
        /// [Authorize].
        /// </summary>
        private const string _baseRoute = "api/diagnostics/network";

        private readonly IEndpointReachabilityService _reachabilityService;
        private readonly INetworkReachabilityDebugSender _debugSender;


        public NetworkReachabilityController(
            IEndpointReachabilityService reachabilityService,
            INetworkReachabilityDebugSender debugSender,
            IEventAggregator eventAggregator,
            ILoggerFactory loggerFactory,
            System.Threading.CancellationTokenSource cancellationTokenSource)
            : base(eventAggregator, cancellationTokenSource.Token, loggerFactory.CreateInstance(nameof(NetworkReachabilityController)))
        {
            _reachabilityService = reachabilityService;
            _debugSender = debugSender;
        }


        /// <summary>
        /// Returns the last network reachability report.
        /// Responds 204 No Content when no report has been produced yet.
        /// </summary>
        [HttpGet]
        [Authorize]
        [Route(_baseRoute)]
        public async Task<IHttpActionResult> GetLastReportAsync()
        {
            // The body is synchronous, so it is wrapped in Task.FromResult to fit
            // ExecuteServiceMethodAsync.
            var response = await ExecuteServiceMethodAsync(() =>
            {
                EndpointReachabilityReport lastReport = _reachabilityService.LastReport;
                // Before the first run there is no report (null), and this is answered with 204
                // instead of an empty body.
                IHttpActionResult actionResult = lastReport != null
                    ? Ok(lastReport)
                    : StatusCode(HttpStatusCode.NoContent);

                return System.Threading.Tasks.Task.FromResult(actionResult);
            }, "while reading the last network reachability report").ConfigureAwait(false);

            return response;
        }

        /// <summary>
        /// Runs the network reachability check now and returns the resulting report.
        /// </summary>
        [HttpPost]
        [Authorize]
        [Route(_baseRoute + "/run")]
        [AllowReadOnlyUiSession]
        public async Task<IHttpActionResult> RunAsync()
        {
            // AllowReadOnlyUiSession opens this endpoint to read-only UI sessions. The check runs
            // within the request and is cancelled by the controller's token.
            var response = await ExecuteServiceMethodAsync(async () =>
            {
                EndpointReachabilityReport report = await _reachabilityService.RunAsync(_cancellationToken).ConfigureAwait(false);
                return Ok(report);
            }, "while running the network reachability check").ConfigureAwait(false);

            return response;
        }

        /// <summary>
        /// Sends a sample network reachability report for the given scenario.
        /// </summary>
        [HttpPost]
        [Authorize]
        [Route(_baseRoute + "/debug/{scenario}")]
        public async Task<IHttpActionResult> SendDebugSampleAsync(NetworkReachabilityDebugScenario scenario)
        {
            // scenario is bound from the route segment.
            var response = await ExecuteServiceMethodAsync(async () =>
            {
                NetworkReachabilityDebugSendResult result = await _debugSender.SendSampleAsync(scenario, _cancellationToken).ConfigureAwait(false);
                return Ok(result);
            }, "while sending the sample network reachability report").ConfigureAwait(false);

            return response;
        }
    }
}
