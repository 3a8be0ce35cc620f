/*
 * Uninstalls by running the file at arg.UninstallScriptPath with arg.UninstallScriptArgument
 * through AppModifierBase.RunFile and the injected launcher factory, then logs the exit code and
 * returns it unchanged.
 */
using evlaDex.Shared.Models;

namespace BeldaVia
{
    internal class ScriptDrivenUninstaller : IUninstaller
    {
        private readonly IFileLauncherFactory _fileLauncherFactory;

        internal ScriptDrivenUninstaller(IFileLauncherFactory fileLauncherFactory)
        {
            _fileLauncherFactory = fileLauncherFactory;
        }

        public int Uninstall(AppSettings appSettings, Arguments arg, bool isSystem, bool isIntuneDeployment)
        {
            Logger.Write("Starting uninstall using custom script [File: " + arg.UninstallScriptPath + "] " +
                         "[Arg: " + arg.UninstallScriptArgument + "]", Logger.Severity.Information);
            // appSettings, isSystem and isIntuneDeployment are not read here, so only the two
            // script fields of arg decide what runs.
            int code = AppModifierBase.RunFile(_fileLauncherFactory, arg.UninstallScriptPath, arg.UninstallScriptArgument);

            Logger.Write($"Uninstallation finished. Exit code: {code}", Logger.Severity.Information);
            return code;
        }

    }
}
