/*
 * Creates an installer that launches package files through the given launcher factory.
 */
namespace BeldaVia
{
    internal interface IInstallerFactory
    {
        IInstaller CreateInstance(IFileLauncherFactory fileLauncherFactory);
    }
}
