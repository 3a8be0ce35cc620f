using System.Diagnostics;

namespace BeldaVia.Services.Implementations.FileLauncher
{
    class BatFileLauncher : FileLauncherBase,IFileLauncher
    {
        /// <summary>
        /// Runs the file directly without a window, in the current directory. Returns the process
        /// exit code.
        /// </summary>
        public int Run(string filePath, string arg)
        {
            Logger.Write($"Running Bat Script. {(!string.IsNullOrEmpty(arg) ? $"With arguments: {arg}" : string.Empty)}", Logger.Severity.Information);
            ProcessStartInfo startInfo = new ProcessStartInfo();
            string workingDirectory = System.Environment.CurrentDirectory;
            startInfo.FileName = filePath;
            startInfo.Arguments = arg;
            startInfo.WorkingDirectory = workingDirectory;
            startInfo.ErrorDialog = false;
            startInfo.CreateNoWindow = true;
            startInfo.UseShellExecute = false;
            Process _p = new Process();
            _p.StartInfo = startInfo;
            _p.Start();
            // int.MaxValue milliseconds is about 24.8 days, so in practice there is no time limit,
            // unlike _maxProcessTime in the other launchers.
            _p.WaitForExit(int.MaxValue);
            Logger.Write($"Exiting With code: {_p.ExitCode}", Logger.Severity.Information);
            return _p.ExitCode;
        }
    }
}
