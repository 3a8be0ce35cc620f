/*
 * Checks two desktop conditions through native calls. The first is the Focus Assist level, read
 * from a WNF state with NtQueryWnfStateData. The second is whether the foreground window fills its
 * screen. Both methods catch and log their own exceptions and return a neutral result, FAILED or
 * false, so callers need no error handling of their own.
 */
using System;
using System.Drawing;
using System.Runtime.InteropServices;
using System.Windows.Forms;

namespace BeldaVia
{
    internal class FocusAssistHelper
    {
        [DllImport("NtDll.dll", SetLastError = true)]
        private static extern uint NtQueryWnfStateData(IntPtr pStateName, IntPtr pTypeId, IntPtr pExplicitScope, out uint nChangeStamp, out IntPtr pBuffer, ref uint nBufferSize);

        [DllImport("user32.dll")]
        private static extern IntPtr GetForegroundWindow();

        [DllImport("user32.dll")]
        private static extern IntPtr GetDesktopWindow();

        [DllImport("user32.dll")]
        private static extern IntPtr GetShellWindow();

        [DllImport("user32.dll", SetLastError = true)]
        private static extern int GetWindowRect(IntPtr hwnd, out RECT rc);

        internal enum FocusAssistState
        {
            NOT_SUPPORTED = -2,
            FAILED = -1,
            OFF = 0,
            PRIORITY_ONLY = 1,
            ALARMS_ONLY = 2
        }

        [StructLayout(LayoutKind.Sequential)]
        private struct RECT
        {
            public int Left;
            public int Top;
            public int Right;
            public int Bottom;
        }

        /// <summary>
        /// Marshalled as two inline uints, eight bytes in total, which is the layout passed to
        /// NtQueryWnfStateData.
        /// </summary>
        [StructLayout(LayoutKind.Sequential)]
        private struct WNF_STATE_NAME
        {
            [MarshalAs(UnmanagedType.ByValArray, SizeConst = 2)]
            public uint[] Data;

            public WNF_STATE_NAME(uint Data1, uint Data2)
            {
                // A struct constructor must assign every field. Assigning this in one step does
                // that while also creating the two-element array.
                this = new WNF_STATE_NAME() { Data = new uint[2] { Data1, Data2 } };
            }
        }

        [StructLayout(LayoutKind.Sequential)]
        private struct WNF_TYPE_ID
        {
            public Guid TypeId;
        }

        internal static FocusAssistState GetFocusAssistState()
        {
            try
            {
                WNF_STATE_NAME wsn = new WNF_STATE_NAME(2747210869, 226690622);
                // Serves as the buffer size both in and out. The query is told the buffer holds
                // one pointer's worth of bytes, and the state data is written directly into the
                // wnfStateDataPtr slot rather than into separate memory.
                uint sizeOfInt = (uint)Marshal.SizeOf(typeof(IntPtr));

                // The state name is copied into unmanaged memory because the native call takes a
                // pointer to it. That memory is freed right after the call, before the result is
                // examined.
                IntPtr wnfStateNamePtr = Marshal.AllocHGlobal(Marshal.SizeOf(typeof(WNF_STATE_NAME)));
                Marshal.StructureToPtr(wsn, wnfStateNamePtr, false);

                IntPtr wnfStateDataPtr;
                // A zero status means success; any other status falls through to FAILED. The type
                // ID and explicit scope are passed as null pointers.
                bool successful = NtQueryWnfStateData(wnfStateNamePtr, IntPtr.Zero, IntPtr.Zero, out _, out wnfStateDataPtr, ref sizeOfInt) == 0;
                Marshal.FreeHGlobal(wnfStateNamePtr);
                if (successful)
                {
                    // The bytes read are reinterpreted as an int, so a stored 1 yields
                    // PRIORITY_ONLY and a 2 yields ALARMS_ONLY. A value outside the enum comes
                    // back as an unnamed enum value.
                    return (FocusAssistState)(int)wnfStateDataPtr;
                }
            }
            catch (Exception e)
            {
                Logger.WriteException("An error occurred while checking the Focus Assist state", e, Logger.Severity.Errors);
            }
            return FocusAssistState.FAILED;
        }

        internal static bool IsPresentationModeEnabled()
        {
            try
            {
                IntPtr foregroundWindow = GetForegroundWindow();
                IntPtr desktopWindow = GetDesktopWindow();
                IntPtr shellWindow = GetShellWindow();

                // No foreground window, or the desktop or shell window in front, counts as not
                // being in presentation mode.
                if (!foregroundWindow.Equals(IntPtr.Zero) && !foregroundWindow.Equals(desktopWindow) && !foregroundWindow.Equals(shellWindow))
                {
                    GetWindowRect(foregroundWindow, out RECT appBounds);
                    Rectangle screenBounds = Screen.FromHandle(foregroundWindow).Bounds;
                    // Compares size only, not position: a 1920x1080 window on a 1920x1080 screen
                    // counts as full screen, while a 1920x1079 window does not.
                    return appBounds.Bottom - appBounds.Top == screenBounds.Height && appBounds.Right - appBounds.Left == screenBounds.Width;
                }
            }
            catch (Exception e)
            {
                Logger.WriteException("An error occurred while checking if the active window is fullscreen", e, Logger.Severity.Errors);
            }
            return false;
        }
    }
}
