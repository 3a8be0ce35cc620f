using evlaDex.Shared.Models;
using System;
using System.Diagnostics;
using System.Globalization;
using System.IO;
using System.Runtime.CompilerServices;
using System.Threading;

namespace BeldaVia
{
    /// <summary>
    /// Uninstalls either by running the installer file with its silent uninstall argument or by
    /// running the uninstall string found under the registry uninstall keys.
    /// </summary>
    internal class AutomaticUninstaller : IUninstaller
    {
        /// <summary>
        /// The period in seconds until which it's our responsibility to monitor uninstall registration keys when an uninstall exits early.
        /// </summary>
        protected const int _actionValidationThreshold = 20;

        /// <summary>
        /// The maximum amount of time that ScriptRunner will let a process run before giving up. Set to 30 minutes.
        /// </summary>
        private const int MAX_PROCESS_TIME = 1800000;

        private readonly IFileLauncherFactory _fileLauncherFactory;

        internal AutomaticUninstaller(IFileLauncherFactory fileLauncherFactory)
        {
            _fileLauncherFactory = fileLauncherFactory ?? throw new ArgumentNullException(nameof(fileLauncherFactory));
        }

        public int Uninstall(AppSettings appSettings, Arguments arg, bool isSystem, bool isIntuneDeployment)
        {
            int exitCode;
            using (var timer = new PerfTimerLogger("Running application uninstall"))
            {
                // The installer-file route needs the flag and a non-blank SilentUninstallArg. If
                // either is missing, auto-detection is used even when the flag is set.
                if (appSettings.UninstallUseMainFile && !string.IsNullOrWhiteSpace(appSettings.SilentUninstallArg))
                {
                    exitCode = UninstallUsingInstallerFile(appSettings, arg);
                }
                else
                {
                    exitCode = UninstallUsingAutoDetection(appSettings, arg, isSystem, isIntuneDeployment);
                }

                // The timer is still running during this wait, so an uninstall must itself finish
                // in under 18 seconds to be monitored.
                Thread.Sleep(2000); //2 seconds to perform an extra check for a potential ongoing uninstall.

                //Checking to see if monitoring needs to be performed if the uninstall happened quickly
                if (timer.Elapsed.TotalSeconds < _actionValidationThreshold)
                {
                    // 3010 is success with a reboot required. Only successful quick exits are
                    // monitored, and only when CommandLine is set.
                    if (exitCode == 0 || exitCode == 3010)
                    {
                        MonitorInProgressUninstallation(appSettings);
                    }
                }

                return exitCode;
            }
        }

        /// <summary>
        /// Builds the MSI argument
        /// </summary>
        /// <param name="uninstallCommand"></param>
        /// <param name="silentUninstallArg"></param>
        private static string BuildMsiArgument(string uninstallCommand, string silentUninstallArg)
        {
            // The product code is taken from the first {...} whether the string uses /I or /X.
            // Example: "MsiExec.exe /I{ABC-123}" gives "/X{ABC-123} /qn REBOOT=ReallySuppress".
            int start = uninstallCommand.IndexOf("{");
            int end = uninstallCommand.IndexOf("}");
            var uninstallProductID = uninstallCommand.Substring(start, end - start + 1);
            // /qn runs msiexec without UI, and REBOOT=ReallySuppress keeps it from restarting the
            // machine.
            var uninstallCommandLine = $"/X{uninstallProductID} /qn REBOOT=ReallySuppress";

            if (!string.IsNullOrWhiteSpace(silentUninstallArg))
            {
                uninstallCommandLine += $" {silentUninstallArg.Trim()}";
            }

            return uninstallCommandLine;
        }

