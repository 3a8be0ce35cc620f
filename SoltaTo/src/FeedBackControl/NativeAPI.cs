/*
 * Gathers Win32 window-style, message and system-colour constants with user32 imports for the
 * desktop window handle and a system colour, plus the OS major version, which is read once when
 * the type initialises.
 */
using System.Runtime.InteropServices;

namespace SoltaTo.FeedBackControl
{
	internal class NativeAPI
	{
		public const uint WS_CHILD = 0x40000000;
		public const uint WS_EX_LAYERED = 0x00080000;
		public const uint WS_CLIPSIBLINGS = 0x04000000;
		public const uint WM_ACTIVATEAPP = 0x1C;
		public const int WM_SIZE = 0x05;

		public const int COLOR_ACTIVECAPTION = 2;

		[DllImport("user32.dll", EntryPoint = "GetDesktopWindow")]
		internal static extern nint GetDesktopWindow();

		[DllImport("user32.dll", EntryPoint = "GetSysColor")]
		internal static extern uint GetSysColor(int nIndex);

		public static int version = System.Environment.OSVersion.Version.Major;
	}
}
