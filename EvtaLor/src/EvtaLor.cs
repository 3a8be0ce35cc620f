/*
 * Runs the application as a Windows service on top of a generic host. The constructor receives the
 * built host and takes its cancellation source. OnStart hands startup to a background task that
 * resolves the Worker and starts the host. OnStop and OnShutdown drive a staged shutdown: ask the
 * Worker to stop, cancel the token source, stop the host, then dispose all three fields.
 * OnCustomCommand maps service control codes to published commands or to direct test and sync
 * calls. Errors in each of these paths are written to the Application event log rather than
 * thrown.
 */
using Microsoft.Extensions.Hosting;
using Microsoft.Extensions.DependencyInjection;
using System;
using System.Threading.Tasks;
using System.Threading;
using System.ServiceProcess;
using System.Diagnostics;
using NorviNor;
using AlroRex.Factories;
using AlroRex.Diagnostics;
using AlroRex.Events;
using AlroRex.Services.Interfaces;
using velveren.Logger;
using velveren.Logger.Extensions;

namespace EvtaLor
{
    public sealed partial class EvtaLor : ServiceBase
    {
        /// <summary>
        /// Null when resolution failed in StartServiceAsync or after StopServiceAsync has run; the
        /// test commands receive it as it stands.
        /// </summary>
        private Worker _wrk;
        private IHost _host;
        private CancellationTokenSource _cts;

        public EvtaLor(IHost host)
        {
            InitializeComponent();
            // Entries written through EventLog go to the Application log, and AutoLog also makes
            // the base class record start, stop and other state changes there.
            EventLog.Log = "Application";
            AutoLog = true;
            CanHandlePowerEvent = true;
            CanHandleSessionChangeEvent = true;
            CanPauseAndContinue = false;
            CanShutdown = true;
            CanStop = true;
            _host = host;

            // Taken from the host's container rather than created here; StopServiceAsync cancels
            // it and then disposes it.
            _cts = _host.Services.GetRequiredService<CancellationTokenSource>();
        }

        protected override void OnStart(string[] args)
        {
            // Startup runs on a thread-pool task, so OnStart returns at once and the service
            // control manager sees the start as complete before the host has started. Failures are
            // handled inside StartServiceAsync, not reported back here.
            Task.Run(() => StartServiceAsync());
        }

        private async Task StartServiceAsync()
        {
            try
            {
                // Contain a failure to resolve the Worker: log the specific cause, then let the host
                // start anyway so the rest of the service (including the Config API) still comes up.
                try
                {
                    _wrk = _host.Services.GetRequiredService<Worker>();
                }
                catch (Exception wex)
                {
                    VelverenLogger startupLogger = StartupTimer.TryCreateLogger(
                        _host.Services.GetService<ILoggerFactory>());
                    startupLogger?.LogException(
                        $"while resolving {nameof(Worker)} during service startup; scheduled sync/publish will not run until this is resolved and the service is restarted, but the rest of the service (including the Config API) will continue starting",
                        wex);
                    _wrk = null;

                    // Surface the WSUS administration tools prerequisite as a possible underlying cause.
                    LogWsusAdministrationToolsPrerequisite(startupLogger);
                }

                // Runs whether or not the Worker resolved, so the host's own services still start.
                await _host.StartAsync();
                VelverenLogger logger = StartupTimer.TryCreateLogger(_host.Services.GetService<ILoggerFactory>());
                // Runs only after the host has started. The audit service and core settings are
                // optional lookups, so a missing settings service passes null to ReportAtStartup.
                new AlroRex.Services.ContentRepositoryPathComplianceReporter(_host.Services.GetService<AlroRex.Audit.IAuditService>(), logger)
                    .ReportAtStartup(_host.Services.GetService<ICoreSettingsService>()?.GetCoreSettings());
                StartupTimer.LogSummary(logger, $"Service host started");
            }
            catch (Exception ex)
            {
                EventLog.WriteEntry($"An error occurred while starting the service: {ex.Message}", EventLogEntryType.Error);
                // The nonzero ExitCode is reported to the service control manager when the service
                // stops; OnShutdown later overwrites it with 0.
                ExitCode = -1;
            }
        }

