using evlaDex.Shared.Models;

namespace BeldaVia
{
    /// <summary>
    /// Provides code for uninstalling the application using a custom script.
    /// </summary>
    internal class ScriptDrivenUninstaller : IUninstaller
    {
        private readonly IFileLauncherFactory _fileLauncherFactory;

        internal ScriptDrivenUninstaller(IFileLauncherFactory fileLauncherFactory)
        {
            _fileLauncherFactory = fileLauncherFactory;
        }

        /// <summary>
        /// Uses a custom script to uninstall the application.
        /// </summary>
        /// <param name="isSystem">Whether or not we're running as SYSTEM</param>
        public int Uninstall(AppSettings appSettings, Arguments arg, bool isSystem, bool isIntuneDeployment)
        {
            // Nothing here checks that the script exists. The factory chooses this class only when
            // the file is present.
            Logger.Write("Starting uninstall using custom script [File: " + arg.UninstallScriptPath + "] [Arg: " + arg.UninstallScriptArgument + "]", Logger.Severity.Information);
            // The script's exit code is returned exactly as it is, and no post-uninstall
            // validation runs.
            var exitCode = AppModifierBase.RunFile(_fileLauncherFactory, arg.UninstallScriptPath, arg.UninstallScriptArgument);
            Logger.Write($"Uninstallation finished. Exit code: {exitCode}", Logger.Severity.Information);
            return exitCode;
        }
    }
}
