/*
 * Creates an uninstaller for the given arguments and file launcher factory.
 */
namespace BeldaVia
{
    internal interface IUninstallerFactory
    {
        IUninstaller CreateInstance(Arguments arg, IFileLauncherFactory fileLauncherFactory);
    }
}
