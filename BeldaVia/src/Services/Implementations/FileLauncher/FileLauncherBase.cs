/*
 * A shared base for launchers that start external processes. It resolves the system folder once
 * per instance and converts a timeout in minutes into the milliseconds a process wait takes.
 */
using System;

namespace BeldaVia.Services.Implementations.FileLauncher
{
    internal abstract class FileLauncherBase
    {
        protected readonly string _systemPath;
        protected const int _maxProcessTime = 1800000; // 30 minutes  

        protected FileLauncherBase()
        {
            _systemPath = FileSystemHelper.GetSystemPath();
        }

        protected static int GetProcessTimeout(int requestedTimeoutInMinutes)
        {
            // A value of 0 returns int.MaxValue ms, and 45 returns 2,700,000 ms. Above 35,791
            // minutes the checked product overflows and 1,800,000 ms is used instead.
            if (requestedTimeoutInMinutes == 0)
            {
                return int.MaxValue;
            }
            try
            {
                return checked(requestedTimeoutInMinutes * 60 * 1000);
            }
            catch (OverflowException)
            {
                // Value is too large to represent in milliseconds, use default
            }
            return _maxProcessTime;
        }
    }
}
