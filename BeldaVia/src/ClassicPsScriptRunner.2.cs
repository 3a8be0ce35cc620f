/*
 * Runs a PowerShell script in a hidden Windows PowerShell process and returns that process's exit
 * code. It wraps the script call in a small command, Base64-encodes it, and starts powershell.exe
 * from the system folder. Each non-empty line of standard output goes to the Logger between start
 * and end banners.
 */
using System;
using System.Diagnostics;
using System.IO;
using System.Text;

namespace BeldaVia
{
    /// <inheritdoc />
    // ReSharper disable once InconsistentNaming
    internal class ClassicPsScriptRunner : IPowerShellScriptRunner
    {
        /// <inheritdoc />
        public void RunCommand(string command)
        {
            // This runner only supports scripts, so any call here throws NotSupportedException.
            throw new NotSupportedException();
        }

        /// <inheritdoc />
        public int RunScript(string scriptPath, string scriptArguments)
        {
            var systemPath = FileSystemHelper.GetSystemPath();
            var startInfo = new ProcessStartInfo();
            var fi = new FileInfo(scriptPath);
            // The script's full path is quoted for the call operator, and the arguments are
            // appended as given. The trailing exit $LASTEXITCODE makes powershell.exe exit with
            // the script's last native exit code. For example, scriptPath "a.ps1" with arguments
            // "-x 1" gives &{&"C:\work\a.ps1" -x 1; exit $LASTEXITCODE}.
            var theCommand = "&{&\"" + fi.FullName + "\" " + scriptArguments + "; exit $LASTEXITCODE}";
            // -EncodedCommand expects Base64 of UTF-16LE text, which is what Encoding.Unicode
            // produces, so quotes in the path or arguments need no command-line escaping.
            var encodedCommand = Convert.ToBase64String(Encoding.Unicode.GetBytes(theCommand));
            string work_dir = System.Environment.CurrentDirectory;
            startInfo.FileName = Path.Combine(systemPath, @"WindowsPowerShell\v1.0\powershell.exe");
            startInfo.Arguments = "-ExecutionPolicy Bypass -EncodedCommand " + encodedCommand;
            startInfo.WorkingDirectory = work_dir;
            startInfo.ErrorDialog = false;
            startInfo.CreateNoWindow = true;
            // Redirecting the streams requires UseShellExecute to be false.
            startInfo.UseShellExecute = false;
            startInfo.RedirectStandardError = true;
            startInfo.RedirectStandardOutput = true;
            Logger.Write($"Running {startInfo.FileName} {startInfo.Arguments}", Logger.Severity.Information);
            using (var process = new Process())
            {
                process.StartInfo = startInfo;
                process.OutputDataReceived += (sender, args) =>
                {
                    if (!string.IsNullOrEmpty(args.Data))
                    {
                        Logger.Write(args.Data, Logger.Severity.Information);
                    }
                };
                Logger.Write("============================== Start of Powershell Console logging =====================================", Logger.Severity.Information);
                process.Start();
                // Both redirected streams are read asynchronously so the child does not stall on a
                // full pipe buffer while this thread waits.
                process.BeginOutputReadLine();
                process.BeginErrorReadLine();
                // int.MaxValue milliseconds is about 24.8 days, so in practice this waits for the
                // script to finish.
                process.WaitForExit(int.MaxValue);
                Logger.Write("============================== End of Powershell Console logging =====================================", Logger.Severity.Information);
                Logger.Write($"Exiting With code: {process.ExitCode}", Logger.Severity.Information);
                return process.ExitCode;
            }
        }
    }
}
