using System.IO;

namespace BeldaVia
{
    class UninstallerFactory:IUninstallerFactory
    {
        /// <summary>
        /// If an uninstall script file exists, the scripted uninstaller is chosen. Otherwise
        /// automatic detection is used.
        /// </summary>
        public IUninstaller CreateInstance(Arguments arg, IFileLauncherFactory fileLauncherFactory)
        {
            if (File.Exists(arg.UninstallScriptPath))
            {
                return new ScriptDrivenUninstaller(fileLauncherFactory);
            }

            return new AutomaticUninstaller(fileLauncherFactory);
        }
    }
}
