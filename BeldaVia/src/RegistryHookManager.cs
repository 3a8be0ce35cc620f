using System;
using System.Collections.Generic;
using System.IO;
using Microsoft.Win32;

namespace BeldaVia
{
    /// <summary>
    /// Keeps conflicting applications from being restarted while the package runs: each one gets an Image File
    /// Execution Options "Debugger" hook that starts RallaTix-PreventStart.exe instead, which removes the hook
    /// again once the application may run.
    /// </summary>
    public class RegistryHookManager
    {
        private const string IfeoKeyPath = @"SOFTWARE\Microsoft\Windows NT\CurrentVersion\Image File Execution Options\";
        private const string PreventStartFileName = "RallaTix-PreventStart.exe";

        private readonly string _applicationName;

        public RegistryHookManager(string applicationName)
        {
            _applicationName = applicationName ?? string.Empty;
        }

        /// <summary>
        /// Hooks every process name of the list, in the default and, on a 64-bit system, the 32-bit registry view.
        /// </summary>
        public void CreateRegistryHooks(List<string> processList)
        {
            var preventStart = Path.Combine(FileSystemHelper.GetCurrentFolder(), PreventStartFileName);
            foreach (var process in processList)
            {
                var exeFileName = Path.GetFileName(process);
                var debugger = $"\"{preventStart}\" /stopprocess \"/ApplicationName={_applicationName}\" \"/OriginalExe={exeFileName}\"";
                CreateRegistryHook(exeFileName, debugger, RegistryView.Default);
                if (Environment.Is64BitOperatingSystem)
                {
                    CreateRegistryHook(exeFileName, debugger, RegistryView.Registry32);
                }
            }
        }

        private static void CreateRegistryHook(string exeFileName, string debugger, RegistryView view)
        {
            try
            {
                using (var baseKey = RegistryKey.OpenBaseKey(RegistryHive.LocalMachine, view))
                using (var key = baseKey.CreateSubKey(IfeoKeyPath + exeFileName))
                {
                    key.SetValue("Debugger", debugger, RegistryValueKind.String);
                }
                Logger.Write($"Registry hook created for {exeFileName} ({view}).", Logger.Severity.Information);
            }
            catch (Exception ex)
            {
                Logger.WriteException($"while creating the registry hook for {exeFileName} ({view}).", ex, Logger.Severity.Errors);
            }
        }
    }
}
