using AlroRex.Audit;
using AlroRex.ConfigApi.DTOs;
using AlroRex.Events;
using AlroRex.Factories;
using AlroRex.Services.Interfaces;
using System;
using System.IO;
using System.Threading;
using System.Threading.Tasks;
using System.Web.Http;
using TallaLin.Interfaces;
using static PelbeFen.Enums;

namespace AlroRex.ConfigApi.Controllers
{
    /// <summary>
    /// Service actions of api/service that the settings programs call (ServiceActionClient): the
    /// service's state, the run requests that the sync engine takes as commands from the event
    /// aggregator, the service's registry values and a few facts about the service's machine.
    /// </summary>
    [RoutePrefix("api/service")]
    public class ServiceActionController : VelverenApiController
    {
        private readonly IRegistry _registry;
        private readonly IWsusAdministrationToolsChecker _wsusAdministrationToolsChecker;
        private readonly IDiagnosticsService _diagnosticsService;
        private readonly IFeatureManagerService _featureManagerService;

        public ServiceActionController(
            IRegistry registry,
            IWsusAdministrationToolsChecker wsusAdministrationToolsChecker,
            IDiagnosticsService diagnosticsService,
            IFeatureManagerService featureManagerService,
            IEventAggregator eventAggregator,
            ILoggerFactory loggerFactory,
            CancellationTokenSource cancellationTokenSource)
            : base(eventAggregator, cancellationTokenSource.Token, loggerFactory.CreateInstance(nameof(ServiceActionController)))
        {
            _registry = registry;
            _wsusAdministrationToolsChecker = wsusAdministrationToolsChecker;
            _diagnosticsService = diagnosticsService;
            _featureManagerService = featureManagerService;
        }

        [HttpGet]
        [Authorize]
        [AuthorizeLocalGroupMember(VelverenRole.LocalAdmin, VelverenRole.ServiceActionRead, VelverenRole.CoreSettingsRead)]
        [Route("heartbeat")]
        public Task<IHttpActionResult> GetHeartbeatAsync()
        {
            return ExecuteServiceMethodAsync(() =>
            {
                var tools = _wsusAdministrationToolsChecker.Check();
                return Task.FromResult<IHttpActionResult>(Ok(new ServiceStatusDto
                {
                    IsRunning = true,
                    ServerName = Environment.MachineName,
                    TimestampUtc = DateTime.UtcNow,
                    WsusAdministrationToolsInstalled = tools.IsInstalled,
                    WsusAdministrationToolsErrorMessage = tools.ErrorMessage,
                    WsusAdministrationToolsWarningMessage = tools.WarningMessage
                }));
            }, "while reading the service state");
        }

        /// <summary>Asks the sync engine for a run now: a selective sync, or the run of one schedule.</summary>
        [HttpPost]
        [Authorize]
        [AuthorizeLocalGroupMember(VelverenRole.LocalAdmin, VelverenRole.ServiceActionWrite)]
        [Route("run")]
        public Task<IHttpActionResult> RunAsync(bool selectiveSync = false, Guid? scheduleId = null)
        {
            return PublishAsync(new RunNowCommand(selectiveSync, AuditCorrelation.Current, scheduleId, User?.Identity?.Name), "while requesting a run");
        }

        [HttpPost]
        [Authorize]
        [AuthorizeLocalGroupMember(VelverenRole.LocalAdmin, VelverenRole.ServiceActionWrite)]
        [Route("publishcve")]
        public Task<IHttpActionResult> PublishCvePatchesAsync()
        {
            return PublishAsync(new PublishCvePatchesCommand(), "while requesting the publication of CVE patches");
        }

        [HttpPost]
        [Authorize]
        [AuthorizeLocalGroupMember(VelverenRole.LocalAdmin, VelverenRole.ServiceActionWrite, VelverenRole.CoreSettingsWrite)]
        [Route("reloadsettings")]
        public Task<IHttpActionResult> ReloadSettingsAsync()
        {
            return PublishAsync(new ReloadSettingsCommand(), "while requesting a settings reload");
        }

