/*
 * Runs installer packages and scripts through one launcher class per file type, each behind the
 * same Run(filePath, arg) contract that returns an exit code. The MSI and MSP launchers start
 * MsiExec from the system folder with /i or /update, wait up to a timeout given in minutes, and
 * hand timed-out processes to ProcessHelper. The VBScript launcher starts Cscript. The PowerShell
 * launcher is a process-wide singleton that delegates to one script runner obtained from a
 * factory, and it disposes that runner when it is a PsadtScriptRunner.
 */
using System;
using System.Diagnostics;
using System.IO;

namespace BeldaVia.Services.Implementations.FileLauncher
{
    /// <summary>
    /// Handles the installation via msi files
    /// </summary>
    internal class MsiFileLauncher : FileLauncherBase, IFileLauncher
    {
        /// <summary>
        /// Stores the timeout in minutes; 0 means wait int.MaxValue milliseconds, as
        /// GetProcessTimeout converts it.
        /// </summary>
        public MsiFileLauncher(int msiInstalltionTimeout) 
        {
            MsiInstallationTimeout = msiInstalltionTimeout;
        }

        private int MsiInstallationTimeout { get; }

        public int Run(string filePath, string arg)
        {
            Logger.Write("Running Msi file. " + (!string.IsNullOrEmpty(arg) ? "With arguments: " + arg : string.Empty), Logger.Severity.Information);

            if (MsiInstallationTimeout == 0)
            {
                Logger.Write("MSI installation timeout is set to infinite.", Logger.Severity.Information);
            }
            else
            {
                Logger.Write($"MSI installation timeout is set to {MsiInstallationTimeout} minutes.", Logger.Severity.Information);
            }

            var processStartInfo = new ProcessStartInfo();
            // The child process runs in this process's current directory, so relative paths inside
            // arg resolve there and not in the package's folder.
            string fileFolderPath = Environment.CurrentDirectory;

            processStartInfo.FileName = Path.Combine(_systemPath, "MsiExec.exe");
            // Only filePath is quoted, so a path with spaces stays one argument; arg is appended
            // raw. For example, C:\Pkg\a b.msi with /qn gives /i "C:\Pkg\a b.msi" /qn.
            processStartInfo.Arguments = "/i \"" + filePath + "\" " + arg;
            processStartInfo.WorkingDirectory = fileFolderPath;
            processStartInfo.ErrorDialog = false;
            processStartInfo.CreateNoWindow = true;
            // CreateNoWindow only takes effect when UseShellExecute is false, so both settings are
            // needed for a hidden run.
            processStartInfo.UseShellExecute = false;

            var process = new Process { StartInfo = processStartInfo };
            process.Start();

            // On timeout the process is passed to ProcessHelper.StopAfterTimeout, and ExitCode is
            // still read afterwards as the return value.
            if (!process.WaitForExit(GetProcessTimeout(MsiInstallationTimeout)))
            {
                Logger.Write("Aborted due to timeout.", Logger.Severity.Warning);
                ProcessHelper.StopAfterTimeout(process);
            }

            Logger.Write($"Exiting with code: {process.ExitCode}", Logger.Severity.Information);

            return process.ExitCode;
        }
    }

    /// <summary>
    /// Handles the installation via msp files
    /// </summary>
    internal class MspFileLauncher : FileLauncherBase, IFileLauncher
    {
        /// <summary>
        /// Follows the same timeout rule as the MSI launcher: the value is in minutes, and 0 means
        /// int.MaxValue milliseconds.
        /// </summary>
        public MspFileLauncher(int mspInstalltionTimeout)
        {
            MspInstallationTimeout = mspInstalltionTimeout;
        }

        private int MspInstallationTimeout { get; }

        public int Run(string filePath, string arg)
        {
            Logger.Write("Running Msp file. " + (!string.IsNullOrEmpty(arg) ? "With arguments: " + arg : string.Empty), Logger.Severity.Information);

            if (MspInstallationTimeout == 0)
            {
                Logger.Write("MSP installation timeout is set to infinite.", Logger.Severity.Information);
            }
            else
            {
                Logger.Write($"MSP installation timeout is set to {MspInstallationTimeout} minutes.", Logger.Severity.Information);
            }

            var processStartInfo = new ProcessStartInfo();
            string fileFolderPath = Environment.CurrentDirectory;

            processStartInfo.FileName = Path.Combine(_systemPath, "MsiExec.exe");
            // /update applies filePath as a patch. As with MSI, only the path is quoted and arg
            // follows it unchanged.
            processStartInfo.Arguments = "/update \"" + filePath + "\" " + arg;
            processStartInfo.WorkingDirectory = fileFolderPath;
            processStartInfo.ErrorDialog = false;
            processStartInfo.CreateNoWindow = true;
            processStartInfo.UseShellExecute = false;

            var process = new Process { StartInfo = processStartInfo };
            process.Start();

            if (!process.WaitForExit(GetProcessTimeout(MspInstallationTimeout)))
            {
                Logger.Write("Aborted due to timeout.", Logger.Severity.Warning);
                ProcessHelper.StopAfterTimeout(process);
            }

            Logger.Write($"Exiting with code: {process.ExitCode}", Logger.Severity.Information);

            return process.ExitCode;
        }
    }

