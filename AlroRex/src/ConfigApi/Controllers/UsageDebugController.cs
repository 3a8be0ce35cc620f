/*
 * Support endpoints each build one usage report, push it through the injected usage client, and
 * return a UsageDebugSendResult describing the send rather than the report. Every action runs
 * inside ExecuteServiceMethodAsync and funnels through SendReportAsync. That method checks the
 * license feature, logs the target, sends with the controller's cancellation token, logs the
 * outcome and converts it to the DTO. Payload values come from the registry, core settings, the
 * ConfigMgr and WSUS services and the assembly version. A failed ConfigMgr or WSUS lookup is
 * logged at debug level and leaves those fields empty instead of aborting the send.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Reflection;
using System.Threading;
using System.Threading.Tasks;
using System.Web.Http;
using AlroRex.ConfigApi.DTOs;
using AlroRex.Events;
using AlroRex.Factories;
using AlroRex.Services;
using AlroRex.Services.Interfaces;
using AlroRex.Settings;
using TallaLin.Interfaces;
using static PelbeFen.Enums;
using TordeNia.ConfigMgr;
using velveren.Logger.Extensions;
using velveren.usage.common;

namespace AlroRex.ConfigApi.Controllers
{
    /// <summary>
    /// Support tooling: each action builds a usage payload and posts it through the shared
    /// usage client, returning the outcome of the send.
    /// </summary>
    [AllowReadOnlyUiSession]
    public class UsageDebugController : VelverenApiController
    {
        /// <summary>
        /// The single outbound channel: SendReportAsync calls it directly, while the logging
        /// helpers reach its Options through null-conditional access.
        /// </summary>
        private readonly IUsageClient _usageClient;
        private readonly IFeatureManagerService _featureManagerService;
        private readonly ICoreSettingsService _coreSettingsService;
        private readonly IConfigMgrService _configMgrService;
        private readonly IWsusService _wsusService;
        /// <summary>
        /// Used only by SendUsageDataAsync and read with ?., so a null registry leaves LastSync and
        /// NextSync null.
        /// </summary>
        private readonly IRegistry _registry;

        public UsageDebugController(IUsageClient usageClient, IFeatureManagerService featureManagerService,
            ICoreSettingsService coreSettingsService, IConfigMgrService configMgrService,
            IWsusService wsusService, IRegistry registry, IEventAggregator eventAggregator,
            ILoggerFactory loggerFactory, CancellationTokenSource cancellationTokenSource)
            : base(eventAggregator, cancellationTokenSource.Token, loggerFactory.CreateInstance(nameof(UsageDebugController)))
        {
            // Nothing here is null-checked: _registry, _configMgrService and _wsusService are used
            // with null guards, while _coreSettingsService and _usageClient are dereferenced
            // directly.
            _usageClient = usageClient;
            _featureManagerService = featureManagerService;
            _coreSettingsService = coreSettingsService;
            _configMgrService = configMgrService;
            _wsusService = wsusService;
            _registry = registry;
        }

        /// <summary>
        /// Sends a usage-data record stamped with the current time, the recorded last / next sync
        /// dates and the obfuscated caller and machine names.
        /// </summary>
        [HttpPost]
        [Authorize]
        [Route("api/usagedebug/usage-data")]
        public async Task<IHttpActionResult> SendUsageDataAsync()
        {
            return await ExecuteServiceMethodAsync(async () =>
            {
                // A single reading feeds Date, Time and Timestamp so the three fields agree; it is
                // local time, unlike the heartbeat's UtcNow.
                var now = DateTime.Now;
                var payload = new
                {
                    ReportType = "debug_send_usage_data",
                    PublisherUuid = UsageTelemetryPayload.PublisherUuid,
                    Date = now.ToString("yyyy-MM-dd"),
                    Time = now.ToString("HH:mm:ss"),
                    Timestamp = now.ToString("o"),
                    LastSync = _registry?.GetRegistryValueOrDefault("LastSyncDateISO", (string)null, RegistryBaseKey.LocalMachine),
                    NextSync = _registry?.GetRegistryValueOrDefault("NextSyncDateISO", (string)null, RegistryBaseKey.LocalMachine),
                    ServiceVersion = ServiceVersion(),
                    UserName = UsageObfuscation.Obfuscate(CallerName()),
                    MachineName = UsageObfuscation.Obfuscate(Environment.MachineName)
                };

                // The report name only labels the logs and the result DTO; the payload's own
                // ReportType field is what the client sends.
                var result = await SendReportAsync("debug_send_usage_data", payload).ConfigureAwait(false);
                return Ok(result);
            }, "while sending debug usage data").ConfigureAwait(false);
        }

        /// <summary>
        /// Sends the post-sync configuration telemetry built from the current settings.
        /// </summary>
        [HttpPost]
        [Authorize]
        [Route("api/usagedebug/post-sync")]
        public async Task<IHttpActionResult> SendPostSyncTelemetryAsync()
        {
            return await ExecuteServiceMethodAsync(async () =>
            {
                // Settings are read fresh on every call, so the payload reflects changes saved
                // since the previous send.
                CoreSettings settings = _coreSettingsService.GetCoreSettings();
                var payload = UsageTelemetryPayload.BuildConfigurationPayload(
                    settings,
                    ServiceVersion());

                var result = await SendReportAsync("post_sync_telemetry", payload).ConfigureAwait(false);
                return Ok(result);
            }, "while sending debug post-sync telemetry").ConfigureAwait(false);
        }

        /// <summary>
        /// Sends the environment telemetry with the live ConfigMgr site and WSUS details; the device
        /// counts are fixed sample values.
        /// </summary>
        [HttpPost]
        [Authorize]
        [Route("api/usagedebug/environment")]
        public async Task<IHttpActionResult> SendEnvironmentTelemetryAsync()
        {
            return await ExecuteServiceMethodAsync(async () =>
            {
                CoreSettings settings = _coreSettingsService.GetCoreSettings();

                // The list stays empty when the service is null, applications are off, the feature
                // is disabled or the lookup throws; at most one site entry is ever added.
                var configMgrSites = new List<UsageTelemetryPayload.ConfigMgrSiteTelemetry>();
                try
                {
                    if (_configMgrService != null && settings.EnableSccmApplications && !settings.DisableSccmFeature)
                    {
                        ConfigMgrSite site = _configMgrService.GetConfigMgrSiteInfo();
                        int? supCertManagement = null;
                        // This failure is caught separately so the site entry is still added, with
                        // SupCertificateManagement left null.
                        try { supCertManagement = _configMgrService.GetSupCertManagementValue(); }
                        catch (Exception ex) { _logger?.LogDebug($"Debug Tools: could not resolve SUP certificate management value: {ex.Message}"); }

                        configMgrSites.Add(new UsageTelemetryPayload.ConfigMgrSiteTelemetry
                        {
                            SiteId = settings.SmsSiteIdEncrypted,
                            SccmBuild = site?.SiteVersion?.ToString(),
                            SccmConsoleBuild = site?.ConsoleVersion?.ToString(),
                            ApplicationsEnabled = settings.EnableSccmApplications,
                            ProductsEnabledSccm = settings.InstallableApplications?.Count ?? 0,
                            SupCertificateManagement = supCertManagement,
                            ConfigMgrDeviceCountActive = 1850,
                            ConfigMgrDeviceCountRaw = 2000
                        });
                    }
                }
                catch (Exception ex) { _logger?.LogDebug($"Debug Tools: could not resolve ConfigMgr site info for env telemetry: {ex.Message}"); }

                string wsusVersion = null;
                string wsusDatabaseType = null;
                try
                {
                    // Because && short-circuits, IsConnected is awaited only after the cheaper
                    // checks pass; a disconnected server leaves both WSUS fields null.
                    if (_wsusService != null && !settings.DisableWsusFeature
                        && await _wsusService.IsConnected().ConfigureAwait(false))
                    {
                        TordeNia.Wsus.WsusConfiguration config = await _wsusService.GetWsusConfiguration().ConfigureAwait(false);
                        wsusVersion = config?.WsusVersion?.ToString();
                        if (config != null)
                        {
                            // "WID" is reported whenever external SQL is not used; with no
                            // configuration at all the type stays null rather than defaulting.
                            wsusDatabaseType = config.UseExternalSql ? "SQL" : "WID";
                        }
                    }
                }
                catch (Exception ex) { _logger?.LogDebug($"Debug Tools: could not resolve WSUS version for env telemetry: {ex.Message}"); }

                var payload = UsageTelemetryPayload.BuildEnvironmentPayload(
                    settings,
                    ServiceVersion(),
                    wsusVersion,
                    wsusDatabaseType,
                    configMgrSites,
                    1200,
                    1500,
                    null);

                var result = await SendReportAsync("environment_telemetry", payload).ConfigureAwait(false);
                return Ok(result);
            }, "while sending debug environment telemetry").ConfigureAwait(false);
        }

        /// <summary>
        /// Sends a remote UI opened event for the current caller and this machine.
        /// </summary>
        [HttpPost]
        [Authorize]
        [Route("api/usagedebug/remote-ui")]
        public async Task<IHttpActionResult> SendRemoteUiTelemetryAsync()
        {
            return await ExecuteServiceMethodAsync(async () =>
            {
                // OpenedRemotely is hard-coded false here, and MachineName and ConnectedMachine
                // both take this machine's name; UserName follows CallerName's fallback.
                var payload = new
                {
                    ReportType = "remote_ui_opened",
                    PublisherUuid = UsageTelemetryPayload.PublisherUuid,
                    UserName = UsageObfuscation.Obfuscate(CallerName()),
                    MachineName = UsageObfuscation.Obfuscate(Environment.MachineName),
                    ConnectedMachine = UsageObfuscation.Obfuscate(Environment.MachineName),
                    OpenedRemotely = false
                };

                var result = await SendReportAsync("remote_ui_opened", payload).ConfigureAwait(false);
                return Ok(result);
            }, "while sending debug remote UI telemetry").ConfigureAwait(false);
        }

        /// <summary>
        /// Sends the heartbeat: just the publisher uuid and the time of sending.
        /// </summary>
        [HttpPost]
        [Authorize]
        [Route("api/usagedebug/heartbeat")]
        public async Task<IHttpActionResult> SendHeartbeatAsync()
        {
            return await ExecuteServiceMethodAsync(async () =>
            {
                // The heartbeat carries no names or settings, only the publisher uuid and a UTC
                // round-trip timestamp ending in Z.
                var payload = new
                {
                    ReportType = "heartbeat",
                    PublisherUuid = UsageTelemetryPayload.PublisherUuid,
                    StartTime = DateTime.UtcNow.ToString("o")
                };

                var result = await SendReportAsync("heartbeat", payload).ConfigureAwait(false);
                return Ok(result);
            }, "while sending debug heartbeat").ConfigureAwait(false);
        }

        private async Task<UsageDebugSendResult> SendReportAsync(string report, object payload)
        {
            // The endpoint is resolved before the feature check so that even a skipped result
            // reports where it would have gone.
            string endpoint = ResolveEndpointForLog();

            // With the feature off nothing is sent, and the result is marked Skipped with Success
            // false so callers can tell a skip from a failed post.
            bool usageEnabled = await UsageTelemetryRegistration.IsUsageEnabledAsync(_featureManagerService).ConfigureAwait(false);
            if (!usageEnabled)
            {
                _logger?.LogWarning($"Debug Tools: '{report}' usage send skipped - the 'usage_telem' license feature is disabled.");
                return new UsageDebugSendResult
                {
                    Report = report,
                    Success = false,
                    Skipped = true,
                    Endpoint = endpoint,
                    ErrorMessage = "The 'usage_telem' feature flag is disabled for this license."
                };
            }

            LogUsageTelemetryTarget(report, endpoint);
            // Exceptions from SendAsync are not caught here; they propagate to the
            // ExecuteServiceMethodAsync wrapper of the calling action.
            var result = await _usageClient.SendAsync(payload, _cancellationToken).ConfigureAwait(false);
            LogUsageReport(report, result);
            return ToDto(report, endpoint, result);
        }

        // Logs the usage target (endpoint, caller id, version) right before each send.
        // Never throws - logging is purely observational.
        private void LogUsageTelemetryTarget(string report, string endpoint)
        {
            try
            {
                ValidatedUsageOptions options = _usageClient?.Options;
                // Without options only the endpoint string resolved earlier is logged; with them
                // the caller id and version are included as well.
                if (options == null)
                {
                    _logger?.LogInformation($"Debug Tools: service sending '{report}' usage (target endpoint '{endpoint}').");
                    return;
                }

                _logger?.LogInformation(
                    $"Debug Tools: service sending '{report}' usage to '{options.Endpoint}' " +
                    $"(cid '{options.CallerId}', v{options.Version}).");
            }
            catch (Exception ex)
            {
                _logger?.LogDebug($"Debug Tools: could not resolve the usage target for logging: {ex.Message}");
            }
        }

        private void LogUsageReport(string report, UsageResult result)
        {
            // A null result is logged as a warning here, and ToDto turns the same case into a
            // failed DTO.
            if (result == null)
            {
                _logger?.LogWarning($"Debug Tools: '{report}' usage post returned no result.");
                return;
            }

            if (result.Success)
            {
                // The (int?) cast lets a missing status code print as empty text in the log line.
                _logger?.LogDebug($"Debug Tools: '{report}' usage post succeeded (status {(int?)result.StatusCode}, recordId '{result.RecordId}').");
                return;
            }

            _logger?.LogWarning(
                $"Debug Tools: '{report}' usage post failed: reason={result.Reason}, status={(int?)result.StatusCode}, " +
                $"errorType='{result.ErrorType}', retryable={result.IsRetryable}, message='{result.ErrorMessage}', " +
                $"response='{result.ResponseBody}'.");
        }

        private string ResolveEndpointForLog()
        {
            // Any exception while reading the options is swallowed and yields null, so the send
            // continues and its result simply carries no endpoint.
            try { return _usageClient?.Options?.Endpoint?.ToString(); } catch { return null; }
        }

        /// <summary>
        /// Reason and ErrorMessage are filled only on failure and are null on success even if the
        /// client set them; Skipped stays false on every path here, because only SendReportAsync
        /// sets it.
        /// </summary>
        private static UsageDebugSendResult ToDto(string report, string endpoint, UsageResult result)
        {
            if (result == null)
            {
                return new UsageDebugSendResult
                {
                    Report = report,
                    Success = false,
                    Endpoint = endpoint,
                    ErrorMessage = "The usage client returned no result."
                };
            }

            return new UsageDebugSendResult
            {
                Report = report,
                Success = result.Success,
                StatusCode = result.StatusCode.HasValue ? (int?)result.StatusCode.Value : null,
                Reason = result.Success ? null : result.Reason.ToString(),
                ErrorMessage = result.Success ? null : result.ErrorMessage,
                Endpoint = endpoint
            };
        }

        /// <summary>
        /// Prefers the authenticated request identity; when it has no name, the account the service
        /// process runs under is used.
        /// </summary>
        private string CallerName()
        {
            if (!string.IsNullOrEmpty(User?.Identity?.Name))
            {
                return User.Identity.Name;
            }
            return Environment.UserName;
        }

        private static string ServiceVersion()
        {
            // Version of the assembly containing this controller, or null when its name carries no
            // version.
            return Assembly.GetExecutingAssembly().GetName().Version?.ToString();
        }
    }
}
