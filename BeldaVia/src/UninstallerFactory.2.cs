/*
 * Picks the script-driven uninstaller when the uninstall script file exists, otherwise the
 * automatic one, passing both the same launcher factory.
 */
using System.IO;
using evlaDex.Shared.Models;

namespace BeldaVia
{
    internal class UninstallerFactory : IUninstallerFactory
    {
        public IUninstaller CreateInstance(Arguments arg, IFileLauncherFactory fileLauncherFactory)
        {
            var useScript = File.Exists(arg.UninstallScriptPath);
            return useScript ? new ScriptDrivenUninstaller(fileLauncherFactory) : (IUninstaller)new AutomaticUninstaller(fileLauncherFactory);
        }
    }
}
