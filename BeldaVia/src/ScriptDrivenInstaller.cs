using System.IO;
using evlaDex.Shared.Enums;
using evlaDex.Shared.Models;

namespace BeldaVia
{
    /// <summary>
    /// Installs a package by running its install script through a launcher chosen from the script
    /// path, returning the script's exit code.
    /// </summary>
    class ScriptDrivenInstaller : IInstaller
    {
        private readonly IFileLauncherFactory _fileLauncherFactory;


        internal ScriptDrivenInstaller(IFileLauncherFactory fileLauncherFactory)
        {
            _fileLauncherFactory = fileLauncherFactory;
        }

        public int Install(ScriptRunnerEnums.EngineMode workMode, AppSettings appSettings, Arguments arg, bool isSystem, bool isIntuneDeployment)
        {
          
            Logger.Write($"Ready to install: [{ arg.VendorName }] - [{ arg.ProductName }] - [Package ID: { appSettings.PackageID }]");

            // The script path both selects the launcher and names the file it runs.
            var fileLauncher = _fileLauncherFactory.CreateInstance(arg.InstallScriptPath);

            Logger.Write($"Starting to install using script file [Path: { arg.InstallScriptPath }] Argument: { arg.InstallScriptArgument } ");

            int exitCode;

            // Only the script run is timed, not launcher creation or logging.
            using (new PerfTimerLogger("Running application install"))
            {
                exitCode = fileLauncher.Run(arg.InstallScriptPath,  arg.InstallScriptArgument);
            }

            Logger.Write($"Installation finished. Exit code: {exitCode}");

            // The exit code is returned unchanged; nothing here treats any value as failure.
            return exitCode;
        }
    }
}
