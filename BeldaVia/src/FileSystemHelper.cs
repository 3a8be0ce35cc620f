/*
 * Small file-system utilities: deleting files in a folder, finding the folder of the running
 * assembly and the System32 path, and granting read-and-execute access on a fixed set of companion
 * files. Each method stands alone. Failures are logged, except in SetAccessControl, where a
 * missing required file throws to the caller.
 */
using System;
using System.IO;
using System.Reflection;
using System.Security.AccessControl;
using System.Security.Principal;

namespace BeldaVia
{
    internal static class FileSystemHelper
    {
        /// <summary>
        /// Without recurse, only files directly in the folder are removed. With it, files in every
        /// subfolder are removed too, but the folders themselves stay in place. Each failure is
        /// logged and skipped, so one locked file does not stop the rest.
        /// </summary>
        internal static void DeleteFiles(DirectoryInfo folder, bool recurse = false)
        {
            foreach (FileInfo file in folder.GetFiles("*", recurse ? SearchOption.AllDirectories : SearchOption.TopDirectoryOnly))
            {
                try
                {
                    Logger.Write($"Deleting file: {file.FullName}", Logger.Severity.Debug);
                    file.Delete();
                }
                catch (UnauthorizedAccessException)
                {
                    Logger.Write($"Cannot delete file {file.FullName} due to insufficient permissions. This is expected if it was created by another user.", Logger.Severity.Warning);
                }
                catch (Exception e)
                {
                    Logger.Write($"Cannot delete file {file.FullName}. {e.Message}", Logger.Severity.Errors);
                }
            }
        }

        /// <summary>
        /// Returns the folder that holds the executing assembly's file, which is not necessarily
        /// the process working directory.
        /// </summary>
        internal static string GetCurrentFolder() => Path.GetDirectoryName(Assembly.GetExecutingAssembly().Location);

        internal static string GetSystemPath()
        {
            // This default is kept only if reading the environment throws, for example when
            // SystemRoot is unset and Path.Combine receives null. The default ends with a
            // backslash; the other results do not.
            string systemPath = "C:\\Windows\\System32\\";
            try
            {
                string check1 = Path.Combine(Environment.GetEnvironmentVariable("SystemRoot"), "System32");
                string check2 = Path.Combine(Environment.GetEnvironmentVariable("WinDir"), "System32");
                systemPath = Directory.Exists(check1) ? check1 : File.Exists(check2) ? check2 : "C:\\Windows\\System32";
            }
            catch (Exception e)
            {
                Logger.Write("An error occurred while getting the System path: " + e.Message, Logger.Severity.Errors);
            }
            Logger.Write("System path is " + systemPath, Logger.Severity.Information);
            return systemPath;
        }

        /// <summary>
        /// The first three files must exist, or FileNotFoundException is thrown. The last two are
        /// optional and are skipped silently when absent. The names are relative, so they resolve
        /// against the process's current working directory.
        /// </summary>
        internal static void SetAccessControl()
        {
            SetAccessControlOnFile("RallaTix-UINotification.exe", true);
            SetAccessControlOnFile("RallaTix-PreventStart.exe", true);
            SetAccessControlOnFile("velveren.ScriptRunner.Shared.dll", true);
            SetAccessControlOnFile("NotificationLocalization.xml", false);
            SetAccessControlOnFile("CompanyLogo", false);
        }

        private static void SetAccessControlOnFile(string filename, bool throwOnMissing)
        {
            Logger.Write($"Checking access control for {filename}", Logger.Severity.Information);
            FileInfo fileInfo = new FileInfo(filename);
            if (!fileInfo.Exists)
            {
                if (throwOnMissing)
                {
                    throw new FileNotFoundException($"Unable to find {filename}");
                }
                return;
            }
            Logger.Write($"Setting access control on {filename}", Logger.Severity.Information);
            // Reads the existing ACL, appends one Allow rule granting ReadAndExecute to the
            // Authenticated Users well-known SID, and writes the ACL back, so existing entries are
            // kept.
            FileSecurity fileSecurity = fileInfo.GetAccessControl();
            FileSystemAccessRule accessRule = new FileSystemAccessRule(new SecurityIdentifier(WellKnownSidType.AuthenticatedUserSid, null), FileSystemRights.ReadAndExecute, AccessControlType.Allow);
            fileSecurity.AddAccessRule(accessRule);
            fileInfo.SetAccessControl(fileSecurity);
        }
    }
}
