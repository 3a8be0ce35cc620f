using System;

namespace BeldaVia
{
    internal interface IFileLauncherFactory: IDisposable
    {
        /// <summary>
        /// Takes the PowerShell runner factory and the MSI timeout; cleanup comes through
        /// IDisposable.
        /// </summary>
        void InitializeFactory(IPowerShellScriptRunnerFactory psRunnerFactory, int msiInstallationTimeout);

        /// <summary>
        /// Create an instance of a file launcher handler depending on the file type passed to the method
        /// </summary>
        /// <param name="filePath">The path to the file. The file type is determined by the file extension</param>
        /// <returns></returns>
        IFileLauncher CreateInstance(string filePath);
    }
}
