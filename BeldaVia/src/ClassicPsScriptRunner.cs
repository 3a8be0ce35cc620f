using System;
using System.Diagnostics;
using System.IO;
using System.Text;

namespace BeldaVia
{
    /// <summary>
    /// Runs a script in a separate powershell.exe process. It cannot run ad-hoc commands.
    /// </summary>
    internal class ClassicPsScriptRunner : IPowerShellScriptRunner
    {
        /// <summary>
        /// Executes a script in a new PowerShell process with the given arguments.
        /// It creates a new process and runs the specified script with the provided arguments.
        /// </summary>
        /// <param name="scriptPath">The path to the PowerShell script to be executed.</param>
        /// <param name="scriptArguments">The arguments to be passed to the script (using -param syntax ).</param>
        /// <returns>
        /// Returns an integer indicating the exit code of the PowerShell process.
        /// For more information about the return code, please refer to: https://support.microsoft.com/en-gb/help/556863/powershell-and-powershell-ise-return-codes.
        /// </returns>
        public int RunScript(string scriptPath, string scriptArguments)
        {
            string computerPath = FileSystemHelper.GetSystemPath();
            // Runs the script with the Bypass execution policy for this process only
            // Create new process
            ProcessStartInfo pinfo = new ProcessStartInfo();
            FileInfo fileInfo = new FileInfo(scriptPath);
            // Resolve the path to the script to prepare it to be concatenated into $psCommand
            string psCommand = "&{&\"" + fileInfo.FullName + "\" " + scriptArguments + "; exit $LASTEXITCODE}";
            // Generate base64 encoded version of the $psCommand to be executed so that we don't hit any restrictions with special characters
            string encodedCommand = Convert.ToBase64String(Encoding.Unicode.GetBytes(psCommand));
            string currentDirectory = Environment.CurrentDirectory;

            // Uses the fixed Windows PowerShell path under the system folder rather than whatever
            // powershell.exe PATH would find.
            pinfo.FileName = Path.Combine(computerPath, "WindowsPowerShell\\v1.0\\powershell.exe");
            pinfo.Arguments = $"-ExecutionPolicy Bypass -EncodedCommand {encodedCommand}";
            pinfo.WorkingDirectory = currentDirectory;
            pinfo.ErrorDialog = false;
            pinfo.CreateNoWindow = true;
            pinfo.UseShellExecute = false;
            pinfo.RedirectStandardError = true;
            pinfo.RedirectStandardOutput = true;

            Logger.Write($"Running {pinfo.FileName} {pinfo.Arguments}", Logger.Severity.Information);

            // Start process and wait for exitcode return
            using (Process p = new Process())
            {
                p.StartInfo = pinfo;
                // Only standard output is logged. Standard error is read, but no handler is
                // attached, so its lines are discarded.
                p.OutputDataReceived += new DataReceivedEventHandler((sender, args) =>
                {
                    if (!string.IsNullOrEmpty(args.Data))
                        Logger.Write($"{args.Data}", Logger.Severity.Information);
                });
                Logger.Write("============================== Start of Powershell Console logging =====================================", Logger.Severity.Information);
                p.Start();
                p.BeginOutputReadLine();
                p.BeginErrorReadLine();
                // Int32.MaxValue milliseconds is about 24.8 days, so in practice there is no
                // limit.
                p.WaitForExit(Int32.MaxValue);
                Logger.Write("============================== End of Powershell Console logging =====================================", Logger.Severity.Information);
                Logger.Write($"Exiting With code: {p.ExitCode}", Logger.Severity.Information);

                return p.ExitCode;
            }
        }

        public string[] RunCommand(string command)
        {
            // Callers that need commands, such as the PSADT notification displayer, require a
            // PSADT runner.
            throw new NotSupportedException();
        }
    }
}
