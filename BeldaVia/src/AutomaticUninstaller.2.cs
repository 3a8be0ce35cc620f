using System;
using System.Diagnostics;
using System.Threading;
using evlaDex.Shared.Models;

namespace BeldaVia
{
    /// <summary>
    /// Provides code specific for automatically uninstalling the application (when no uninstall script is provided).
    /// </summary>
    internal class AutomaticUninstaller : IUninstaller
    {
        /// <summary>
        /// Thirty minutes in milliseconds (30 × 60 × 1000); after this the wait gives up, but the
        /// child process is left running.
        /// </summary>
        private const int MAX_PROCESS_TIME = 1800000;

        /// <summary>
        /// An uninstall that returns success in under this many seconds counts as suspiciously
        /// fast, and the removal is then checked against the uninstall key.
        /// </summary>
        protected const int _actionValidationThreshold = 20; // seconds

        private readonly IFileLauncherFactory _fileLauncherFactory;

        internal AutomaticUninstaller(IFileLauncherFactory fileLauncherFactory)
        {
            _fileLauncherFactory = fileLauncherFactory ?? throw new ArgumentNullException(nameof(fileLauncherFactory));
        }

        /// <summary>
        /// Uninstalls the specified installableApp.
        /// If the UninstallUseMainFile setting is true and the silent uninstall argument is provided, the uninstallation will use the original setup file to uninstall.
        /// Otherwise the uninstall string of the application is detected and executed.
        /// </summary>
        /// <param name="appSettings">Application settings</param>
        /// <param name="arg">Arguments provided through the command-line or Intune command-line</param>
        /// <param name="isSystem">Whether or not we're running as SYSTEM</param>
        /// <param name="isIntuneDeployment">Is this an Intune deployment</param>
        /// <returns>0 or 3010 for success; Everything else is an error.</returns>
        public int Uninstall(AppSettings appSettings, Arguments arg, bool isSystem, bool isIntuneDeployment)
        {
            using var timer = new PerfTimerLogger("Running application uninstall");

            int result;
            // If the silent uninstall argument is provided and the setting is set to uninstall using main file, proceed to uninstall using main file
            var shouldUninstallUsingInstallerFile = appSettings.UninstallUseMainFile &&
                                                    !string.IsNullOrWhiteSpace(appSettings.SilentUninstallArg);
            if (shouldUninstallUsingInstallerFile)
            {
                result = UninstallUsingInstallerFile(appSettings, arg);
            }
            else
            {
                // Otherwise proceed with normal auto uninstall flow
                result = UninstallUsingAutoDetection(appSettings, arg, isSystem, isIntuneDeployment);
            }

            // Gives the uninstaller a short grace period before the elapsed time is compared. The
            // pause counts toward the timer, so the real window is about 18 seconds.
            Thread.Sleep(2000);

            // Validation runs only for success codes (0, or 3010 for reboot required). A failing
            // exit code is returned unchanged and never monitored.
            if (timer.Elapsed.TotalSeconds < _actionValidationThreshold && (result == 0 || result == 3010))
            {
                MonitorInProgressUninstallation(appSettings);
            }

            return result;
        }

        /// <summary>
        /// Retrieves the uninstall string for the application and builds a valid MSI argument using it.
        /// </summary>
        /// <returns>A valid msi argument ready to be used</returns>
        private static string BuildMsiArgument(string uninstallCommand, string silentUninstallArg)
        {
            // Takes the product code as the first braced GUID in the command. For example,
            // "MsiExec.exe /I{ABC}" gives "{ABC}". If either brace is missing, IndexOf returns -1
            // and Substring throws.
            var indexOf = uninstallCommand.IndexOf("{");
            var lastIndexOf = uninstallCommand.IndexOf("}");
            var productCode = uninstallCommand.Substring(indexOf, lastIndexOf - indexOf + 1);

            // Always forces /X with a quiet UI and a suppressed reboot. The configured silent
            // argument is added after these, so it cannot take them out.
            var msiArgument = "/X" + productCode + " /qn REBOOT=ReallySuppress";
            if (!string.IsNullOrWhiteSpace(silentUninstallArg))
            {
                msiArgument = msiArgument + " " + silentUninstallArg.Trim();
            }

            return msiArgument;
        }