        [HttpPost]
        [Authorize]
        [AuthorizeLocalGroupMember(VelverenRole.LocalAdmin, VelverenRole.CoreSettingsWrite)]
        [Route("registryvalue")]
        public Task<IHttpActionResult> SetRegistryValueAsync([FromBody] RegistryValueRequest request)
        {
            return ExecuteServiceMethodAsync(() =>
            {
                ApiInputValidation.RequireBody(request, "registry value");
                ApiInputValidation.RequireNonEmpty(request.Name, "name");
                _registry.SetRegistryValue(request.Name, request.Value ?? string.Empty);
                return Task.FromResult<IHttpActionResult>(Ok());
            }, "while setting a registry value");
        }

        [HttpPost]
        [Authorize]
        [AuthorizeLocalGroupMember(VelverenRole.LocalAdmin, VelverenRole.CoreSettingsWrite)]
        [Route("registryvalue/delete")]
        public Task<IHttpActionResult> DeleteRegistryValueAsync([FromBody] RegistryValueRequest request)
        {
            return ExecuteServiceMethodAsync(() =>
            {
                ApiInputValidation.RequireBody(request, "registry value");
                ApiInputValidation.RequireNonEmpty(request.Name, "name");
                _registry.DeleteRegistryValue(request.Name);
                return Task.FromResult<IHttpActionResult>(Ok());
            }, "while deleting a registry value");
        }

        [HttpGet]
        [Authorize]
        [AuthorizeLocalGroupMember(VelverenRole.LocalAdmin, VelverenRole.ServiceActionRead, VelverenRole.CoreSettingsRead)]
        [Route("directoryexists")]
        public Task<IHttpActionResult> DirectoryExistsAsync(string path = null)
        {
            return ExecuteServiceMethodAsync(
                () => Task.FromResult<IHttpActionResult>(Ok(!string.IsNullOrWhiteSpace(path) && Directory.Exists(path))),
                "while checking a folder on the service's machine");
        }

        [HttpGet]
        [Authorize]
        [AuthorizeLocalGroupMember(VelverenRole.LocalAdmin, VelverenRole.ServiceActionRead, VelverenRole.CoreSettingsRead)]
        [Route("logpath")]
        public Task<IHttpActionResult> GetLogPathAsync()
        {
            return ExecuteServiceMethodAsync(
                () => Task.FromResult<IHttpActionResult>(Ok(_diagnosticsService.GetLogDirectory())),
                "while reading the service's log folder");
        }

        /// <summary>The install folder, as the registry value Path holds it.</summary>
        [HttpGet]
        [Authorize]
        [AuthorizeLocalGroupMember(VelverenRole.LocalAdmin, VelverenRole.ServiceActionRead, VelverenRole.CoreSettingsRead)]
        [Route("installpath")]
        public Task<IHttpActionResult> GetInstallPathAsync()
        {
            return ExecuteServiceMethodAsync(
                () => Task.FromResult<IHttpActionResult>(Ok(_registry.GetRegistryValue("Path"))),
                "while reading the service's install folder");
        }

        [HttpGet]
        [Authorize]
        [AuthorizeLocalGroupMember(VelverenRole.LocalAdmin, VelverenRole.ServiceActionRead, VelverenRole.CoreSettingsRead)]
        [Route("armsupport")]
        public Task<IHttpActionResult> GetArmSupportEnabledAsync()
        {
            return ExecuteServiceMethodAsync(
                async () => (IHttpActionResult)Ok(await _featureManagerService.GetFeatureEnablement(FeatureFlags.AllowArmSupport).ConfigureAwait(false)),
                "while reading whether ARM support is enabled");
        }

        private Task<IHttpActionResult> PublishAsync<TCommand>(TCommand command, string errorMessage)
        {
            return ExecuteServiceMethodAsync(() =>
            {
                _eventAggregator.Publish(command);
                return Task.FromResult<IHttpActionResult>(Ok());
            }, errorMessage);
        }
    }
}
