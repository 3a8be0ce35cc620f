/*
 * Applies an MSP patch by running MsiExec.exe from the system directory with /update, the quoted
 * patch path and any extra arguments. It waits up to the timeout in minutes, with 0 meaning no
 * limit. On timeout it hands the process to ProcessHelper.StopAfterTimeout, then logs and returns
 * the exit code.
 */
using System;
using System.Diagnostics;
using System.IO;

namespace BeldaVia.Services.Implementations.FileLauncher
{
    internal class MspFileLauncher : FileLauncherBase, IFileLauncher
    {
        /// <summary>
        /// The timeout is in minutes; 0 means wait with no limit.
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
                Logger.Write(string.Format("MSP installation timeout is set to {0} minutes.", MspInstallationTimeout), Logger.Severity.Information);
            }

            ProcessStartInfo processStartInfo = new ProcessStartInfo();
            string currentWorkingDir = Environment.CurrentDirectory;

            processStartInfo.FileName = Path.Combine(_systemPath, "MsiExec.exe");
            // For example, a path of C:\p\fix.msp with arg "/qn" gives: /update "C:\p\fix.msp"
            // /qn. The quotes keep paths with spaces intact.
            processStartInfo.Arguments = "/update \"" + filePath + "\" " + arg;
            processStartInfo.WorkingDirectory = currentWorkingDir;
            processStartInfo.ErrorDialog = false;
            processStartInfo.CreateNoWindow = true;
            processStartInfo.UseShellExecute = false;

            Process mspExecutable = new Process() { StartInfo = processStartInfo };
            mspExecutable.Start();

            // GetProcessTimeout turns minutes into milliseconds; a false result means the patch
            // was still running when time ran out.
            if (!mspExecutable.WaitForExit(GetProcessTimeout(MspInstallationTimeout)))
            {
                Logger.Write("Aborted due to timeout.", Logger.Severity.Warning);
                ProcessHelper.StopAfterTimeout(mspExecutable);
            }

            Logger.Write(string.Format("Exiting with code: {0}", mspExecutable.ExitCode), Logger.Severity.Information);
            return mspExecutable.ExitCode;
        }
    }
}
