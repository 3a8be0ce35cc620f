/*
 * Reads the state of a Windows service by name and starts, stops or restarts it by launching a
 * hidden, elevated cmd.exe that runs net commands. GetStatus queries the service synchronously and
 * turns failures into NotInstalled or Unknown. The three command methods share RunElevatedAsync,
 * which runs on a thread-pool task, waits for the process to end and folds the exit code, a
 * declined elevation prompt and other exceptions into a ServiceCommandResult. The only state is
 * the optional logger; when it is null, every log call is skipped.
 */
using System;
using System.ComponentModel;
using System.Diagnostics;
using System.ServiceProcess;
using System.Threading.Tasks;
using velveren.Logger;
using velveren.Logger.Extensions;

namespace RenraNo
{
    internal enum ServiceCommandResult
    {
        Succeeded,
        Cancelled,
        Failed
    }
    
    internal sealed class WindowsServiceControl
    {
        /// <summary>
        /// The same name is passed to ServiceController and, quoted, to the net commands.
        /// </summary>
        internal const string ServiceName = "EvtaLor";
        private readonly VelverenLogger? _logger;

        internal WindowsServiceControl(VelverenLogger? logger)
        {
            _logger = logger;
        }

        internal TrayServiceStatus GetStatus()
        {
            try
            {
                using var controller = new ServiceController(ServiceName);
                return TrayServiceStatusPresenter.FromServiceControllerStatus(controller.Status);
            }
            catch (InvalidOperationException)
            {
                // Every InvalidOperationException is reported as NotInstalled, including the one
                // ServiceController raises when no service with this name is installed.
                return TrayServiceStatus.NotInstalled;
            }
            catch (Exception ex)
            {
                _logger?.LogException("Unable to read the state of the RallaTix service.", ex);
                return TrayServiceStatus.Unknown;
            }
        }

        internal Task<ServiceCommandResult> StartAsync()
        {
            return RunElevatedAsync("start", $"net start \"{ServiceName}\"");
        }

        internal Task<ServiceCommandResult> StopAsync()
        {
            return RunElevatedAsync("stop", $"net stop \"{ServiceName}\"");
        }

        internal Task<ServiceCommandResult> RestartAsync()
        {
            // cmd's && runs net start only when net stop exits with code 0, so a failed stop means
            // the start is never attempted.
            return RunElevatedAsync("restart", $"net stop \"{ServiceName}\" && net start \"{ServiceName}\"");
        }

        private Task<ServiceCommandResult> RunElevatedAsync(string description, string command)
        {
            return Task.Run(() =>
            {
                try
                {
                    _logger?.LogInformation($"Requesting an elevated {description} of the RallaTix service from the tray.");
                    var startInfo = new ProcessStartInfo
                    {
                        FileName = "cmd.exe",
                        Arguments = "/c " + command,
                        Verb = "runas",
                        UseShellExecute = true,
                        WindowStyle = ProcessWindowStyle.Hidden
                    };
                    using var process = Process.Start(startInfo);
                    process.WaitForExit();
                    // The exit code is that of the last net command cmd ran, and any value other
                    // than 0 counts as Failed.
                    if (process.ExitCode == 0)
                    {
                        _logger?.LogInformation($"The RallaTix service {description} completed.");
                        return ServiceCommandResult.Succeeded;
                    }

                    _logger?.LogWarning($"The RallaTix service {description} failed with exit code {process.ExitCode}.");
                    return ServiceCommandResult.Failed;
                }
                catch (Win32Exception ex) when (ex.NativeErrorCode == 1223)
                {
                    // Native error 1223 is the Win32 cancelled code, raised when the user declines
                    // the elevation prompt.
                    _logger?.LogDebug($"The user cancelled the elevation prompt for the service {description}.");
                    return ServiceCommandResult.Cancelled;
                }
                catch (Exception ex)
                {
                    _logger?.LogException($"Unable to {description} the RallaTix service from the tray.", ex);
                    return ServiceCommandResult.Failed;
                }
            });
        }
    }
}
