/*
 * Runs an application's main installer file and, after a fast successful install, checks that the
 * application was registered. Install launches MainFile with MainArg through a launcher from the
 * factory and pauses two seconds. In Install mode, a run under the threshold that returns 0 or
 * 3010 leads to MonitorInProgressInstallation.
 */
using System;
using System.Threading;
using evlaDex.Shared.Enums;
using evlaDex.Shared.Models;

namespace BeldaVia
{
    internal class AutomaticInstaller : IInstaller
    {
        private readonly IFileLauncherFactory _fileLauncherFactory;
        /// <summary>
        /// Threshold in seconds, compared with the timer's elapsed seconds, which are read after
        /// the two-second pause.
        /// </summary>
        protected const int _actionValidationThreshold = 20;

        public AutomaticInstaller(IFileLauncherFactory fileLauncherFactory)
        {
            _fileLauncherFactory = fileLauncherFactory;
        }

        public int Install(ScriptRunnerEnums.EngineMode workMode, AppSettings appSettings, Arguments arg, bool isSystem, bool isIntuneDeployment)
        {
            Logger.Write("Ready to install: [" + arg.VendorName + "] - [" + arg.ProductName + "] - [Package ID: " + appSettings.PackageID + "]", Logger.Severity.Information);

            IFileLauncher fileLauncher = _fileLauncherFactory.CreateInstance(arg.MainFile);

            int exitCode;
            Logger.Write("Starting to install using [MainFile: " + arg.MainFile + "] ", Logger.Severity.Information);
            using var perfTimer = new PerfTimerLogger("Running application install");

            exitCode = fileLauncher.Run(arg.MainFile, arg.MainArg);
            Thread.Sleep(2000);
            if (workMode == ScriptRunnerEnums.EngineMode.Install && perfTimer.Elapsed.TotalSeconds < _actionValidationThreshold)
            {
                if (exitCode == 0 || exitCode == 3010)
                {
                    MonitorInProgressInstallation(appSettings);
                }
            }

            Logger.Write($"Installation finished. Exit code: {exitCode}", Logger.Severity.Information);

            return exitCode;
        }

        /* Confirms that an app truly was installed, rather than exited quickly */
        private static void MonitorInProgressInstallation(AppSettings appSettings)
        {
            Logger.Write($"Installation took less than {_actionValidationThreshold} seconds to complete. Performing installation validation", Logger.Severity.Information);
            try
            {
                // Validation runs only when appSettings.CommandLine has text; a false result from
                // MonitorUninstallKey only logs a warning, exceptions are logged as well, and the
                // exit code Install returns is never changed here.
                if (!string.IsNullOrEmpty(appSettings.CommandLine) && !UninstallKeyHelper.MonitorUninstallKey(appSettings, true))
                {
                    Logger.Write("Unable to validate installation after 3 minutes.", Logger.Severity.Warning);
                }
            }
            catch (Exception ex)
            {
                Logger.WriteException("while monitoring installation.", ex, Logger.Severity.Errors);
            }
        }
    }
}
