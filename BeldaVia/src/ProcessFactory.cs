using System;
using System.Collections.Generic;
using System.ComponentModel;
using System.Diagnostics;
using System.IO;
using System.Linq;
using System.Runtime.InteropServices;

namespace BeldaVia
{
    /// <summary>
    /// Finds the user sessions that run conflicting processes and starts processes in them. On a machine
    /// without Windows sessions (no explorer.exe anywhere), a conflicting process stands for its own session and
    /// processes start under the current account.
    /// </summary>
    internal static class ProcessFactory
    {
        /// <summary>
        /// Keys are the session IDs that run a listed process; values are the process whose account a process
        /// started in that session takes (the session's explorer.exe).
        /// </summary>
        internal static Dictionary<int, int> GetBlockingSessions(List<string> processList)
        {
            var blockingSessions = new Dictionary<int, int>();
            var userSessions = ProcessHelper.GetAllUserSessionId();
            var hasUserSessions = Process.GetProcessesByName("explorer").Length > 0;
            foreach (var process in Process.GetProcesses())
            {
                try
                {
                    if (blockingSessions.ContainsKey(process.SessionId) ||
                        !processList.Contains(ProcessHelper.ResolveProcessName(process), StringComparer.OrdinalIgnoreCase))
                    {
                        continue;
                    }

                    if (userSessions.TryGetValue(process.SessionId, out var explorerId))
                    {
                        blockingSessions.Add(process.SessionId, explorerId);
                    }
                    else if (!hasUserSessions)
                    {
                        blockingSessions.Add(process.SessionId, process.Id);
                    }
                }
                catch (Exception ex)
                {
                    Logger.Write($"Unable to check process {process.Id}: {ex.Message}", Logger.Severity.Debug);
                }
            }

            return blockingSessions;
        }

        /// <summary>
        /// Starts the file with the account of the given process, in that process's session.
        /// </summary>
        internal static Process StartUIProcessAsUser(uint processId, string fileName, string arguments)
        {
            // A bare file name is looked up beside the script runner first, as Windows does.
            fileName = Path.Combine(FileSystemHelper.GetCurrentFolder(), fileName);
            if (Environment.OSVersion.Platform != PlatformID.Win32NT)
            {
                return Process.Start(new ProcessStartInfo(fileName, arguments) { UseShellExecute = false });
            }

            IntPtr process = IntPtr.Zero, token = IntPtr.Zero, userToken = IntPtr.Zero;
            try
            {
                process = OpenProcess(PROCESS_QUERY_INFORMATION, false, processId);
                if (process == IntPtr.Zero || !OpenProcessToken(process, TOKEN_DUPLICATE, out token) ||
                    !DuplicateTokenEx(token, MAXIMUM_ALLOWED, IntPtr.Zero, SecurityImpersonation, TokenPrimary, out userToken))
                {
                    throw new Win32Exception(Marshal.GetLastWin32Error());
                }

                var startupInfo = new STARTUPINFO { cb = Marshal.SizeOf(typeof(STARTUPINFO)), lpDesktop = @"winsta0\default" };
                if (!CreateProcessAsUser(userToken, null, $"\"{fileName}\" {arguments}", IntPtr.Zero, IntPtr.Zero, false,
                        CREATE_NO_WINDOW, IntPtr.Zero, Environment.CurrentDirectory, ref startupInfo, out var processInformation))
                {
                    throw new Win32Exception(Marshal.GetLastWin32Error());
                }

                CloseHandle(processInformation.hThread);
                CloseHandle(processInformation.hProcess);
                return Process.GetProcessById(processInformation.dwProcessId);
            }
            finally
            {
                foreach (var handle in new[] { userToken, token, process })
                {
                    if (handle != IntPtr.Zero) CloseHandle(handle);
                }
            }
        }

        /// <summary>
        /// The name of the account signed in to the session.
        /// </summary>
        internal static string GetUsernameBySessionId(int sessionId)
        {
            if (Environment.OSVersion.Platform != PlatformID.Win32NT)
            {
                return Environment.UserName;
            }

            if (!WTSQuerySessionInformation(IntPtr.Zero, sessionId, WTSUserName, out var buffer, out _))
            {
                throw new Win32Exception(Marshal.GetLastWin32Error());
            }

            try
            {
                return Marshal.PtrToStringUni(buffer);
            }
            finally
            {
                WTSFreeMemory(buffer);
            }
        }

        private const uint PROCESS_QUERY_INFORMATION = 0x0400;
        private const uint TOKEN_DUPLICATE = 0x0002;
        private const uint MAXIMUM_ALLOWED = 0x02000000;
        private const int SecurityImpersonation = 2;
        private const int TokenPrimary = 1;
        private const uint CREATE_NO_WINDOW = 0x08000000;
        private const int WTSUserName = 5;

        [StructLayout(LayoutKind.Sequential, CharSet = CharSet.Unicode)]
        private struct STARTUPINFO
        {
            public int cb;
            public string lpReserved, lpDesktop, lpTitle;
            public int dwX, dwY, dwXSize, dwYSize, dwXCountChars, dwYCountChars, dwFillAttribute, dwFlags;
            public short wShowWindow, cbReserved2;
            public IntPtr lpReserved2, hStdInput, hStdOutput, hStdError;
        }

        [StructLayout(LayoutKind.Sequential)]
        private struct PROCESS_INFORMATION
        {
            public IntPtr hProcess, hThread;
            public int dwProcessId, dwThreadId;
        }

        [DllImport("kernel32.dll", SetLastError = true)]
        private static extern IntPtr OpenProcess(uint access, bool inheritHandle, uint processId);

        [DllImport("kernel32.dll", SetLastError = true)]
        private static extern bool CloseHandle(IntPtr handle);

        [DllImport("advapi32.dll", SetLastError = true)]
        private static extern bool OpenProcessToken(IntPtr process, uint access, out IntPtr token);

        [DllImport("advapi32.dll", SetLastError = true)]
        private static extern bool DuplicateTokenEx(IntPtr token, uint access, IntPtr attributes, int impersonationLevel, int tokenType, out IntPtr newToken);

        [DllImport("advapi32.dll", SetLastError = true, CharSet = CharSet.Unicode)]
        private static extern bool CreateProcessAsUser(IntPtr token, string applicationName, string commandLine, IntPtr processAttributes,
            IntPtr threadAttributes, bool inheritHandles, uint creationFlags, IntPtr environment, string currentDirectory,
            ref STARTUPINFO startupInfo, out PROCESS_INFORMATION processInformation);

        [DllImport("wtsapi32.dll", SetLastError = true, CharSet = CharSet.Unicode)]
        private static extern bool WTSQuerySessionInformation(IntPtr server, int sessionId, int infoClass, out IntPtr buffer, out int bytesReturned);

        [DllImport("wtsapi32.dll")]
        private static extern void WTSFreeMemory(IntPtr memory);
    }
}
