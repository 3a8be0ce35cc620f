/*
 * Maps a file extension to the launcher that runs it. InitializeFactory should be called before
 * CreateInstance for .ps1, .msi or .msp files, because those launchers take the PowerShell runner
 * factory or the MSI timeout stored there. The PowerShell launcher is obtained once and reused,
 * while each other call builds a new launcher. Disposing the factory disposes only that cached
 * PowerShell launcher.
 */
using System;
using System.Globalization;
using System.IO;
using BeldaVia.Services.Implementations.FileLauncher;

namespace BeldaVia
{
    /// <summary>
    /// Implements the interface to simplify the instantiation of file launchers.
    /// </summary>
    internal class FileLauncherFactory : IFileLauncherFactory, IDisposable
    {
        private IPowerShellScriptRunnerFactory _psScriptRunnerFactory;
        private IFileLauncher _psFileLauncher;
        private bool disposedValue;
        /// <summary>
        /// Passed to the MSI and MSP launchers; it stays 0 until InitializeFactory runs.
        /// </summary>
        private int _msiInstallationTimeout;

        public void InitializeFactory(IPowerShellScriptRunnerFactory psRunnerFactory, int msiInstallationTimeout)
        {
            _psScriptRunnerFactory = psRunnerFactory ?? throw new ArgumentNullException(nameof(psRunnerFactory));
            _msiInstallationTimeout = msiInstallationTimeout;
        }
        public IFileLauncher CreateInstance(string filePath)
        {
            var file = new FileInfo(filePath);

            // Matching is case-insensitive. A missing or unlisted extension throws
            // ArgumentException, which RunFile turns into an HResult.
            switch (file.Extension.ToLower(CultureInfo.InvariantCulture))
            {
                case ".vbs":
                    return new VbFileLauncher();
                case ".bat":
                    return new BatFileLauncher();
                case ".ps1":
                    // The first .ps1 request stores the shared launcher, and later .ps1 requests
                    // reuse that stored instance.
                    return _psFileLauncher ?? (_psFileLauncher = PsFileLauncher.GetSingleton(_psScriptRunnerFactory));
                case ".exe":
                    return new ExeFileLauncher();
                case ".msi":
                    return new MsiFileLauncher(_msiInstallationTimeout);
                case ".msp":
                    return new MspFileLauncher(_msiInstallationTimeout);
                case ".cmd":
                    return new CmdFileLauncher();
                default:
                    throw new ArgumentException($"Unsupported file type: {file.Extension}");
            }
        }

        protected virtual void Dispose(bool disposing)
        {
            // disposedValue makes a second Dispose call do nothing.
            if (!disposedValue)
            {
                // The factory keeps only the cached PowerShell launcher; the others it returned
                // are not tracked here.
                if (disposing)
                {
                    (_psFileLauncher as PsFileLauncher)?.Dispose();
                }
                disposedValue = true;
            }
        }
        public void Dispose()
        {
            Dispose(disposing: true);
            GC.SuppressFinalize(this);
        }
    }
}
