/*
 * Defines a factory that builds an installer around a given file launcher factory.
 */
using BeldaVia.Services.Implementations.FileLauncher;

namespace BeldaVia
{
    internal interface IInstallerFactory
    {
        IInstaller CreateInstance(IFileLauncherFactory fileLauncherFactory);
    }
}
