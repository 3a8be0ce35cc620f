using AlroRex.Events;
using AlroRex.Factories;
using AlroRex.Services.Interfaces;
using System;
using System.Threading;
using System.Threading.Tasks;
using System.Web.Http;

namespace AlroRex.ConfigApi.Controllers
{
    /// <summary>
    /// API endpoint for the caller's permissions.
    ///
    /// Open to any authenticated caller — it reports what the caller is permitted to do rather
    /// than being a protected action.
    /// </summary>
    public class PermissionsController : VelverenApiController
    {
        /// <summary>
        /// Routes below repeat this prefix as a literal, so editing it changes no endpoint.
        /// </summary>
        private const string _baseRoute = "api/permissions";

        /// <summary>
        /// The permissions service.
        /// </summary>
        private readonly IPermissionsService _permissionsService;

        public PermissionsController(IPermissionsService permissionsService, IEventAggregator eventAggregator, ILoggerFactory loggerFactory, 
            CancellationTokenSource cancellationTokenSource) : base(eventAggregator, cancellationTokenSource.Token, loggerFactory.CreateInstance(nameof(PermissionsController)))
        {
            _permissionsService = permissionsService;
        }

        /// <summary>
        /// Gets the caller's resolved permissions.
        /// </summary>
        [HttpGet]
        [Route("api/permissions")]
        [Authorize]
        public async Task<IHttpActionResult> GetAsync()
        {
            var result = await ExecuteServiceMethodAsync(async () =>
            {
                // Passing the request principal means the answer reflects the caller, not the
                // service account.
                var response = _permissionsService.GetCallerPermissions(this.User);
                return Ok(response);
            }, "while resolving caller permissions").ConfigureAwait(false);

            return result;
        }
    }
}
