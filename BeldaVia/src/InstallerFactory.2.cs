/*
 * Each call returns a new AutomaticInstaller built on the given file launcher factory.
 */
namespace BeldaVia
{
    internal class InstallerFactory : IInstallerFactory
    {
        public IInstaller CreateInstance(IFileLauncherFactory fileLauncherFactory)
        {
            return new AutomaticInstaller(fileLauncherFactory);
        }
    }
}
