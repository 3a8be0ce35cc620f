/*
 * Installs an MSI package by running MsiExec.exe from the system directory with /i, the quoted
 * package path and any extra arguments. It waits up to the timeout in minutes, with 0 meaning no
 * limit. On timeout it hands the process to ProcessHelper.StopAfterTimeout, then logs and returns
 * the exit code.
 */
using System;
using System.Diagnostics;
using System.IO;

namespace BeldaVia.Services.Implementations.FileLauncher
{
    class MsiFileLauncher : FileLauncherBase, IFileLauncher
    {
        /// <summary>
        /// The timeout is in minutes; 0 means wait with no limit.
        /// </summary>
        public MsiFileLauncher(int msiInstalltionTimeout)
        {
            MsiInstallationTimeout = msiInstalltionTimeout;
        }

        private int MsiInstallationTimeout { get; }

        public int Run(string filePath, string arg)
        {
            Logger.Write("Running Msi file. " + (!string.IsNullOrEmpty(arg) ? "With arguments: " + arg : string.Empty), Logger.Severity.Information);

            if(MsiInstallationTimeout == 0)
            {
                Logger.Write("MSI installation timeout is set to infinite.", Logger.Severity.Information);
            }
            else
            {
                Logger.Write(string.Format("MSI installation timeout is set to {0} minutes.", MsiInstallationTimeout), Logger.Severity.Information);
            }

            ProcessStartInfo processStartInfo = new ProcessStartInfo();
            string currentWorkingDir = Environment.CurrentDirectory;

            processStartInfo.FileName = Path.Combine(_systemPath, "MsiExec.exe");
            // For example, a path of C:\p\a.msi with arg "/qn" gives: /i "C:\p\a.msi" /qn. The
            // quotes keep paths with spaces intact.
            processStartInfo.Arguments = "/i \"" + filePath + "\" " + arg;
            processStartInfo.WorkingDirectory = currentWorkingDir;
            processStartInfo.ErrorDialog = false;
            processStartInfo.CreateNoWindow = true;
            processStartInfo.UseShellExecute = false;

            Process msiExecutable = new Process() { StartInfo = processStartInfo };
            msiExecutable.Start();

            // WaitForExit returns false when the time runs out before the process exits.
            if (!msiExecutable.WaitForExit(GetProcessTimeout(MsiInstallationTimeout)))
            {
                Logger.Write("Aborted due to timeout.", Logger.Severity.Warning);
                ProcessHelper.StopAfterTimeout(msiExecutable);
            }

            Logger.Write(string.Format("Exiting with code: {0}", msiExecutable.ExitCode), Logger.Severity.Information);
            return msiExecutable.ExitCode;
        }
    }
}