        // Best-effort: a failure of the check itself is only logged, so it does not mask the original cause.
        private void LogWsusAdministrationToolsPrerequisite(VelverenLogger logger)
        {
            try
            {
                var checker = _host.Services.GetService<IWsusAdministrationToolsChecker>();
                // A missing checker is skipped without logging anything.
                checker?.Check();
            }
            catch (Exception prereqEx)
            {
                logger?.LogException(
                    $"while checking the WSUS administration tools prerequisite after {nameof(Worker)} failed to resolve",
                    prereqEx);
            }
        }

        protected override void OnStop()
        {
            // OnStop must not return before shutdown has run, so the async path is waited on
            // synchronously here.
            StopServiceAsync().GetAwaiter().GetResult();
        }

        private async Task StopServiceAsync()
        {
            try
            {
                if (_wrk != null)
                {
                    // The Worker gets up to 3 seconds to wind down, and the wait ends early
                    // without error if its own cancellation token fires first.
                    _wrk.RequestShutdown();

                    try
                    {
                        await Task.Delay(3000, _wrk.CancellationMgr.CancellationToken);
                    }
                    catch (OperationCanceledException) { }
                }

                // Cancelled only after the Worker's grace period, so the Worker is asked to stop
                // before the shared token source is cancelled.
                _cts.Cancel();

                try
                {
                    await Task.Delay(3000, _cts.Token);
                }
                catch (OperationCanceledException) { }

                await _host.StopAsync();
            }
            catch (Exception ex)
            {
                EventLog.WriteEntry($"An error occurred while stopping the service: {ex.Message}", EventLogEntryType.Error);
            }
            finally
            {
                // Disposal runs even when an earlier step threw. Nulling each field after
                // disposing it turns these disposals into no-ops on a repeated call.
                _wrk?.Dispose();
                _wrk = null;

                _cts?.Dispose();
                _cts = null;

                _host?.Dispose();
                _host = null;
            }
        }

        /// <summary>
        /// Custom control codes 128..135 (<see cref="CustomCommands"/>): run requests go to the sync
        /// engine as the same commands the Config API publishes; the tests and SUP syncs run here.
        /// </summary>
        protected override void OnCustomCommand(int command)
        {
            try
            {
                // Any failure here, including resolving the aggregator, is caught below and
                // written to the event log rather than escaping to the service runtime.
                var events = _host.Services.GetRequiredService<IEventAggregator>();
                switch ((CustomCommands)command)
                {
                    // RunNow and SelectiveSync publish the same command type and differ only in
                    // the selectiveSync flag.
                    case CustomCommands.RunNow:
                        events.Publish(new RunNowCommand());
                        break;
                    case CustomCommands.SelectiveSync:
                        events.Publish(new RunNowCommand(selectiveSync: true));
                        break;
                    case CustomCommands.ReloadSettings:
                        events.Publish(new ReloadSettingsCommand());
                        break;
                    case CustomCommands.PublishCvePatches:
                        events.Publish(new PublishCvePatchesCommand());
                        break;
                    case CustomCommands.TestSqlConnectionAsSystem:
                        // The test helpers receive the current Worker, which is null if it failed
                        // to resolve at startup.
                        SqlConnectionTester.TestSQLConnectionAsSystem(_wrk);
                        break;
                    case CustomCommands.TestSccmConnectionAsSystem:
                        ConfigMgrConnectionTester.TestConnectionAsSystem(_wrk);
                        break;
                    case CustomCommands.TriggerSupSyncDelta:
                    case CustomCommands.TriggerSupSynFull:
                        // Both SUP trigger codes share this one call. The full flag is true only
                        // for TriggerSupSynFull, so TriggerSupSyncDelta passes false. Codes that
                        // match no case are ignored.
                        ConfigMgrSUPSyncLauncher.LaunchConfigMgrSUPSync(
                            _host.Services.GetRequiredService<IConfigMgrService>(),
                            command == (int)CustomCommands.TriggerSupSynFull);
                        break;
                }
            }
            catch (Exception ex)
            {
                EventLog.WriteEntry($"An error occurred while running the custom command {command}: {ex.Message}", EventLogEntryType.Error);
            }
        }

        protected override void OnShutdown()
        {
            // Reuses the stop path, then sets ExitCode to 0, replacing the -1 that a failed start
            // may have left.
            OnStop();
            ExitCode = 0;
        }
    }
}