        /// <summary>
        /// Monitors the uninstallation process for a certain amount of seconds.
        /// </summary>
        /// <remarks>
        /// Termination timeout is 3 minutes.
        /// </remarks>
        /// <param name="appSettings">Application to monitor for uninstallation.</param>
        private static void MonitorInProgressUninstallation(AppSettings appSettings)
        {
            Logger.Write($"Uninstallation took less than {_actionValidationThreshold} seconds to complete. Performing uninstallation validation", Logger.Severity.Information);
            try
            {
                if (!string.IsNullOrEmpty(appSettings.CommandLine))
                {
                    if (!UninstallKeyHelper.MonitorUninstallKey(appSettings, false))
                    {
                        Logger.Write("Unable to validate uninstallation after 3 minutes.", Logger.Severity.Warning);
                    }
                }
            }
            catch (Exception ex)
            {
                Logger.WriteException("while monitoring uninstallation.", ex, Logger.Severity.Errors);
            }
        }

        /// <summary>
        /// Uninstalls as an EXE application.
        /// </summary>
        /// <param name="uninstallString">The full uninstallation command line.</param>
        /// <param name="silentUninstallArg">Silent parameters for the uninstallation - if not already included in the commandline.</param>
        private static int UninstallExeApplication(string uninstallString, string silentUninstallArg, string enforcedUninstallArgument)
        {
            Logger.Write("Uninstalling EXE application", Logger.Severity.Information);
            AppModifierBase.ParseUninstallString(ref uninstallString, ref silentUninstallArg);
            //If 'Enforced Uninstall Switch' is specified, the EnforcedUninstallArgument property will take priority over SilentUninstallArg
            if (!string.IsNullOrWhiteSpace(enforcedUninstallArgument))
            {
                Logger.Write("An enforced uninstall argument is set [" + enforcedUninstallArgument + "] which will override the original uninstall argument [" + silentUninstallArg + "]", Logger.Severity.Information);
                // The enforced argument replaces the parsed argument outright rather than being
                // appended to it.
                silentUninstallArg = enforcedUninstallArgument;
            }
            Logger.Write("Running " + uninstallString + " with argument: " + silentUninstallArg, Logger.Severity.Information);
            var priProcess = Process.Start(new ProcessStartInfo(uninstallString, silentUninstallArg));

            //Waiting a max of 30 minutes for the process to finish
            if (!priProcess.WaitForExit(MAX_PROCESS_TIME))
            {
                Logger.Write("Aborted due to timeout.", Logger.Severity.Warning);
                ProcessHelper.StopAfterTimeout(priProcess);
            }

            Logger.Write($"Uninstallation finished. Exit code: {priProcess.ExitCode}", Logger.Severity.Information);
            return priProcess.ExitCode;
        }

        private int RunMainFileUninstall(string mainFile, string silentUninstallArg)
        {
            Logger.Write("Starting uninstall using product binary [MainFile: " + mainFile + "] " +
                         "[SilentUninstallArg: " + silentUninstallArg + "]", Logger.Severity.Information);
            int code = AppModifierBase.RunFile(_fileLauncherFactory, mainFile, silentUninstallArg);

            Logger.Write($"Uninstallation finished. Exit code: {code}", Logger.Severity.Information);
            return code;
        }

        /// <summary>
        /// Uninstalls as an MSI application.
        /// </summary>
        /// <param name="uninstallCommand">The full uninstallation command line.</param>
        /// <param name="arg">The Arguments object containing all uninstall preferences.</param>
        /// <param name="silentUninstallArg">Silent parameters for the uninstallation - if not already included in the commandline.</param>
        private static int UninstallMsiApplication(string uninstallCommand, Arguments arg, string silentUninstallArg, bool isSystem, bool isIntuneDeployment)
        {
            Logger.Write("Uninstalling MSI application", Logger.Severity.Information);

            string uninstallCommandLine = BuildMsiArgument(uninstallCommand, silentUninstallArg);

            try
            {
                if (!string.IsNullOrEmpty(arg.LoggingSwitch))
                {
                    // The switch only has to contain {path}, in any case. Its own text is never
                    // added; /L*V with the resolved file is always appended, quoted only when the
                    // path has spaces.
                    if (arg.LoggingSwitch.ToLower().Contains("{path}"))
                    {
                        string msiLogPath = LogHelper.ResolveInstallerLogPath(isSystem, isIntuneDeployment, arg.LoggingPath);
                        string combinedFileName = LogHelper.GetUniqueLogFilename(msiLogPath, $"Uninstall-{arg.MainFile}", arg.PrefixInstallLog);
                        string msiLog = Path.Combine(msiLogPath, combinedFileName);

                        Logger.Write($"Full logging path is: {msiLog}", Logger.Severity.Information);

                        //Append path to uninstall command
                        uninstallCommandLine += $" /L*V {(msiLog.Contains(" ") ? "\"" + msiLog + "\"" : msiLog)}";

                        LogHelper.CreateLogFolder(msiLog);
                    }
                    else
                    {
                        Logger.Write("A logging path has been provided, but no placeholder found.", Logger.Severity.Warning);
                    }
                }
            }
            catch (Exception ex)
            {
                // A failure while setting up logging only warns, and the uninstall still runs
                // without the log switch.
                Logger.Write($"An error occurred while setting logging options: {ex.Message}", Logger.Severity.Warning);
            }