        /// <summary>
        /// Monitors a fast to complete uninstallation
        /// </summary>
        private static void MonitorInProgressUninstallation(AppSettings appSettings)
        {
            Logger.Write($"Uninstallation took less than {_actionValidationThreshold} seconds to complete. Performing uninstallation validation", Logger.Severity.Information);
            try
            {
                // Validation is skipped when CommandLine is empty, so nothing is logged beyond the
                // opening message.
                if (!string.IsNullOrEmpty(appSettings.CommandLine))
                {
                    if (!UninstallKeyHelper.MonitorUninstallKey(appSettings, false))
                    {
                        Logger.Write($"Unable to validate uninstallation after 3 minutes.", Logger.Severity.Warning);
                    }
                }
            }
            catch (Exception ex)
            {
                // Validation failures are only logged and never change the uninstall result
                // already returned to the caller.
                Logger.WriteException("while monitoring uninstallation.", ex, Logger.Severity.Errors);
            }
        }

        /// <summary>
        /// Finds the uninstall string for the product and executes it manually
        /// </summary>
        private static int UninstallExeApplication(string uninstallString, string silentUninstallArg, string enforcedUninstallArgument)
        {
            Logger.Write("Uninstalling EXE application", Logger.Severity.Information);

            // Splits the raw uninstall string into the executable and its arguments in place. Both
            // refs may be rewritten.
            AppModifierBase.ParseUninstallString(ref uninstallString, ref silentUninstallArg);

            if (!string.IsNullOrWhiteSpace(enforcedUninstallArgument))
            {
                Logger.Write($"An enforced uninstall argument is set [{enforcedUninstallArgument}] which will override the original uninstall argument [{silentUninstallArg}]", Logger.Severity.Information);
                silentUninstallArg = enforcedUninstallArgument;
            }

            Logger.Write("Running " + uninstallString + " with argument: " + silentUninstallArg, Logger.Severity.Information);

            var proc = Process.Start(new ProcessStartInfo(uninstallString, silentUninstallArg));

            // After a timeout, the process is stopped, so ExitCode below can be read.
            if (!proc.WaitForExit(MAX_PROCESS_TIME))
            {
                Logger.Write("Aborted due to timeout.", Logger.Severity.Warning);
                ProcessHelper.StopAfterTimeout(proc);
            }

            Logger.Write($"Uninstallation finished. Exit code: {proc.ExitCode}", Logger.Severity.Information);
            return proc.ExitCode;
        }

        private int RunMainFileUninstall(string mainFile, string silentUninstallArg)
        {
            Logger.Write($"Starting uninstall using product binary [MainFile: {mainFile}] [SilentUninstallArg: {silentUninstallArg}]", Logger.Severity.Information);
            var exitCode = AppModifierBase.RunFile(_fileLauncherFactory, mainFile, silentUninstallArg);
            Logger.Write($"Uninstallation finished. Exit code: {exitCode}", Logger.Severity.Information);
            return exitCode;
        }

