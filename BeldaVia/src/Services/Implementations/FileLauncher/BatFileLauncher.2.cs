/*
 * Runs a batch file directly as a hidden process in the current working directory. It waits with
 * no practical time limit and returns the process exit code, logging the arguments and the code.
 */
using System;
using System.Diagnostics;

namespace BeldaVia.Services.Implementations.FileLauncher
{
    class BatFileLauncher : FileLauncherBase, IFileLauncher
    {
        public int Run(string filePath, string arg)
        {
            Logger.Write("Running Bat Script. " + (!string.IsNullOrEmpty(arg) ? "With arguments: " + arg : string.Empty), Logger.Severity.Information);

            ProcessStartInfo processStartInfo = new ProcessStartInfo();
            string currentWorkingDir = Environment.CurrentDirectory;

            processStartInfo.FileName = filePath;
            processStartInfo.Arguments = arg;
            processStartInfo.WorkingDirectory = currentWorkingDir;
            processStartInfo.ErrorDialog = false;
            processStartInfo.CreateNoWindow = true;
            // CreateNoWindow only takes effect when UseShellExecute is false.
            processStartInfo.UseShellExecute = false;

            Process powershellExecutable = new Process() { StartInfo = processStartInfo };
            powershellExecutable.Start();
            // Int32.MaxValue milliseconds is about 24.8 days, unlike the minute-based timeouts
            // used by the MSI and MSP launchers.
            powershellExecutable.WaitForExit(Int32.MaxValue);
            
            Logger.Write(string.Format("Exiting With code: {0}", powershellExecutable.ExitCode), Logger.Severity.Information);

            return powershellExecutable.ExitCode;
        }
    }
}
