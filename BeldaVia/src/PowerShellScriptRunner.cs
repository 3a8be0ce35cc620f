/*
 * Runs a PowerShell script inside a PSAppDeployToolkit wrapper, using one runspace that stays open
 * for the object's lifetime. The constructor builds a session that imports the toolkit module and
 * bypasses execution policy, opens the runspace and binds a single PowerShell engine to it. Each
 * RunScript call fills the PsadtHelper wrapper template with the vendor, app, version, script path
 * and arguments, runs it synchronously and turns any recorded errors into an exception. Dispose
 * releases the runspace and engine once.
 */
using Microsoft.PowerShell;
using System;
using System.IO;
using System.Linq;
using System.Management.Automation;
using System.Management.Automation.Runspaces;
using System.ServiceProcess;

namespace BeldaVia
{
    public class PowerShellScriptRunner : IDisposable
    {
        private readonly Runspace _runspace;
        private readonly PowerShell _psEngine;

        public PowerShellScriptRunner()
        {
            var initialSessionState = InitialSessionState.CreateDefault2();

            initialSessionState.ExecutionPolicy = ExecutionPolicy.Bypass;

            initialSessionState.ImportPSModule(new[] { @".\PSAppDeployToolkit\PSAppDeployToolkit\PSAppDeployToolkit.psd1" });

            initialSessionState.ExecutionPolicy = ExecutionPolicy.Bypass;
            _runspace = RunspaceFactory.CreateRunspace(initialSessionState);
            _runspace.Open();

            _psEngine = PowerShell.Create();
            _psEngine.Runspace = _runspace;
        }

        public void RunScript(string scriptPath, string scriptArguments, string vendorName, string appName, string appVersion)
        {
            // Only existence is checked here, because the path is handed to the wrapper rather
            // than loaded directly.
            if (!File.Exists(scriptPath))
            {
                throw new FileNotFoundException("PowerShell script not found.", scriptPath);
            }

            // The engine is reused across calls, so the previous wrapper is cleared first;
            // otherwise it would run again alongside the new one.
            _psEngine.Commands.Clear();

            // Wrap the script in the PSADT deploy wrapper
            string script = PsadtHelper.GetPsadtScriptWrapperContent();

            script = PsadtHelper.ReplaceTokens(script, vendorName, appName, appVersion, scriptPath, scriptArguments);

            // Invoke blocks until the wrapper finishes, and its returned output is discarded.
            _psEngine.AddScript(script).Invoke();
            ThrowOnError();
        }

        private void ThrowOnError()
        {
            if (_psEngine.HadErrors)
            {
                // Each error record's exception becomes one inner exception of the thrown
                // AggregateException.
                throw new AggregateException(_psEngine.Streams.Error.Select(e => e.Exception));
            }
        }

        #region IDisposable Support

        private bool disposedValue;

        protected virtual void Dispose(bool disposing)
        {
            if (!disposedValue)
            {
                if (disposing)
                {
                    try
                    {
                        // The runspace is closed before the engine and runspace are disposed, and
                        // any exception from this teardown is caught so disposedValue is still
                        // set.
                        _runspace?.Close();
                        _psEngine?.Dispose();
                        _runspace?.Dispose();
                    }
                    catch (Exception)
                    {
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

        #endregion
    }
}
