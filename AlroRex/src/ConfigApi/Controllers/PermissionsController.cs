/*
 * Returns the roles of the authenticated caller. It passes the request's principal to the injected
 * permissions service and answers with that service's PermissionsResponse as JSON. Beyond the
 * Authorize attribute, no role is required to call it.
 */
using AlroRex.Extensions;
using AlroRex.Services.Interfaces;
using System;
using System.Threading.Tasks;
using System.Web.Http;
using AlroRex.Events;
using AlroRex.Factories;

namespace AlroRex.ConfigApi.Controllers
{
    public class PermissionsController : VelverenApiController
    {
        private const string _baseRoute = "api/permissions";

        private readonly IPermissionsService _permissionsService;


        public PermissionsController(
            IPermissionsService permissionsService,
            IEventAggregator eventAggregator,
            ILoggerFactory loggerFactory,
            System.Threading.CancellationTokenSource cancellationTokenSource)
            : base(eventAggregator, cancellationTokenSource.Token, loggerFactory.CreateInstance(nameof(PermissionsController)))
        {
            _permissionsService = permissionsService;
        }


        /// <summary>
        /// Returns the VELVEREN roles of the authenticated caller.
        /// </summary>
        [HttpGet]
        [Authorize]
        [Route(_baseRoute)]
        public async Task<IHttpActionResult> GetAsync()
        {
            var response = await ExecuteServiceMethodAsync(async () =>
            {
                var user = base.User;
                // The principal is passed on as is. The service decides what counts as granted,
                // including for a caller with no roles.
                DTOs.PermissionsResponse permissions = _permissionsService.GetCallerPermissions(user);
                return Ok(permissions);
            }, "while resolving caller permissions").ConfigureAwait(false);

            return response;
        }
    }
}
