/*
 * Launches an executable as a windowless child process, waits for it within the inherited
 * _maxProcessTime limit, and reports its exit code to the caller and the log.
 */
using System;
using System.Diagnostics;

namespace BeldaVia.Services.Implementations.FileLauncher
{
    class ExeFileLauncher : FileLauncherBase, IFileLauncher
    {
        public int Run(string filePath, string arg)
        {
            Logger.Write("Running EXE File. " + (!string.IsNullOrEmpty(arg) ? "With arguments: " + arg : string.Empty), Logger.Severity.Information);

            ProcessStartInfo processStartInfo = new ProcessStartInfo();
            // Relative paths in filePath or arg resolve against the directory current at call
            // time.
            string currentWorkingDir = Environment.CurrentDirectory;

            processStartInfo.FileName = filePath;
            processStartInfo.Arguments = arg;
            processStartInfo.WorkingDirectory = currentWorkingDir;
            processStartInfo.ErrorDialog = false;
            processStartInfo.CreateNoWindow = true;
            // Direct process creation without the shell keeps the process hidden.
            processStartInfo.UseShellExecute = false;

            Process installerProcess = new Process{ StartInfo = processStartInfo };
            installerProcess.Start();

            // WaitForExit returns false when the time limit passes, which hands the process to
            // ProcessHelper.StopAfterTimeout.
            if (!installerProcess.WaitForExit(_maxProcessTime))
            {
                Logger.Write("Aborted due to timeout.", Logger.Severity.Warning);
                ProcessHelper.StopAfterTimeout(installerProcess);
            }

            Logger.Write(string.Format("Exiting With code: {0}", installerProcess.ExitCode), Logger.Severity.Information);

            return  installerProcess.ExitCode;
        }
    }
}
