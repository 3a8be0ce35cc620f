using evlaDex.Shared.Enums;
using System;
using System.IO;
using System.Linq;
using System.Management.Automation;
using System.Management.Automation.Runspaces;
using System.Text;
using static evlaDex.Shared.Enums.ScriptRunnerEnums;

namespace BeldaVia
{
    /// <summary>
    /// Owns one runspace and one PowerShell instance for its whole life. The PSADT session is
    /// opened in the constructor and closed on Dispose, and every command runs in the same session
    /// state, so variables set by one script are visible to the next.
    /// </summary>
    public class PsadtScriptRunner : IPowerShellScriptRunner, IAdtSession
    {
        /// <summary>
        /// Variable name of Psadt v4 session.
        /// </summary>
        public const string _adtSessionVariableName = "adtSession";

        /// <summary>
        /// Path of the PSADT psd1 module
        /// </summary>
        public const string PSADT_MODULE_PATH = @".\PSAppDeployToolkit\PSAppDeployToolkit.psd1";

        /// <summary>
        /// Command to load the PSAppDeployToolkitMain.ps1 script in compatibility mode (PSADT v3).
        /// The path to the script must be prepended with a dot (.) and then followed by path to the file.
        /// </summary>
        private const string compatibilityModeCommand = @". .\PSAppDeployToolkit\Frontend\v3\AppDeployToolkit\AppDeployToolkitMain.ps1";

        private readonly PowerShell _psEngine;
        private readonly Runspace _runspace;
        private bool disposedValue;

        public PsadtScriptRunner(PsadtContentVersion psadtVersion, AdtSessionSettings adtSessionSettings)
        {
            // The enum's default value counts as unspecified. InitializeAdtSession accepts only V3
            // and V4 and throws for any other value.
            if (psadtVersion == default(PsadtContentVersion))
            {
                throw new ArgumentException("PSADT content version must be specified.", nameof(psadtVersion));
            }

            if (adtSessionSettings == null)
            {
                throw new ArgumentNullException(nameof(adtSessionSettings), "Settings for the Adt session cannot be null.");
            }

            // Bypass lets the toolkit and package scripts load whatever the machine's execution
            // policy is.
            InitialSessionState iss = InitialSessionState.CreateDefault2();
            iss.ExecutionPolicy = Microsoft.PowerShell.ExecutionPolicy.Bypass;

            if (Services.Implementations.PowerShell.CustomPSHost.ShouldUseCustomHost())
            {
                //Create a runspace with our PS Host to enable IWR to respect UICulture. Default Host will always returns 'iv-IV' encoding which always raise UI Culture mismatches.
                try
                {
                    var customHost = new Services.Implementations.PowerShell.CustomPSHost();
                    _runspace = RunspaceFactory.CreateRunspace(customHost, iss);
                    Logger.Write($"New Runspace created with a custom PS host. Culture: {customHost.CurrentCulture}, UI Culture: {customHost.CurrentUICulture}", Logger.Severity.Warning);
                }
                catch (Exception ex)
                {
                    // If the custom host fails, the runner falls back to the default host instead
                    // of failing construction.
                    Logger.WriteException("while creating a Runspace with a custome PS host. Will use a Runspace without a custom PS host.", ex, Logger.Severity.Warning);
                    _runspace = RunspaceFactory.CreateRunspace(iss);
                }
            }
            else
            {
                //Create a runspace using the default host
                _runspace = RunspaceFactory.CreateRunspace(iss);
            }

            // The runspace must be open and attached before InitializeAdtSession, because that
            // method sends its setup script through _psEngine.
            _runspace.Open();
            _psEngine = PowerShell.Create();
            _psEngine.Runspace = _runspace;
            InitializeAdtSession(psadtVersion, adtSessionSettings);
        }

        /// <summary>
        /// Executes the <see cref="CloseAdtSession"/> function and releases related resources
        /// </summary>
        /// <remarks>CloseAdtSession swallow most common exceptions thrown so it is safe to rely on a try/using block.</remarks>
        public void Dispose()
        {
            // Do not change this code. Put cleanup code in 'Dispose(bool disposing)' method.
            Dispose(disposing: true);
            GC.SuppressFinalize(this);
        }