        /// <summary>
        /// Builds the MSI argument from the given uninstall string and executes it using MsiExec.exe.
        /// </summary>
        /// <param name="uninstallCommand">Uninstallation string</param>
        /// <param name="arg">Script-runner arguments</param>
        private static int UninstallMsiApplication(string uninstallCommand, Arguments arg, string silentUninstallArg, bool isSystem, bool isIntuneDeployment)
        {
            Logger.Write("Uninstalling MSI application", Logger.Severity.Information);

            var msiArgument = BuildMsiArgument(uninstallCommand, silentUninstallArg);
            try
            {
                if (!string.IsNullOrEmpty(arg.LoggingSwitch))
                {
                    // Only a switch containing the {path} placeholder adds an MSI verbose log. The
                    // match ignores case.
                    if (arg.LoggingSwitch.ToLower().Contains("{path}"))
                    {
                        var logPath = LogHelper.ResolveInstallerLogPath(isSystem, isIntuneDeployment, arg.LoggingPath);
                        // Uses the installer log path with "Uninstall-" in front of the main file
                        // name, so the install log is not overwritten.
                        logPath = logPath.Replace(arg.MainFile, "Uninstall-" + arg.MainFile);
                        // The path is quoted when it contains spaces, so MsiExec reads it as a
                        // single argument.
                        msiArgument += " /L*V " + (logPath.Contains(" ") ? "\"" + logPath + "\"" : logPath);
                        LogHelper.CreateLogFolder(logPath);
                    }
                    else
                    {
                        Logger.Write("A logging path has been provided, but no placeholder found.", Logger.Severity.Warning);
                    }
                }
            }
            catch (Exception ex)
            {
                // A logging setup failure does not stop the uninstall. The MSI simply runs without
                // a log file.
                Logger.Write("An error occurred while setting logging options: " + ex.Message, Logger.Severity.Warning);
            }

            if (AppModifierBase.IsMsiExecAvailable())
            {
                Logger.Write("Full uninstall commandline: MsiExec.exe " + msiArgument, Logger.Severity.Information);
                var proc = Process.Start(new ProcessStartInfo("MsiExec.exe", msiArgument));

                if (!proc.WaitForExit(MAX_PROCESS_TIME))
                {
                    Logger.Write("Aborted due to timeout.", Logger.Severity.Warning);
                    ProcessHelper.StopAfterTimeout(proc);
                }

                Logger.Write($"Uninstallation finished. Exit code: {proc.ExitCode}", Logger.Severity.Information);
                return proc.ExitCode;
            }

            // 1618 is the Windows Installer code for another installation already in progress.
            Logger.Write("MsiExec is already running (1618).", Logger.Severity.Warning);
            return 1618;
        }

        /// <summary>
        /// Uses our own conventions to find how the application is uninstalled.
        /// </summary>
        private static int UninstallUsingAutoDetection(AppSettings installableApp, Arguments arg, bool isSystem, bool isIntuneDeployment)
        {
            var uninstallString = UninstallKeyHelper.ResolveUninstallString(UninstallKeyHelper.GetFilteredUninstallKeys(installableApp));

            if (!string.IsNullOrEmpty(uninstallString))
            {
                // Removes surrounding quotes, so that the msiexec prefix check below also matches
                // quoted strings.
                uninstallString = uninstallString.Trim('"');
                Logger.Write("UninstallString is: " + uninstallString, Logger.Severity.Information);

                // The culture-invariant lowercase makes the prefix check independent of the
                // machine locale.
                if (uninstallString.ToLower(System.Globalization.CultureInfo.InvariantCulture).StartsWith("msiexec"))
                {
                    return UninstallMsiApplication(uninstallString, arg, installableApp.SilentUninstallArg, isSystem, isIntuneDeployment);
                }

                return UninstallExeApplication(uninstallString, installableApp.SilentUninstallArg, installableApp.EnforcedUninstallArgument);
            }

            Logger.Write("Warning: Unable to find the uninstall string for: " + installableApp.ApplicationNameFilter + " with version " + installableApp.ApplicationVersionFilter, Logger.Severity.Warning);
            // 65535 is this program's own failure code for the case where no uninstall string is
            // found.
            return 65535;
        }

        /// <summary>
        /// Runs the provided setup file to uninstall the application.
        /// </summary>
        private int UninstallUsingInstallerFile(AppSettings installableApp, Arguments arg)
        {
            // Both CommandLine and MainFile must be set. When either is missing, the result is
            // 65535 and nothing is run.
            if (!string.IsNullOrEmpty(installableApp.CommandLine))
            {
                if (!string.IsNullOrEmpty(arg.MainFile))
                {
                    Logger.Write("Ready to uninstall: [" + installableApp.VendorName + "] - [" + installableApp.ProductName + "] - [Package ID: " + installableApp.PackageID + "]", Logger.Severity.Information);
                    return RunMainFileUninstall(arg.MainFile, installableApp.SilentUninstallArg);
                }

                Logger.Write("Unable to identify the main file which we will use to uninstall the software", Logger.Severity.Warning);
                return 65535;
            }

            Logger.Write("No argument for the script-runner", Logger.Severity.Warning);
            return 65535;
        }
    }
}
