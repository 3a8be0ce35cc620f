/*
 * Runs an application's main file through a launcher chosen by its extension and returns the
 * launcher's exit code unchanged. A fresh installation that reports success in under
 * _actionValidationThreshold seconds is then checked against its uninstall registry entry.
 * Problems found during that check are only logged.
 */
using System;
using System.Threading;
using evlaDex.Shared.Enums;
using evlaDex.Shared.Models;

namespace BeldaVia
{
    internal class AutomaticInstaller : IInstaller
    {
        /// <summary>
        /// An AppInstallation that succeeds faster than this is validated.
        /// </summary>
        protected const int _actionValidationThreshold = 20;  // in seconds
        private readonly IFileLauncherFactory _fileLauncherFactory;

        public AutomaticInstaller(IFileLauncherFactory fileLauncherFactory)
        {
            _fileLauncherFactory = fileLauncherFactory;
        }
        public int Install(ScriptRunnerEnums.EngineMode workMode, AppSettings appSettings, Arguments arg, bool isSystem, bool isIntuneDeployment)
        {
            Logger.Write($"Ready to install: [{arg.VendorName}] - [{arg.ProductName}] - [Package ID: {appSettings.PackageID}]", Logger.Severity.Information);

            IFileLauncher launcher = _fileLauncherFactory.CreateInstance(arg.MainFile);
            Logger.Write($"Starting to install using [MainFile: {arg.MainFile}] ", Logger.Severity.Information);
            int exitCode;

            using (PerfTimerLogger timer = new PerfTimerLogger("Running application install"))
            {
                exitCode = launcher.Run(arg.MainFile, arg.MainArg);
                Thread.Sleep(2000); // just to give some cpu time to all nested processes before non-optimized args validation

                // The elapsed time includes the two-second sleep. Example: a launcher that returns
                // after 5 s measures about 7 s, which is below 20, so an exit code of 0 or 3010
                // triggers validation.
                if (workMode == ScriptRunnerEnums.EngineMode.AppInstallation && timer.Elapsed.TotalSeconds < _actionValidationThreshold)
                {
                    if (exitCode == 0 || exitCode == 3010)
                    {
                        MonitorInProgressInstallation(appSettings);
                    }
                }
                Logger.Write($"Installation finished. Exit code: {exitCode}", Logger.Severity.Information);
                return exitCode;
            }
        }

        /// <summary>
        /// Validates only when CommandLine is non-empty. A false result or any exception is logged
        /// and not thrown, so Install still returns the original exit code.
        /// </summary>
        private static void MonitorInProgressInstallation(AppSettings appSettings)
        {
            Logger.Write($"Installation took less than {_actionValidationThreshold} seconds to complete. Performing installation validation", Logger.Severity.Information);
            try
            {
                if (!string.IsNullOrEmpty(appSettings.CommandLine))
                {
                    if (!UninstallKeyHelper.MonitorUninstallKey(appSettings, true))
                    {
                        Logger.Write("Unable to validate installation after 3 minutes.", Logger.Severity.Warning);
                    }
                }
            }
            catch (Exception ex)
            {
                Logger.WriteException("while monitoring installation.", ex, Logger.Severity.Errors);
            }
        }
    }
}
