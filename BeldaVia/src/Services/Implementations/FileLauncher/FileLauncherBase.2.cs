/*
 * Shared base for launchers, giving the system directory path and turning a timeout in minutes
 * into the milliseconds WaitForExit takes.
 */
using System;

namespace BeldaVia.Services.Implementations.FileLauncher
{
    abstract class FileLauncherBase
    {
        protected readonly string _systemPath;
        protected const int _maxProcessTime = 30 * 60 * 1000;    //30 Minutes

        protected FileLauncherBase()
        {
            // Subclasses join this path with MsiExec.exe or Cscript.exe.
            _systemPath = FileSystemHelper.GetSystemPath();
        }

        /// <summary>
        /// A value of 0 means no limit (Int32.MaxValue). For example, 45 gives 2,700,000 ms, while
        /// 40,000 minutes overflows int and falls back to 30 minutes.
        /// </summary>
        protected static int GetProcessTimeout(int requestedTimeoutInMinutes)
        {
            if (requestedTimeoutInMinutes == 0)
                return Int32.MaxValue;

            int processTimeout;
            try
            {
                processTimeout = checked(requestedTimeoutInMinutes * 60 * 1000);
            }
            catch
            {
                processTimeout = _maxProcessTime;
            }

            return processTimeout;
        }
    }
}
