/*
 * Runs PowerShell scripts through one shared runner that a factory supplies when the single
 * launcher instance is built. GetSingleton creates that instance lazily with double-checked
 * locking, and later calls ignore the factory they pass. Run logs the script path, any arguments
 * and whether the PSADT module is used. It returns the runner's exit code, or the HResult of any
 * exception the runner throws. Dispose releases the runner only when it is a PsadtScriptRunner.
 */
using BeldaVia.Helpers;
using velveren.ScriptRunner.Shared.Exceptions;
using velveren.ScriptRunner.Shared.Hosting;
using velveren.ScriptRunner.Shared.Hosting.NoPSADT;
using System;

namespace BeldaVia.Services.Implementations.FileLauncher
{
    internal class PsFileLauncher : FileLauncherBase, IFileLauncher, IDisposable
    {
        private readonly IPowerShellScriptRunner _psRunner;
        private bool disposedValue;

        private static readonly object _lock = new object();
        /// <summary>
        /// Shared by every caller; Dispose does not clear it, so later GetSingleton calls return
        /// the disposed instance.
        /// </summary>
        private static PsFileLauncher _instance = null;
        internal static PsFileLauncher GetSingleton(IPowerShellScriptRunnerFactory psRunnerFactory)
        {
            if (_instance == null)
            {
                lock (_lock)
                {
                    // Checking again inside the lock stops two threads that both saw null from
                    // each creating a launcher and a runner.
                    if (_instance == null)
                    {
                        _instance = new PsFileLauncher(psRunnerFactory);
                    }
                }
            }
            return _instance;
        }

        private PsFileLauncher(IPowerShellScriptRunnerFactory psRunnerFactory)
        {
            _psRunner = psRunnerFactory.GetInstance();
            string runnerTypeName = _psRunner.GetType().Name;
            Logger.Write($"New instance of {runnerTypeName} created.", Logger.Severity.Information);
        }

        public int Run(string filePath, string arg)
        {
            Logger.Write(
                $"Running PowerShell Script. {filePath}" + 
                (!String.IsNullOrEmpty(arg) ? $" With arguments: {arg}" : string.Empty) , 
                Logger.Severity.Information
                );

            try
            {
                // The log says "with" only when the factory returned a PsadtScriptRunner; any
                // other runner type logs "without".
                Logger.Write($"Running the PowerShell script {((_psRunner is PsadtScriptRunner) ? "with" : "without")} the PSADT module.", Logger.Severity.Information);
                int exitCode = _psRunner.RunScript(filePath, arg);
                Logger.Write($"Powershell script has ran and exited with code: {exitCode}", Logger.Severity.Information);
                return exitCode;
            }
            catch (Exception e)
            {
                Logger.WriteException("while running the script", e, Logger.Severity.Errors);
                // Exceptions are not rethrown, so callers get either a script exit code or an
                // exception HResult through the same int.
                return e.HResult;
            }
        }

        #region IDisposable

        protected virtual void Dispose(bool disposing)
        {
            if (!disposedValue)
            {
                if (disposing)
                {
                    // Dispose managed state (managed objects).
                    if (_psRunner is PsadtScriptRunner psadtRunner)
                    {
                        psadtRunner.Dispose();
                    }
                }

                // Setting the flag makes a second Dispose call do nothing.
                disposedValue = true;
            }
        }

        public void Dispose()
        {
            // Do not change this code. Put cleanup code in 'Dispose(bool disposing)' method
            Dispose(disposing: true);
            GC.SuppressFinalize(this);
        }
        #endregion
    }
}
