namespace BeldaVia
{
    /// <summary>
    /// Factory creating the application installer.
    /// </summary>
    internal class InstallerFactory : IInstallerFactory
    {
        /// <summary>
        /// Create an installer instance.
        /// </summary>
        /// <param name="fileLauncherFactory">The processus launcher factory to use for the app installer.</param>
        /// <returns>The installer created.</returns>
        public IInstaller CreateInstance(IFileLauncherFactory fileLauncherFactory)
        {
            // A new AutomaticInstaller is returned on every call, and it receives the caller's
            // launcher factory unchanged.
            return new AutomaticInstaller(fileLauncherFactory);
        }
    }
}
