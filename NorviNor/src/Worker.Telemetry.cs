using System;
using System.Globalization;
using System.Threading.Tasks;
using Microsoft.Extensions.DependencyInjection;
using AlroRex.ConfigApi.Client.Interfaces;
using AlroRex.Repositories;
using AlroRex.Services.Interfaces;
using AlroRex.Settings;
using TallaLin.Interfaces;
using TordeNia.Telemetry;
using velveren.Logger;
using velveren.Logger.Extensions;
using velveren.usage.common;
using static PelbeFen.Enums;

namespace NorviNor
{
    /// <summary>
    /// The services and helpers that SendTelemetry (the usage report after a run) uses.
    /// </summary>
    public partial class Worker
    {
        private const string SyncHistoryReportedThroughRegistryValue = "SyncHistoryReportedThroughUtcISO";

        private IVelverenPublisherAuthUsersService _velverenUsersService => _services.GetRequiredService<IVelverenPublisherAuthUsersService>();
        private IHeartbeatClient _configApiHeartbeatClient => _services.GetRequiredService<IHeartbeatClient>();
        private IWsusService _wsusService => _services.GetRequiredService<IWsusService>();
        private IRegistry _registryProvider => _services.GetRequiredService<IRegistry>();
        private IUsageService _usageService => _services.GetRequiredService<IUsageService>();
        private IUsageClient _usageClient => _services.GetRequiredService<IUsageClient>();
        private IInboxTelemetryService _inboxTelemetryService => _services.GetService<IInboxTelemetryService>();
        private IUiUsageTelemetryService _uiUsageTelemetryService => _services.GetService<IUiUsageTelemetryService>();

        private bool IsShutdownRequested() => _loopCancellationMgr.IsCancellationRequested;

        /// <summary>End (UTC) of the last sync run whose history was sent; the start of time when none was.</summary>
        private DateTime GetSyncHistoryReportedThroughUtc()
        {
            string raw = _registryProvider.GetRegistryValueOrDefault(SyncHistoryReportedThroughRegistryValue, string.Empty, RegistryBaseKey.LocalMachine);
            return DateTime.TryParse(raw, null, DateTimeStyles.RoundtripKind, out DateTime reportedThrough)
                ? reportedThrough.ToUniversalTime()
                : DateTime.MinValue;
        }

        private void SetSyncHistoryReportedThroughUtc(DateTime reportedThroughUtc)
        {
            _registryProvider.SetRegistryValue(SyncHistoryReportedThroughRegistryValue, reportedThroughUtc.ToString("o", CultureInfo.InvariantCulture), RegistryBaseKey.LocalMachine);
        }

        /// <summary>
        /// Adds the ConfigMgr figures: keyed by the site when a site ID is set, else as the flat
        /// properties. The site and console builds are read from the SMS provider only where the
        /// console is installed and application publishing is on; otherwise they stay 0.0.0.0.
        /// </summary>
        private static void CollectConfigMgrTelemetry(CoreSettings settings, IConfigMgrService configMgrService, PublisherUsage payload,
            Func<string> getConsoleAdminPath, bool isCloudConfigured, out string configMgrBuild, out string configMgrConsoleBuild)
        {
            configMgrBuild = "0.0.0.0";
            configMgrConsoleBuild = "0.0.0.0";
            string siteId = settings.SmsSiteIdEncrypted;
            bool bySite = !string.IsNullOrWhiteSpace(siteId);
            if (bySite)
            {
                payload.SetConfigMgrApplicationsEnabled(siteId, settings.EnableSccmApplications);
                if (!settings.DisableSccmFeature)
                {
                    payload.SetConfigMgrProductsEnabledSccm(siteId, settings.InstallableApplications.Count);
                    if (isCloudConfigured)
                    {
                        payload.SetConfigMgrCustomProductsEnabledSccm(siteId, settings.CustomInstallableApplications.Count);
                    }
                }
            }
            else
            {
                payload.ApplicationsEnabled = settings.EnableSccmApplications;
                payload.ProductsEnabledSccm = settings.InstallableApplications.Count;
                payload.CustomProductsEnabledSccm = settings.CustomInstallableApplications.Count;
            }

            if (!ConfigMgrConnectionPolicy.IsApplicationPublishingEnabled(settings) || string.IsNullOrEmpty(getConsoleAdminPath()))
            {
                return;
            }

            var site = configMgrService.GetConfigMgrSiteInfo();
            configMgrBuild = site?.SiteVersion?.ToString() ?? configMgrBuild;
            configMgrConsoleBuild = site?.ConsoleVersion?.ToString() ?? configMgrConsoleBuild;
            if (bySite)
            {
                payload.SetConfigMgrBuild(siteId, configMgrBuild);
                payload.SetConfigMgrConsoleBuild(siteId, configMgrConsoleBuild);
                payload.SetConfigMgrDeviceCountRaw(siteId, configMgrService.GetTotalComputerCount());
            }
            else
            {
                payload.SccmBuild = configMgrBuild;
                payload.SccmConsoleBuild = configMgrConsoleBuild;
            }
        }

        /// <summary>
        /// Adds the WSUS build and database type when WSUS is connected (0.0.0.0 otherwise), and the
        /// count of enabled updates unless WSUS publishing is turned off. The build goes to setVersion.
        /// </summary>
        private static async Task CollectWsusTelemetry(CoreSettings settings, IWsusService wsusService, PublisherUsage payload,
            Func<string> getMachineIdentifier, Action<string> setVersion, VelverenLogger logger)
        {
            string wsusVersion = "0.0.0.0";
            if (await wsusService.IsConnected().ConfigureAwait(false))
            {
                var configuration = await wsusService.GetWsusConfiguration().ConfigureAwait(false);
                wsusVersion = configuration?.WsusVersion?.ToString() ?? wsusVersion;
                if (configuration != null)
                {
                    payload.WsusDatabaseType = configuration.UseExternalSql ? WsusDatabaseType.SQL : WsusDatabaseType.WID;
                }
            }

            payload.WsusBuild = wsusVersion;
            setVersion(wsusVersion);
            logger?.LogDebug($"WSUS build {wsusVersion} added to the usage report of {getMachineIdentifier()}.");
            if (!settings.DisableWsusFeature)
            {
                payload.ProductsEnabledUpdates = settings.UpdatableApplications.Count;
            }
        }

        /// <summary>Logs where the usage events go; never throws.</summary>
        private void LogUsageTelemetryTarget()
        {
            try
            {
                ValidatedUsageOptions options = _usageClient.Options;
                _logger?.LogInformation(options == null
                    ? "Sending the usage events."
                    : $"Sending the usage events to '{options.Endpoint}' (cid '{options.CallerId}', v{options.Version}).");
            }
            catch (Exception ex)
            {
                _logger?.LogDebug($"Could not resolve the usage target for logging: {ex.Message}");
            }
        }

        private void LogUsageReport(string report, UsageResult result)
        {
            if (result == null)
            {
                _logger?.LogWarning($"'{report}' usage post returned no result.");
            }
            else if (result.Success)
            {
                _logger?.LogDebug($"'{report}' usage post succeeded (status {(int?)result.StatusCode}, recordId '{result.RecordId}').");
            }
            else
            {
                _logger?.LogWarning($"'{report}' usage post failed: reason={result.Reason}, status={(int?)result.StatusCode}, " +
                                    $"errorType='{result.ErrorType}', retryable={result.IsRetryable}, message='{result.ErrorMessage}'.");
            }
        }
    }
}
