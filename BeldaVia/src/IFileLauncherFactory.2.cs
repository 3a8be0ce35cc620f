/*
 * Defines a disposable factory that takes a PowerShell runner factory and an MSI timeout, and
 * creates a launcher for a given file path.
 */
using System;

namespace BeldaVia
{
    internal interface IFileLauncherFactory : IDisposable
    {
        void InitializeFactory(IPowerShellScriptRunnerFactory psRunnerFactory, int msiInstallationTimeout);
        IFileLauncher CreateInstance(string filePath);
    }
}
