using System.Diagnostics;

namespace BeldaVia.Services.Implementations.FileLauncher
{
    internal class ExeFileLauncher : FileLauncherBase,IFileLauncher
    {
        /// <summary>
        /// Runs the file directly without a window, in the current directory, and waits up to
        /// _maxProcessTime.
        /// </summary>
        public int Run(string filePath, string arg)
        {
            Logger.Write($"Running EXE File. {(!string.IsNullOrEmpty(arg) ? $"With arguments: {arg}": string.Empty)}", Logger.Severity.Information);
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

            var haveExited = _p.WaitForExit(_maxProcessTime);
            // A timeout logs a warning and stops the process.
            if (!haveExited)
            {
                Logger.Write("Aborted due to timeout.",Logger.Severity.Warning);
                ProcessHelper.StopAfterTimeout(_p);
            } 
            Logger.Write($"Exiting With code: {_p.ExitCode}", Logger.Severity.Information);
            return _p.ExitCode;
        }
    }
}
