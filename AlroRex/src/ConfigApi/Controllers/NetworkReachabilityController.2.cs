using AlroRex.ConfigApi.DTOs;
using AlroRex.Events;
using AlroRex.Factories;
using AlroRex.Services.Interfaces;
using System;
using System.Net;
using System.Threading;
using System.Threading.Tasks;
using System.Web.Http;

namespace AlroRex.ConfigApi.Controllers
{
    /// <summary>
    /// API endpoints for the network reachability check.
    /// </summary>
    public class NetworkReachabilityController : VelverenApiController
    {
        private const string _baseRoute = "api/diagnostics/network";

        /// <summary>
        /// The endpoint reachability service.
        /// </summary>
        private readonly IEndpointReachabilityService _reachabilityService;

        /// <summary>
        /// The network reachability debug sender.
        /// </summary>
        private readonly INetworkReachabilityDebugSender _debugSender;

		public NetworkReachabilityController(IEndpointReachabilityService reachabilityService, INetworkReachabilityDebugSender debugSender, IEventAggregator eventAggregator, ILoggerFactory loggerFactory,
            CancellationTokenSource cancellationTokenSource) : base(eventAggregator, cancellationTokenSource.Token, loggerFactory.CreateInstance(nameof(NetworkReachabilityController)))
        {
            _reachabilityService = reachabilityService;
            _debugSender = debugSender;
        }

        /// <summary>
        /// Returns the most recent network reachability report, or <c>204 No Content</c> if a check
        /// has not completed yet.
        /// </summary>
        [HttpGet]
        [Route("api/diagnostics/network")]
        [Authorize]
        public async Task<IHttpActionResult> GetLastReportAsync()
        {
            // Reading the last report needs no awaiting, so a completed task is returned directly.
            var result = await ExecuteServiceMethodAsync(() =>
            {
                var report = _reachabilityService.LastReport;
                // A null report means no check has finished yet, which is reported as 204 rather
                // than an error.
                return Task.FromResult(report != null ? Ok(report) : (IHttpActionResult)StatusCode(HttpStatusCode.NoContent));
            }, "while reading the last network reachability report").ConfigureAwait(false);

            return result;
        }

        /// <summary>
        /// Runs the network reachability check and returns the report.
        /// </summary>
        [HttpPost]
        [Route("api/diagnostics/network/run")]
        [Authorize]
        [AllowReadOnlyUiSession]
        public async Task<IHttpActionResult> RunAsync()
        {
            var result = await ExecuteServiceMethodAsync(async () =>
            {
                // The shared cancellation token stops a running check when the service shuts down.
                var report = await _reachabilityService.RunAsync(_cancellationToken).ConfigureAwait(false);
                return Ok(report);
            }, "while running the network reachability check").ConfigureAwait(false);

            return result;
        }

        /// <summary>
        /// Sends a sample network reachability report for the given scenario.
        /// </summary>
        /// <param name="scenario">The sample scenario to send.</param>
        [HttpPost]
        [Route("api/diagnostics/network/debug/{scenario}")]
        [Authorize]
        public async Task<IHttpActionResult> SendDebugSampleAsync(NetworkReachabilityDebugScenario scenario)
        {
            var result = await ExecuteServiceMethodAsync(async () =>
            {
                var response = await _debugSender.SendSampleAsync(scenario, _cancellationToken).ConfigureAwait(false);
                return Ok(response);
            }, "while sending the sample network reachability report").ConfigureAwait(false);

            return result;
        }
    }
}
