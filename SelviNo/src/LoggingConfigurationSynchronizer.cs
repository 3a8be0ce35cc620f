/*
 * Copies log file size, file count and folder from the core settings service into the shared
 * logger configuration object. This happens once when the host starts and again each time a
 * CoreSettingsSavedEvent is published. The folder comes from a machine-wide registry value when
 * one can be read; otherwise the configuration's current LogPath is kept. Startup then logs the
 * resolved folder with the elevation state and limits. Last, it starts a background deletion of
 * older rolled logs and does not wait for it.
 */
using System;
using System.Security.Principal;
using System.Threading;
using System.Threading.Tasks;
using Microsoft.Extensions.Hosting;
using velveren.Logger;
using velveren.Logger.Extensions;
using AlroRex.Events;
using AlroRex.Factories;
using AlroRex.Services.Interfaces;
using IxnoVik;
using Microsoft.Win32;

namespace SelviNo;

/// <summary>
/// Applies Console settings to the Worker immediately and whenever CoreSettings is saved during the Worker's current lifetime.
/// </summary>
internal sealed class LoggingConfigurationSynchronizer : IHostedService
{
    private readonly VelverenLoggerConfiguration _velverenLoggerConfig;
    private readonly ICoreSettingsService _coreSettingsService;
    private readonly IEventAggregator _eventAggregator;
    private readonly VelverenLogger? _logger;

    public LoggingConfigurationSynchronizer(
        VelverenLoggerConfiguration velverenLoggerConfig,
        ICoreSettingsService coreSettingsService,
        IEventAggregator eventAggregator,
        AlroRex.Factories.ILoggerFactory? loggerFactory = null)
    {
        _velverenLoggerConfig = velverenLoggerConfig;
        _coreSettingsService = coreSettingsService;
        _eventAggregator = eventAggregator;
        _logger = loggerFactory?.CreateInstance("LoggingConfigurationSynchronizer");

        // Because the subscription is made in the constructor, saves published before StartAsync
        // also reapply settings. The event payload is ignored and settings are re-read from the
        // service.
        _eventAggregator.Subscribe<CoreSettingsSavedEvent>(_ => ApplyFromCoreSettings());
    }

    public Task StartAsync(CancellationToken cancellationToken)
    {
        // Settings are applied first, so the startup log line reports the folder and limits just
        // copied in.
        ApplyFromCoreSettings();
        LogResolvedLogFolder();
        CleanUpLegacyRolledLogs();
        return Task.CompletedTask;
    }

    public Task StopAsync(CancellationToken cancellationToken) => Task.CompletedTask;

    private void LogResolvedLogFolder()
    {
        var effective = PublisherUiLogPaths.GetEffectiveLogDirectory(_velverenLoggerConfig.LogPath);
        _logger?.LogInformation(
            $"Worker logging to '{effective}' (elevated={IsProcessElevated()}, maxSizeMb={_velverenLoggerConfig.MaxLogFileSize}, maxCount={_velverenLoggerConfig.MaxLogFileCount}).");
    }

    private void CleanUpLegacyRolledLogs()
    {
        // The path is captured before the task starts, so cleanup uses the startup folder even if
        // a later save changes LogPath.
        var configuredLogPath = _velverenLoggerConfig.LogPath;
        // The task is discarded, so startup returns at once, and the catch swallows every
        // exception from the cleanup.
        _ = Task.Run(() =>
        {
            try
            {
                LegacyLogCleanup.DeleteLegacyRolledLogs(
                    configuredLogPath,
                    message => _logger?.LogInformation(message));
            }
            catch
            {
                // Diagnostics cleanup is best-effort and must not affect service startup.
            }
        });
    }

    private static bool IsProcessElevated()
    {
        try
        {
            using var identity = WindowsIdentity.GetCurrent();
            var principal = new WindowsPrincipal(identity);
            return principal.IsInRole(WindowsBuiltInRole.Administrator);
        }
        catch
        {
            // Any failure to read the identity reports not elevated, so the log line is still
            // written.
            return false;
        }
    }

    private void ApplyFromCoreSettings()
    {
        var coreSettings = _coreSettingsService.GetCoreSettings();
        // A null settings object leaves size, count and path unchanged.
        if (coreSettings == null)
        {
            return;
        }

        var logMaxSizeMb = coreSettings.LogMaxSize;
        var logMaxCount = coreSettings.LogMaxCount;
        // A registry value that is missing, not a string, or unreadable gives null, and the
        // currently configured path is kept.
        var logPath = GetLogPathFromRegistry() ?? _velverenLoggerConfig.LogPath;

        _velverenLoggerConfig.MaxLogFileSize = logMaxSizeMb;
        _velverenLoggerConfig.MaxLogFileCount = logMaxCount;
        _velverenLoggerConfig.LogPath = logPath;
    }

    internal static string? GetRegistryLogPath()
    {
        try
        {
            // Opens a fixed subkey under HKEY_LOCAL_MACHINE read-only and returns its LogPath
            // value only if it is a string; any exception returns null.
            using var lmKey = Registry.LocalMachine;
            using var key = lmKey.OpenSubKey(@"SOFTWARE\RallaTix Publishing Service", false);
            return key?.GetValue("LogPath") as string;
        }
        catch
        {
            return null;
        }
    }

    private static string? GetLogPathFromRegistry()
    {
        return GetRegistryLogPath();
    }
}
