using AlroRex.Events;
using AlroRex.Factories;
using System;
using System.Threading;
using System.Net.Http;
using System.Web.Http;

namespace AlroRex.ConfigApi.Controllers
{
    /// <summary>
    /// Provides a heartbeat endpoint for checking the status of the service.
    /// </summary>
    public class HeartbeatController : VelverenApiController
    {
        /// <summary>
        /// Initializes a new instance of the <see cref="HeartbeatController"/> class.
        /// </summary>
        public HeartbeatController(IEventAggregator eventAggregator, ILoggerFactory loggerFactory, CancellationTokenSource cancellationTokenSource) :
            base(eventAggregator, cancellationTokenSource.Token, loggerFactory.CreateInstance(nameof(HeartbeatController)))
        {
            
        }

        /// <summary>
        /// Gets a heartbeat response indicating the server is running.
        /// </summary>
        /// <returns>IHttpActionResult.</returns>
        [HttpGet]
        [AllowAnonymous]
        public async System.Threading.Tasks.Task<IHttpActionResult> GetAsync()
        {
            // The lambda never awaits, so it runs synchronously. Wrapping it still gives timing,
            // the standard error mapping and the request-body drain.
            return await ExecuteServiceMethodAsync(async () =>
            {
                return Ok(new HeartbeatResponse
                {
                    ServerName = System.Net.Dns.GetHostName(),
                    Version = System.Reflection.Assembly.GetExecutingAssembly().GetName().Version.ToString()
                });
            }, "while getting heartbeat response").ConfigureAwait(false);
        }
    }

    /// <summary>
    /// Body of the heartbeat. ServerName is the host's DNS name, and Version is the version of the
    /// assembly holding this controller.
    /// </summary>
    public class HeartbeatResponse
    {
        public string ServerName { get; set; }
        public string Version { get; set; }
    }
}