        /// <summary>
        /// True if the PSADT session is closed, otherwise false.
        /// </summary>
        /// <returns></returns>
        public bool IsAdtSessionClosed()
        {
            // The catch returns $true when $adtSession is missing or has no IsClosed method, as in
            // V3 where it is never assigned, so no close is attempted.
            var result = SendCommand("try{return $adtSession.IsClosed()}catch{return $true}").FirstOrDefault();
            // The result is compared as text with "True", so an empty result or any non-true
            // output counts as open.
            return result != null && result.ToString() == bool.TrueString;
        }

        public string[] RunCommand(string command)
        {
            return SendCommand(command)
                .Select(r => r.ToString())
                .ToArray();
        }

        public int RunScript(string scriptPath, string scriptArguments)
        {
            if (!File.Exists(scriptPath))
            {
                throw new FileNotFoundException("PowerShell script not found.", scriptPath);
            }

            // The script is dot-sourced by a relative path, so scriptPath is expected to be
            // relative to the current directory, which is also where File.Exists looked.
            scriptPath = $@".\{scriptPath}";

            //Set LastExitCode to 0 before calling the script
            SetLastExitCode(0);
            
            // Dot-sourcing runs the script in the runspace scope, so its variables and
            // $LastExitCode stay readable afterwards. scriptArguments is appended as raw
            // PowerShell syntax. Example: "Deploy.ps1" with "-Mode Silent" gives ". '.\Deploy.ps1'
            // -Mode Silent".
            string command = $". '{EscapeSingleQuotes(scriptPath)}'{(string.IsNullOrWhiteSpace(scriptArguments) ? string.Empty : " " + scriptArguments)}";

            SendCommand(command);

            // Because the code was reset to 0 first, a script that never sets an exit code reports
            // 0 rather than a code left by an earlier script.
            return GetLastExitCode();
        }

        /// <summary>
        /// Dispose internal disposable fields if called from dispose().
        /// </summary>
        /// <param name="disposing"></param>
        protected virtual void Dispose(bool disposing)
        {
            if (!disposedValue)
            {
                if (disposing)
                {
                    // dispose managed state (managed objects)
                    try
                    {
                        // The session is closed while the runspace is still open, since closing
                        // sends commands through it. The engine and runspace are released only
                        // after that.
                        CloseAdtSession();

                        _runspace?.Close();
                        _psEngine?.Dispose();
                        _runspace?.Dispose();
                    }
                    catch (Exception)
                    {
                        //Catching all Psadt exceptions by default.
                    }
                }

                // This is set even when cleanup threw, so a second Dispose does nothing.
                disposedValue = true;
            }
        }

        /// <summary>
        /// Closes the PSADT session using a wrapper command around close close.
        /// <para />Swallow exceptions on purpose.
        /// </summary>
        private void CloseAdtSession()
        {
            try
            {
                Logger.Write("Closing the ADT session if opened.", Logger.Severity.Information);

                if (!IsAdtSessionClosed())
                {
                    Logger.Write("ADT session is open, closing it now.", Logger.Severity.Information);
                    string commad = "$adtSession.Close()";
                    SendCommand(commad);
                }
                else
                {
                    Logger.Write("ADT session is already closed.", Logger.Severity.Information);
                }
            }
            catch (Exception ex)
            {
                //Catching all Psadt exceptions by default.
                Logger.WriteException("while closing the ADT session.", ex, Logger.Severity.Errors);
            }
        }

        /// <summary>
        /// Copy the streams from Powershell engine to our logs
        /// </summary>
        private void CopyLog()
        {
            // The engine is reused, so the streams are cleared after copying. Otherwise the same
            // records would be logged again after the next command.
            if (_psEngine.Streams.Information.Any() || _psEngine.Streams.Warning.Any())
            {
                Logger.Write("============================== Start of Powershell runspace logging =====================================", Logger.Severity.Information);

                foreach (var item in _psEngine.Streams.Information)
                {
                    Logger.Write(item.ToString(), Logger.Severity.Information);
                }

                foreach (var item in _psEngine.Streams.Warning)
                {
                    Logger.Write(item.ToString(), Logger.Severity.Warning);
                }

                Logger.Write("============================= End of Powershell runspace logging ======================================", Logger.Severity.Information);
                _psEngine.Streams.Information.Clear();
                _psEngine.Streams.Warning.Clear();
            }
        }