            // When msiexec is unavailable, the uninstall is not started and 1618, the Windows
            // Installer code for another installation in progress, is returned.
            if (AppModifierBase.IsMsiExecAvailable())
            {
                Logger.Write($"Full uninstall commandline: MsiExec.exe {uninstallCommandLine}", Logger.Severity.Information);
                var process = Process.Start(new ProcessStartInfo("MsiExec.exe", uninstallCommandLine));

                //Waiting a max of 30 minutes for the process to finish
                if (!process.WaitForExit(MAX_PROCESS_TIME))
                {
                    Logger.Write("Aborted due to timeout.", Logger.Severity.Warning);
                    ProcessHelper.StopAfterTimeout(process);
                }

                Logger.Write($"Uninstallation finished. Exit code: {process.ExitCode}", Logger.Severity.Information);
                return process.ExitCode;
            }
            else
            {
                Logger.Write("MsiExec is already running (1618).", Logger.Severity.Warning);
                return (int)ScriptRunnerExitCode.ERROR_INSTALL_ALREADY_RUNNING;
            }
        }

        private static int UninstallUsingAutoDetection(AppSettings installableApp, Arguments arg, bool isSystem, bool isIntuneDeployment)
        {
            string uninstallString = UninstallKeyHelper.ResolveUninstallString(UninstallKeyHelper.GetFilteredUninstallKeys(installableApp));

            if (!string.IsNullOrEmpty(uninstallString))
            {
                uninstallString = uninstallString.Trim('\"'); //To cater for some poorly managed apps that might end up wrongly quoting the full path (if auto detected).
                Logger.Write($"UninstallString is: {uninstallString}", Logger.Severity.Information);

                if (uninstallString.ToLower(CultureInfo.InvariantCulture).StartsWith("msiexec"))
                {
                    return UninstallMsiApplication(uninstallString, arg, installableApp.SilentUninstallArg, isSystem, isIntuneDeployment);
                }
                else
                {
                    return UninstallExeApplication(uninstallString, installableApp.SilentUninstallArg, installableApp.EnforcedUninstallArgument);
                }
            }

            Logger.Write($"Warning: Unable to find the uninstall string for: {installableApp.ApplicationNameFilter} with version {installableApp.ApplicationVersionFilter}", Logger.Severity.Warning);
            // 65535 marks "nothing run". Because it is not 0 or 3010, it never triggers
            // monitoring.
            return 65535;
        }

        private int UninstallUsingInstallerFile(AppSettings installableApp, Arguments arg)
        {
            // CommandLine must be set for this route even though only MainFile and
            // SilentUninstallArg are used.
            if (!string.IsNullOrEmpty(installableApp.CommandLine))
            {
                if (!string.IsNullOrEmpty(arg.MainFile))
                {
                    Logger.Write($"Ready to uninstall: [{installableApp.VendorName}] - [{installableApp.ProductName}] - [Package ID: {installableApp.PackageID}]", Logger.Severity.Information);

                    return RunMainFileUninstall(arg.MainFile, installableApp.SilentUninstallArg);
                }
                else
                {
                    Logger.Write("Unable to identify the main file which we will use to uninstall the software", Logger.Severity.Warning);
                }
            }
            else
            {
                Logger.Write($"No argument for the script-runner", Logger.Severity.Warning);
            }

            return 65535;
        }
    }
}
