/*
 * Runs a VBScript file through the console host Cscript.exe from the system directory. It passes
 * the quoted script path followed by the extra arguments, waits with no practical time limit and
 * returns the exit code.
 */
using System;
using System.Diagnostics;
using System.IO;

namespace BeldaVia.Services.Implementations.FileLauncher
{
    class VbFileLauncher : FileLauncherBase, IFileLauncher
    {
        public int Run(string filePath, string arg)
        {
            Logger.Write("Running VbScript. " + (!string.IsNullOrEmpty(arg) ? "With arguments: " + arg : string.Empty), Logger.Severity.Information);

            ProcessStartInfo processStartInfo = new ProcessStartInfo();
            string currentWorkingDir = Environment.CurrentDirectory;

            processStartInfo.FileName = Path.Combine(_systemPath, "Cscript.exe");
            // For example, a path of C:\s\a.vbs with arg "x" gives: "C:\s\a.vbs" x.
            processStartInfo.Arguments = "\"" + filePath + "\" " + arg;
            processStartInfo.WorkingDirectory = currentWorkingDir;
            processStartInfo.ErrorDialog = false;
            processStartInfo.CreateNoWindow = true;
            processStartInfo.UseShellExecute = false;

            Process vbScriptExecutable = new Process() { StartInfo = processStartInfo };
            vbScriptExecutable.Start();
            // Int32.MaxValue milliseconds is about 24.8 days, so this launcher has no configurable
            // timeout.
            vbScriptExecutable.WaitForExit(Int32.MaxValue);

            Logger.Write(string.Format("Exiting with code: {0}", vbScriptExecutable.ExitCode), Logger.Severity.Information);

            return vbScriptExecutable.ExitCode;
        }
    }
}