        /// <summary>
        /// Escapes single quotes so that the value can be safely placed inside a single-quoted PowerShell string.
        /// </summary>
        /// <param name="value"></param>
        /// <returns></returns>
        private static string EscapeSingleQuotes(string value)
        {
            // PowerShell escapes a quote inside a single-quoted string by doubling it: O'Brien
            // becomes 'O''Brien'. Null stays null and interpolates as an empty string, giving ''.
            return value?.Replace("'", "''");
        }

        /// <summary>
        /// Retreive the return code of the script.
        /// </summary>
        /// <returns></returns>
        private int GetLastExitCode()
        {
            object retvar = null;
            try
            {
                retvar = _psEngine.Runspace.SessionStateProxy.GetVariable("LastExitCode");
                // A null value, meaning no exit code was set, reads as 0. A value that cannot be
                // converted is logged and also yields 0.
                return retvar == null ? 0 : Convert.ToInt32(retvar);
            }
            catch (Exception ex)
            {
                Logger.WriteException($"while retrieving the last exit code from the PowerShell engine. {retvar}", ex, Logger.Severity.Errors);
            }

            return 0;
        }

        /// <summary>
        /// Configures the PowerShell engine with a PSADT session for the given PSADT content version
        /// (compatibility mode for v3, native session for v4).
        /// </summary>
        /// <param name="psadtVersion"></param>
        /// <param name="adtSessionSettings"></param>
        private void InitializeAdtSession(PsadtContentVersion psadtVersion, AdtSessionSettings adtSessionSettings)
        {
            try
            {
                var sb = new StringBuilder();

                switch (psadtVersion)
                {
                    // These variables are assigned before the compatibility script is dot-sourced
                    // so they already exist in scope while it loads. DirFiles and installPhase are
                    // assigned after it.
                    case PsadtContentVersion.PsadtV3:
                        sb.AppendLine($"[string]$AppVendor = '{EscapeSingleQuotes(adtSessionSettings.VendorName)}'");
                        sb.AppendLine($"[string]$AppName = '{EscapeSingleQuotes(adtSessionSettings.AppName)}'");
                        sb.AppendLine($"[string]$AppVersion = '{EscapeSingleQuotes(adtSessionSettings.AppVersion)}'");
                        sb.AppendLine($"[string]$DeploymentType = '{adtSessionSettings.DeploymentType}'");
                        sb.AppendLine($"[bool]$NoProcessDetection = $true");
                        sb.AppendLine($"[bool]$DisableLogging = $true");
                        sb.AppendLine(compatibilityModeCommand);
                        sb.AppendLine($"$DirFiles='{EscapeSingleQuotes(adtSessionSettings.DirFiles)}'");
                        sb.AppendLine($"$installPhase='{PsadtHelper.TranslateInstallPhase(adtSessionSettings.InstallPhase)}'");
                        // From here on, non-terminating errors in later commands stop execution
                        // and surface as exceptions.
                        sb.AppendLine($"$ErrorActionPreference = 'Stop'");
                        sb.AppendLine($"(Get-ADTConfig).MSI.LogPath = '{EscapeSingleQuotes(adtSessionSettings.MsiLogPath)}'");
                        sb.AppendLine($"(Get-ADTConfig).MSI.LogPathNoAdminRights = '{EscapeSingleQuotes(adtSessionSettings.MsiLogPath)}'");

                        break;
                    case PsadtContentVersion.PsadtV4:
                        // The hashtable is splatted into Open-ADTSession. -PassThru replaces it in
                        // $adtSession with the session object that IsAdtSessionClosed and
                        // CloseAdtSession call into.
                        sb.AppendLine($"$adtSession = @{{");
                        sb.AppendLine($@"AppVendor = '{EscapeSingleQuotes(adtSessionSettings.VendorName)}'");
                        sb.AppendLine($@"AppName = '{EscapeSingleQuotes(adtSessionSettings.AppName)}'");
                        sb.AppendLine($@"AppVersion = '{EscapeSingleQuotes(adtSessionSettings.AppVersion)}'");
                        sb.AppendLine($@"DeploymentType = '{adtSessionSettings.DeploymentType}'");
                        sb.AppendLine($@"NoProcessDetection = $true");
                        sb.AppendLine($@"DirFiles='{EscapeSingleQuotes(adtSessionSettings.DirFiles)}'");
                        sb.AppendLine($@"RequireAdmin = $false");
                        sb.AppendLine($@"DisableLogging = $true");
                        sb.AppendLine($"}}");
                        sb.AppendLine($"Import-Module {PSADT_MODULE_PATH} -Force");
                        sb.AppendLine($"$adtSession = Open-ADTSession @adtSession -PassThru");
                        sb.AppendLine($"$ErrorActionPreference = 'Stop'");
                        sb.AppendLine($"(Get-ADTConfig).MSI.LogPath = '{EscapeSingleQuotes(adtSessionSettings.MsiLogPath)}'");
                        sb.AppendLine($"(Get-ADTConfig).MSI.LogPathNoAdminRights = '{EscapeSingleQuotes(adtSessionSettings.MsiLogPath)}'");

                        break;
                    default:
                        throw new ArgumentException($"{psadtVersion} is not a supported version to initialize Psadt session.");
                }

                // The whole setup runs as one script, so a failure at any step aborts the rest.
                SendCommand(sb.ToString());
            }
            catch (Exception) 
            {
                // CloseAdtSession swallows its own exceptions, so the rethrow surfaces the
                // original setup failure.
                CloseAdtSession(); //Closing a session that was created but later failed may happen. Best effort to save resources.
                throw;
            }
        }

