using AlroRex.Audit;
using AlroRex.ConfigApi.DTOs;
using AlroRex.Events;
using AlroRex.Exceptions;
using AlroRex.Factories;
using AlroRex.Services.Interfaces;
using System;
using System.Diagnostics;
using System.IO;
using System.Net;
using System.Threading;
using System.Threading.Tasks;
using System.Web.Http;
using TallaLin.Interfaces;
using velveren.Logger.Extensions;
using static PelbeFen.Enums;

namespace AlroRex.ConfigApi.Controllers
{
    /// <summary>
    /// Service actions of api/service that the settings programs call (ServiceActionClient): the
    /// service's state, the run requests that the sync engine takes as commands from the event
    /// aggregator, the service's registry values, a few facts about the service's machine, its
    /// restart and the export of its settings.
    /// </summary>
    [RoutePrefix("api/service")]
    public class ServiceActionController : VelverenApiController
    {
        private const string ServiceName = "EvtaLor";

        private readonly IRegistry _registry;
        private readonly IWsusAdministrationToolsChecker _wsusAdministrationToolsChecker;
        private readonly IDiagnosticsService _diagnosticsService;
        private readonly IFeatureManagerService _featureManagerService;
        private readonly ICoreSettingsService _coreSettingsService;

        public ServiceActionController(
            IRegistry registry,
            IWsusAdministrationToolsChecker wsusAdministrationToolsChecker,
            IDiagnosticsService diagnosticsService,
            IFeatureManagerService featureManagerService,
            IEventAggregator eventAggregator,
            ILoggerFactory loggerFactory,
            CancellationTokenSource cancellationTokenSource,
            ICoreSettingsService coreSettingsService)
            : base(eventAggregator, cancellationTokenSource.Token, loggerFactory.CreateInstance(nameof(ServiceActionController)))
        {
            _registry = registry;
            _wsusAdministrationToolsChecker = wsusAdministrationToolsChecker;
            _diagnosticsService = diagnosticsService;
            _featureManagerService = featureManagerService;
            _coreSettingsService = coreSettingsService;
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

        /// <summary>
        /// A service can't start itself again: the service control manager stops and starts it,
        /// asked by a process of its own that outlives this one, as the tray and the settings
        /// program restart it. The answer goes out before the stop reaches the service.
        /// </summary>
        [HttpPost]
        [Authorize]
        [AuthorizeLocalGroupMember(VelverenRole.LocalAdmin, VelverenRole.ServiceActionWrite)]
        [Route("restart")]
        public Task<IHttpActionResult> RestartServiceAsync()
        {
            return ExecuteServiceMethodAsync(() =>
            {
                _logger?.LogInformation($"Service restart requested by {User?.Identity?.Name}");
                Process.Start(new ProcessStartInfo("cmd.exe", $"/c net stop \"{ServiceName}\" && net start \"{ServiceName}\"")
                {
                    UseShellExecute = false,
                    CreateNoWindow = true
                })?.Dispose();
                return Task.FromResult<IHttpActionResult>(Ok());
            }, "while restarting the service");
        }

        /// <summary>
        /// The settings files (relative to the install folder) in one cabinet, the form that a
        /// settings import reads. The temporary cabinet goes when the answer has been sent.
        /// </summary>
        [HttpGet]
        [Authorize]
        [AuthorizeLocalGroupMember(VelverenRole.LocalAdmin, VelverenRole.CoreSettingsRead)]
        [Route("exportsettings")]
        public Task<IHttpActionResult> ExportSettingsAsync()
        {
            return ExecuteServiceMethodAsync(() =>
            {
                var files = _coreSettingsService.GetCoreSettings().GetSettingsFileSet();
                var cabinet = Path.Combine(Path.GetTempPath(), $"Settings_{Guid.NewGuid():N}.cab");
                // An empty file set writes no cabinet at all.
                CylaTra.FileSystem.CompressFiles(_registry.GetRegistryValue("Path"), files, cabinet);
                if (!File.Exists(cabinet))
                {
                    throw new ConfigApiException("There are no settings files to export.", (int)HttpStatusCode.NotFound);
                }

                _logger?.LogEvent($"{files.Count} settings files exported for {User?.Identity?.Name}.", EventLogEntryType.Information, VelverenEventIds.SettingsExported);
                return Task.FromResult<IHttpActionResult>(new StreamResult(
                    new FileStream(cabinet, FileMode.Open, FileAccess.Read, FileShare.Read, 81920, FileOptions.DeleteOnClose),
                    "application/vnd.ms-cab-compressed"));
            }, "while exporting the settings");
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
                async () => Ok(await _featureManagerService.GetFeatureEnablement(FeatureFlags.AllowArmSupport).ConfigureAwait(false)),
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
