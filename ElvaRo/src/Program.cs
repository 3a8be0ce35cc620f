/*
 * Stands in for a blocked program when launched with "/stopprocess", an application name, the
 * blocked exe and that program's own arguments. Running as SYSTEM, it removes the Image File
 * Execution Options "Debugger" hook for that exe from both registry views and relaunches it with
 * the passed-through arguments. As another user, it shows FrmMain with the application name
 * whenever RallaTix-ScriptRunner is running or the user is not elevated. Otherwise it removes the
 * hook and relaunches. A failed removal shows the form instead.
 */
using System;
using Microsoft.Win32;
using System.Collections.Generic;
using System.Diagnostics;
using System.IO;
using System.Linq;
using System.Security.Principal;
using System.Windows.Forms;

namespace ElvaRo
{
    public static class Program
    {
        #region Methods

        /// <summary>
        /// Windows Forms needs a single-threaded apartment for the form shown by
        /// DisplayBlockingMessage.
        /// </summary>
        [STAThread]
        public static void Main(string[] args)
        {
            Application.EnableVisualStyles();
            Application.SetCompatibleTextRenderingDefault(false);
            // Any exception, such as a missing prefix that makes Substring throw, ends the program
            // silently with nothing launched or shown.
            try
            {
                // args received:
                //  0 = /stopprocess
                //  1 = /ApplicationName={0} (for UI)
                //  2 = /OriginalExe={1} (for registry keys & process launch)
                //  3 = ..all the rest are the original args, if any..
                if (args != null && args.Length >= 3 && string.Compare(args[0], "/stopprocess", true) == 0)
                {
                    // Strips the prefix, so "/OriginalExe=SumatraPDF.exe" gives "SumatraPDF.exe".
                    var originalExe = args[2].Substring("/OriginalExe=".Length);
                    // The SYSTEM account runs with no user desktop to show a form on, so it takes
                    // the branch that never shows the message.
                    if (WindowsIdentity.GetCurrent().IsSystem)
                        RunAsSystem(args, originalExe);
                    else
                        RunAsUser(args, originalExe);
                }
            }
            catch { }
        }

        private static void DisplayBlockingMessage(string[] args)
        {
            // "/ApplicationName=Sumatra PDF" gives the title "Sumatra PDF". Application.Run blocks
            // until the form closes.
            var appName = args[1].Substring("/ApplicationName=".Length);

            // Show blocking message
            Application.Run(new FrmMain { ApplicationName = appName });
        }

        private static string GetQuotedArg(string arg)
        {
            // wrap any arg with spaces in quotes when passing it along
            return (!arg.Contains(" ")) ? arg : "\"" + arg + "\"";
        }

        private static bool IsElevated()
        {
            try
            {
                // Any failure here counts as not elevated, because of the catch below.
                var principal = new WindowsPrincipal(WindowsIdentity.GetCurrent());
                if (principal != null)
                    return principal.IsInRole(WindowsBuiltInRole.Administrator);
            }
            catch { }
            return false;
        }

        private static bool IsScriptRunnerRunning()
        {
            try
            {
                foreach (var processName in Process.GetProcesses().Select(it => it.ProcessName))
                {
                    // ProcessName has no ".exe" extension, so one is appended before the
                    // case-insensitive comparison.
                    if (string.Compare(processName + ".exe", "RallaTix-ScriptRunner.exe", true) == 0)
                        return true;
                }
            }
            catch { }
            return false;
        }

        private static void LaunchOriginalApplication(string originalExe, string[] args)
        {
            // Build arguments to pass back to original app
            var argsToPassToExe = new List<string>();
            // Indexes 0 to 2 are this program's own switches. Only the remainder belongs to the
            // relaunched exe.
            if (args.Length >= 4)
                for (int i = 3; i < args.Length; i++)
                    argsToPassToExe.Add(args[i]);
            var exeArgsString = string.Empty;
            if (argsToPassToExe.Count > 0)
            {
                foreach (var arg in argsToPassToExe)
                    exeArgsString += GetQuotedArg(arg) + " ";
                // Trim drops the trailing space left by the loop.
                exeArgsString = exeArgsString.Trim();
            }
            // (sample command line to reproduce this step, for testing)
            //  ...\RallaTix-PreventStart.exe /stopprocess "/ApplicationName=Sumatra PDF" "/OriginalExe=SumatraPDF.exe" "c:\temp\sample.pdf" 
            Process.Start(new ProcessStartInfo(originalExe, exeArgsString));
        }

        private static bool RemoveRegistryHook(string originalExe, RegistryKey rootKey)
        {
            // Prevent recursion -> remove registry hook!
            try
            {
                // Opened writable so the value and subkey can be deleted. Without write access,
                // the open throws, which the catch turns into false.
                using (var ifeo = rootKey.OpenSubKey(@"SOFTWARE\Microsoft\Windows NT\CurrentVersion\Image File Execution Options\", true))
                {
                    if (ifeo != null)
                    {
                        using (var sub = ifeo.OpenSubKey(originalExe, true))
                        {
                            if (sub != null)
                            {
                                // Remove hook
                                sub.DeleteValue("Debugger", false);
                                // The count is read before Close, because the key cannot be
                                // queried after it is closed.
                                var count = sub.ValueCount;
                                sub.Close();

                                // Delete the entire subkey if this exe isn't referenced anymore
                                if (count == 0)
                                    ifeo.DeleteSubKey(originalExe, false);
                            }
                        }
                    }
                }
            }
            catch { return false; }
            // Also true when the key or subkey does not exist, so a hook that is already gone
            // counts as removed.
            return true;
        }

        private static bool RemoveRegistryHooks(string exe)
        {
            // IFEO subkeys are named by bare file name, so any directory part is dropped.
            var exeFileName = Path.GetFileName(exe);
            var success = false;
            using (var baseKey64 = RegistryKey.OpenBaseKey(RegistryHive.LocalMachine, RegistryView.Default))
                success = RemoveRegistryHook(exeFileName, baseKey64);
            // Starts true so that a 32-bit OS, which has no separate 32-bit view, does not cause a
            // failure.
            bool success32 = true;
            if (Environment.Is64BitOperatingSystem)
                using (var baseKey32 = RegistryKey.OpenBaseKey(RegistryHive.LocalMachine, RegistryView.Registry32))
                    success32 = RemoveRegistryHook(exeFileName, baseKey32);

            return (success && success32);
        }

        private static void RunAsSystem(string[] args, string originalExe)
        {
            // SYSTEM permissions: remove registry hook then restart original exe
            if (RemoveRegistryHooks(originalExe))
            {
                // Without a successful removal, relaunching would hit the hook again and start
                // this program recursively.
                LaunchOriginalApplication(originalExe, args);
            }
        }

        private static void RunAsUser(string[] args, string originalExe)
        {
            var isElevated = IsElevated();
            // A running script runner blocks the launch even for an elevated user, before any
            // registry change.
            if (IsScriptRunnerRunning())
            {
                // Display blocking message
                DisplayBlockingMessage(args);
                return;
            }
            if (isElevated)
            {
                // Only an elevated token can write HKLM, which is why this branch is limited to
                // elevated users.
                if (RemoveRegistryHooks(originalExe))
                {
                    // remove hook and re-launch
                    LaunchOriginalApplication(originalExe, args);
                    return;
                }
                else
                {
                    // display an error
                    DisplayBlockingMessage(args);
                    return;
                }
            }
            else
            {
                // Display blocking message
                DisplayBlockingMessage(args);
                return;
            }
        }

        #endregion Methods
    }
}