        /// <summary>
        /// Helper for executing commands and scripts.
        /// </summary>
        /// <param name="command"></param>
        /// <returns></returns>
        private System.Collections.ObjectModel.Collection<PSObject> SendCommand(string command)
        {
            // AddScript appends to the reused instance. Without clearing, earlier commands would
            // run again with each call.
            _psEngine.Commands.Clear();
            _psEngine.Streams.Error.Clear();

            System.Collections.ObjectModel.Collection<PSObject> result;
            try
            {
                result = _psEngine.AddScript(command).Invoke();
            }
            finally
            {
                // The finally block ensures output is logged even when Invoke throws.
                CopyLog();
            }

            // Errors written to the error stream do not make Invoke throw. This turns them into an
            // exception after logging.
            ThrowOnError();
            return result;
        }

        /// <summary>
        /// Set the last exit code.
        /// </summary>
        /// <param name="exitCode"></param>
        private void SetLastExitCode(int exitCode)
        {
            try
            {
                _psEngine.Runspace.SessionStateProxy.SetVariable("LastExitCode", exitCode);
            }
            catch (Exception ex)
            {
                Logger.WriteException($"while setting the last exit code to {exitCode} in the PowerShell engine.", ex, Logger.Severity.Errors);
            }
        }

        /// <summary>
        /// Throw the last error.
        /// Do not throw errors related to command 'Import-LocalizedData'.
        /// </summary>
        /// <exception cref="Exception"></exception>
        private void ThrowOnError()
        {
            // An error is ignored when its category is ObjectNotFound or its activity is
            // Import-LocalizedData. Any other error, including one with no CategoryInfo, throws
            // with every error record included, ignored ones too.
            if (_psEngine.Streams.Error.Any(e => e.CategoryInfo is null || (e.CategoryInfo.Category != ErrorCategory.ObjectNotFound && e.CategoryInfo?.Activity != "Import-LocalizedData")))
            {
                throw new AggregateException(_psEngine.Streams.Error.Select(e => e.Exception));
            }
        }
    }
}
