using System;
using System.Collections.Generic;
using System.Linq;
using System.Reflection;
using System.Security.Principal;
using System.Threading;
using System.Threading.Tasks;
using System.Web.Http;
using AlroRex.ConfigApi.DTOs;
using AlroRex.Events;
using AlroRex.Factories;
using AlroRex.Services;
using AlroRex.Services.Interfaces;
using velveren.Logger.Extensions;
using velveren.usage.common;

namespace AlroRex.ConfigApi.Controllers
{
    /// <summary>
    /// Sends the one-shot "UI session opened" usage report, carrying the caller's obfuscated
    /// identity, the connected servers and whether the session is remote.
    /// </summary>
    [AllowReadOnlyUiSession]
    public class UsageSessionController : VelverenApiController
    {
        // Authentication / authorisation strings the ui_session_open report carries.
        private const string AuthenticatedStatus = "Authenticated";
        private const string NotAuthenticatedStatus = "not authenticated";
        private const string AuthorisedStatus = "Authorised";
        private const string NotAuthorisedStatus = "not authorized";

        // Upper bound for the free-text fields taken from the UI.
        private const int MaxFieldLength = 128;

        // Capped so a modified UI cannot push an unbounded list at the trust boundary.
        private const int MaxConnectedServers = 16;

        private readonly IUsageClient _usageClient;
        private readonly IFeatureManagerService _featureManagerService;
        private readonly IPermissionsService _permissionsService;

        public UsageSessionController(IUsageClient usageClient, IFeatureManagerService featureManagerService,
            IPermissionsService permissionsService, IEventAggregator eventAggregator, ILoggerFactory loggerFactory,
            CancellationTokenSource cancellationTokenSource)
            : base(eventAggregator, cancellationTokenSource.Token, loggerFactory.CreateInstance(nameof(UsageSessionController)))
        {
            _usageClient = usageClient;
            _featureManagerService = featureManagerService;
            _permissionsService = permissionsService;
        }

        /// <summary>
        /// Sent by an authenticated UI. Authorised is read from the caller's effective permissions,
        /// so an authenticated session without any granted permission reports "not authorized".
        /// </summary>
        [HttpPost]
        [Authorize]
        [Route("api/usagesession/opened-authenticated")]
        public async Task<IHttpActionResult> OpenedAuthenticatedAsync([FromBody] UsageSessionOpenedRequest request)
        {
            return await ExecuteServiceMethodAsync(async () =>
            {
                ApiInputValidation.RequireBody(request, nameof(request));

                string authorisation = IsCallerAuthorised(User) ? AuthorisedStatus : NotAuthorisedStatus;
                await SendSessionUsageAsync(request, AuthenticatedStatus, authorisation).ConfigureAwait(false);
                return Ok();
            }, "while recording an authenticated UI session opened").ConfigureAwait(false);
        }

        /// <summary>
        /// Sent by a UI whose session could not be authenticated; the report carries
        /// "not authenticated" / "not authorized".
        /// </summary>
        [HttpPost]
        [AllowAnonymous]
        [Route("api/usagesession/opened")]
        public async Task<IHttpActionResult> OpenedAnonymousAsync([FromBody] UsageSessionOpenedRequest request)
        {
            return await ExecuteServiceMethodAsync(async () =>
            {
                ApiInputValidation.RequireBody(request, nameof(request));

                await SendSessionUsageAsync(request, NotAuthenticatedStatus, NotAuthorisedStatus).ConfigureAwait(false);
                return Ok();
            }, "while recording an unauthenticated UI session opened").ConfigureAwait(false);
        }

        private bool IsCallerAuthorised(IPrincipal caller)
        {
            try
            {
                PermissionsResponse permissions = _permissionsService.GetCallerPermissions(caller);
                return permissions != null
                    && (permissions.IsLocalAdmin || permissions.Permissions.Any(p => p.Granted));
            }
            catch (Exception ex)
            {
                _logger?.LogDebug($"Unable to resolve caller authorisation for UI session usage: {ex.Message}");
                return false;
            }
        }

        // Queues one ui_session_open report per UI start, and for a remote session also the
        // remote_ui_session report.
        private async Task SendSessionUsageAsync(UsageSessionOpenedRequest request, string authentication, string authorisation)
        {
            // Nothing is sent unless the usage license feature is enabled.
            bool usageEnabled = await UsageTelemetryRegistration.IsUsageEnabledAsync(_featureManagerService).ConfigureAwait(false);
            if (!usageEnabled)
            {
                return;
            }

            string serviceVersion = Assembly.GetExecutingAssembly().GetName().Version?.ToString();

            // Connected servers are capped in number, empty entries are dropped and each one is
            // obfuscated; when the UI reports none, this machine stands in.
            IEnumerable<string> devices = request.ConnectedServers != null && request.ConnectedServers.Count > 0
                ? request.ConnectedServers.Take(MaxConnectedServers)
                : new[] { Environment.MachineName };

            var connectedServers = devices
                .Where(s => !string.IsNullOrEmpty(s))
                .Select(UsageObfuscation.Obfuscate)
                .ToList();

            var payload = new
            {
                ReportType = "ui_session_open",
                PublisherUuid = UsageTelemetryPayload.PublisherUuid,
                OpenedRemotely = request.OpenedRemotely,
                ReadOnly = request.ReadOnly,
                Authentication = authentication,
                Authorisation = authorisation,
                UserName = UsageObfuscation.Obfuscate(request.UserName),
                MachineName = UsageObfuscation.Obfuscate(request.MachineName),
                FullDevice = UsageObfuscation.Obfuscate(Environment.MachineName),
                ConnectedServers = connectedServers,
                UiVersion = Truncate(request.UiVersion),
                OsVersion = Truncate(request.OsVersion),
                OsName = Truncate(request.OsName),
                ServiceVersion = serviceVersion,
                CorrelationId = Truncate(request.CorrelationId)
            };

            try
            {
                var result = await _usageClient.SendAsync(payload, _cancellationToken).ConfigureAwait(false);
                if (!result.Success)
                {
                    _logger?.LogDebug($"UI session usage send did not succeed: {result.ErrorMessage}");
                }
            }
            catch (Exception ex)
            {
                _logger?.LogException("while sending UI session usage", ex);
            }

            if (request.OpenedRemotely)
            {
                await SendRemoteUiSessionUsageAsync(request, serviceVersion).ConfigureAwait(false);
            }
        }

        // Caps a value taken from the UI at MaxFieldLength; null and empty stay as they are.
        private static string Truncate(string value)
        {
            if (string.IsNullOrEmpty(value))
            {
                return value;
            }

            return value.Length > MaxFieldLength ? value.Substring(0, MaxFieldLength) : value;
        }

        // Sends the remote_ui_session report, identified only by the shared publisher uuid.
        private async Task SendRemoteUiSessionUsageAsync(UsageSessionOpenedRequest request, string serviceVersion)
        {
            var payload = new
            {
                ReportType = "remote_ui_session",
                PublisherUuid = UsageTelemetryPayload.PublisherUuid,
                UiVersion = Truncate(request.UiVersion),
                ServiceVersion = serviceVersion,
                CorrelationId = Truncate(request.CorrelationId)
            };

            try
            {
                var result = await _usageClient.SendAsync(payload, _cancellationToken).ConfigureAwait(false);
                if (!result.Success)
                {
                    _logger?.LogDebug($"Remote UI session usage send did not succeed: {result.ErrorMessage}");
                }
            }
            catch (Exception ex)
            {
                _logger?.LogException("while sending remote UI session usage", ex);
            }
        }
    }
}