    /// <summary>
    /// Handles the execution of powershell files
    /// </summary>
    internal class PsFileLauncher : FileLauncherBase, IFileLauncher, IDisposable
    {
        /// <summary>
        /// Guards creation of the shared instance so only one runner is fetched from a factory.
        /// </summary>
        private static readonly object _lock = new object();
        private readonly IPowerShellScriptRunner _psRunner;
        private bool disposedValue;
        /// <summary>
        /// A single instance for the whole process, created on the first GetSingleton call.
        /// </summary>
        private static PsFileLauncher _instance;

        /// <summary>
        /// Uses double-checked locking: the outer null check skips the lock once the instance
        /// exists, and the inner check stops two racing threads from each building one.
        /// psRunnerFactory is used only on the first call; later calls return the existing instance
        /// whatever factory they pass.
        /// </summary>
        internal static PsFileLauncher GetSingleton(IPowerShellScriptRunnerFactory psRunnerFactory)
        {
            if (_instance == null)
            {
                lock (_lock)
                {
                    if (_instance == null)
                        _instance = new PsFileLauncher(psRunnerFactory);
                }
            }

            return _instance;
        }

        private PsFileLauncher(IPowerShellScriptRunnerFactory psRunnerFactory)
        {
            // The runner is fetched once here and reused by every Run call on the singleton.
            _psRunner = psRunnerFactory.GetInstance();
            var instanceType = _psRunner.GetType().Name;
            Logger.Write("New instance of " + instanceType + " created.", Logger.Severity.Information);
        }

        public int Run(string filePath, string arg)
        {
            Logger.Write("Running PowerShell Script. " + filePath + (!string.IsNullOrEmpty(arg) ? " With arguments: " + arg : string.Empty), Logger.Severity.Information);

            // Any exception from the runner is logged, and its HResult is returned in place of an
            // exit code, so callers get an int rather than a throw.
            try
            {
                Logger.Write($"Running the PowerShell script {((_psRunner is PsadtScriptRunner) ? "with" : "without")} the PSADT module.", Logger.Severity.Information);
                var result = _psRunner.RunScript(filePath, arg);

                Logger.Write($"Powershell script has ran and exited with code: {result}", Logger.Severity.Information);

                return result;
            }
            catch (Exception ex)
            {
                Logger.WriteException("while running the script", ex, Logger.Severity.Errors);
                return ex.HResult;
            }
        }

        /// <summary>
        /// Only a PsadtScriptRunner is disposed; other runner types are left as they are.
        /// disposedValue makes repeated calls do nothing.
        /// </summary>
        protected virtual void Dispose(bool disposing)
        {
            if (!disposedValue)
            {
                if (disposing)
                {
                    if (_psRunner is PsadtScriptRunner psadtRunner)
                    {
                        psadtRunner.Dispose();
                    }
                }

                disposedValue = true;
            }
        }

        public void Dispose()
        {
            Dispose(true);
            GC.SuppressFinalize(this);
        }
        
    }

    /// <summary>
    /// Handles the execution of vb script files
    /// </summary>
    internal class VbFileLauncher : FileLauncherBase, IFileLauncher
    {
        /// <summary>
        /// Runs the script through Cscript from the system folder, with the quoted path followed by
        /// the raw arg.
        /// </summary>
        public int Run(string filePath, string arg)
        {
            Logger.Write("Running VbScript. " + (!string.IsNullOrEmpty(arg) ? "With arguments: " + arg : string.Empty), Logger.Severity.Information);

            var processStartInfo = new ProcessStartInfo();
            string fileFolderPath = Environment.CurrentDirectory;

            processStartInfo.FileName = Path.Combine(_systemPath, "Cscript.exe");
            processStartInfo.Arguments = "\"" + filePath + "\" " + arg;
            processStartInfo.WorkingDirectory = fileFolderPath;
            processStartInfo.ErrorDialog = false;
            processStartInfo.CreateNoWindow = true;
            processStartInfo.UseShellExecute = false;

            var process = new Process { StartInfo = processStartInfo };
            process.Start();
            // Waits up to int.MaxValue milliseconds, about 24.8 days; there is no separate timeout
            // setting for VBScript.
            process.WaitForExit(int.MaxValue);

            Logger.Write($"Exiting with code: {process.ExitCode}", Logger.Severity.Information);

            return process.ExitCode;
        }
    }
}
