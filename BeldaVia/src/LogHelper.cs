/*
 * Decides where logs go and keeps the log folders trimmed. ResolveLogPath points the program's own
 * Logger at a folder chosen from the system and isIntuneDeployment flags. InitializeLoggingPath
 * builds an installer log file path, substitutes it into the installer's logging switch and
 * appends the result to the installer arguments. ResolveInstallerLogPath redirects non-system runs
 * away from the default machine-wide folders, and GetUniqueLogFilename avoids reusing an existing
 * name while room remains. PruneLogs removes .log files older than a retention period given in
 * days.
 */
using System;
using System.IO;
using System.Linq;
using Microsoft.Win32;

namespace BeldaVia
{
    public static class LogHelper
    {
        /// <summary>
        /// Default machine-wide installer log folders. ResolveInstallerLogPath redirects non-system
        /// runs whose logging path starts with either of these.
        /// </summary>
        private static readonly string DEFAULT_INTUNE_INSTALLER_LOG_PATH = Environment.ExpandEnvironmentVariables(@"%ProgramData%\RallaTixInstallLogs");
        private const string DEFAULT_CCM_INSTALLER_LOG_PATH = @"C:\windows\ccm\logs\RallaTixInstallLogs";

        /// <summary>
        /// Creates the directory of the given file path, not the file itself. Create also makes any
        /// missing parent folders. Failures are only logged.
        /// </summary>
        internal static void CreateLogFolder(string filePath)
        {
            try
            {
                FileInfo fileInfo = new FileInfo(filePath);
                if(!fileInfo.Directory.Exists)
                {
                    fileInfo.Directory.Create();
                }
            }
            catch (Exception e)
            {
                Logger.Write("An error occurred while creating the folder for logging: " + e.Message, Logger.Severity.Errors);
            }
        }

        /// <summary>
        /// Returns an empty string when FileInfo rejects the path, such as when it is empty or
        /// malformed, or when the path is a root with no parent directory.
        /// </summary>
        public static string GetFolderPath(string filePath)
        {
            try
            {
                return new FileInfo(filePath).Directory.FullName;
            }
            catch (Exception)
            {
            }
            return string.Empty;
        }

        /// <summary>
        /// Tries the plain name first, then numbered suffixes 01 to 99. Example: installer "setup"
        /// on machine PC1 with prefixing gives "PC1-setup.log". If that file exists and
        /// "PC1-setup_01.log" exists too, the result is "PC1-setup_02.log". When all 99 are taken,
        /// "_99" is returned again. Names are returned without the folder.
        /// </summary>
        public static string GetUniqueLogFilename(string logFolderPath, string installerName, bool prefixLogFilename)
        {
            string logFileNameTemplate = (prefixLogFilename ? Environment.MachineName + "-" : string.Empty) + installerName;
            if (!File.Exists(Path.Combine(logFolderPath, logFileNameTemplate + ".log")))
            {
                return logFileNameTemplate + ".log";
            }
            logFileNameTemplate += "_";
            // The folder is listed once. The ?? pattern matches exactly two characters, so only
            // two-digit suffixes are collected, and the later comparison ignores case.
            var existingLogs = Directory.GetFiles(logFolderPath, logFileNameTemplate + "??.log", SearchOption.TopDirectoryOnly).Select(f => new FileInfo(f).Name);
            for (int iteration = 1; iteration <= 99; iteration++)
            {
                string logFilename = $"{logFileNameTemplate}{iteration:00}.log";
                if (!existingLogs.Any(f => f.Equals(logFilename, StringComparison.InvariantCultureIgnoreCase)))
                {
                    return logFilename;
                }
            }
            return logFileNameTemplate + "99.log";
        }

        /// <summary>
        /// Shared by ResolveLogPath and ResolveInstallerLogPath. The folder name is chosen by the
        /// deployment flag, and the folder is not created here.
        /// </summary>
        internal static string GetUserWritableLogFolder(bool isIntuneDeployment)
        {
            //User-writable fallback folder
            return Path.Combine(
                Environment.GetFolderPath(Environment.SpecialFolder.LocalApplicationData),
                isIntuneDeployment ? "CyraTiaLogs" : "RallaTixLogs");
        }

        /// <summary>
        /// Only system runs use machine-wide folders: the common application data folder when
        /// isIntuneDeployment is set, otherwise the registry-configured directory from
        /// GetCcmLogPath. Non-system runs log to the per-user folder.
        /// </summary>
        public static void ResolveLogPath(bool isIntuneDeployment, bool isSystem)
        {
            if (isSystem)
            {
                if (isIntuneDeployment)
                {
                    Logger.Initialize(Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.CommonApplicationData), "CyraTiaLogs"));
                }
                else
                {
                    Logger.Initialize(GetCcmLogPath());
                }
            }
            else
            {
                Logger.Initialize(GetUserWritableLogFolder(isIntuneDeployment));
            }
        }

        /// <summary>
        /// Reads LogDirectory from the logging key under HKLM. A missing key, a blank value or any
        /// exception falls back to the ccm\logs folder under the Windows directory.
        /// </summary>
        private static string GetCcmLogPath()
        {
            try
            {
                using (RegistryKey baseKey = Registry.LocalMachine)
                {
                    using (RegistryKey key = baseKey.OpenSubKey(@"SOFTWARE\Microsoft\CCM\Logging\@Global"))
                    {
                        if (key != null)
                        {
                            string logPath = key.GetValue("LogDirectory", string.Empty).ToString();
                            if (!string.IsNullOrWhiteSpace(logPath))
                            {
                                return logPath;
                            }
                        }
                    }
                }
            }
            catch
            {
            }
            return Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.Windows), "ccm", "logs");
        }

        /// <summary>
        /// The request is logged even when nothing happens. A missing folder, or a retention of
        /// zero or less, skips deletion entirely. Only .log files directly in the folder are
        /// considered.
        /// </summary>
        internal static void PruneLogs(string logFolderPath, int retention)
        {
            try
            {
                Logger.Write($"Pruning log files older than {retention} day{(retention != 1 ? "s" : string.Empty)} in {logFolderPath}", Logger.Severity.Information);
                if (Directory.Exists(logFolderPath) && retention > 0)
                {
                    string[] files = Directory.GetFiles(logFolderPath, "*.log", SearchOption.TopDirectoryOnly);
                    Logger.Write($"Found {files.Length} log file{(files.Length != 1 ? "s" : string.Empty)} in {logFolderPath}", Logger.Severity.Information);
                    PruneLogs(files, retention);
                }
            }
            catch (Exception e)
            {
                Logger.Write("An error occurred while pruning logs in " + logFolderPath + ". " + e.Message, Logger.Severity.Errors);
            }
        }

        /// <summary>
        /// System runs keep the given path unchanged. For other runs, a path under either default
        /// folder, compared case-insensitively by prefix, is replaced by the per-user folder. Any
        /// other path is kept, with a warning that it must be writable.
        /// </summary>
        public static string ResolveInstallerLogPath(bool isSystem, bool isIntuneDeployment, string loggingPath)
        {
            if (isSystem)
            {
                return loggingPath;
            }

            if (loggingPath.StartsWith(DEFAULT_INTUNE_INSTALLER_LOG_PATH, StringComparison.InvariantCultureIgnoreCase) ||
                loggingPath.StartsWith(DEFAULT_CCM_INSTALLER_LOG_PATH, StringComparison.InvariantCultureIgnoreCase))
            {
                string userWritableLocation = GetUserWritableLogFolder(isIntuneDeployment);
                Logger.Write("Installation is not running as system. The installer log path has been updated to ensure write access: " + userWritableLocation, Logger.Severity.Warning);
                return userWritableLocation;
            }

            Logger.Write("Installation is not running as system. Ensure the provided path is writable by the current user: " + loggingPath, Logger.Severity.Warning);
            return loggingPath;
        }

        /// <summary>
        /// True only when the path contains a space and the switch does not already wrap the
        /// placeholder in quotes. Example: switch "/log {path}" with "C:\My Logs\a.log" gives true,
        /// while switch "/log \"{path}\"" gives false because the quotes are already there.
        /// </summary>
        public static bool PathRequireDoubleQuotes(string loggingSwitch, string path)
        {
            bool containsWhitespace = path.Contains(" ");
            bool containsMissingPathFormatting = !loggingSwitch.ToLowerInvariant().Contains("\"{path}\"");
            return containsWhitespace && containsMissingPathFormatting;
        }

        private static void PruneLogs(string[] logFiles, int retention)
        {
            int logFilesPruned = 0;
            // A file is deleted when its last write is older than now minus the retention. With 7
            // days, a file last written 8 days ago is removed and one from 6 days ago stays. Local
            // time is used on both sides.
            TimeSpan retentionTimeSpan = TimeSpan.FromDays(retention);

            foreach (string file in logFiles)
            {
                FileInfo fileInfo = new FileInfo(file);
                if (fileInfo.LastWriteTime < DateTime.Now.Subtract(retentionTimeSpan))
                {
                    try
                    {   
                        fileInfo.Delete();
                        logFilesPruned++;
                    }
                    catch (Exception e)
                    {
                        // Each failure is logged with the innermost exception's message, and the
                        // loop continues with the next file.
                        Logger.Write("An error occurred while pruning log files. [File: " + fileInfo.FullName + "] [Error: " + e.GetBaseException().Message + "]", Logger.Severity.Errors);
                    }
                }
            }
            if (logFilesPruned > 0)
            {
                Logger.Write(
                    $"{logFilesPruned} log file{(logFilesPruned > 1 ? "s" : string.Empty)} {(logFilesPruned > 1 ? "have" : "has")} been deleted according to log retention setting of {retention} day{(retention > 1 ? "s" : string.Empty)}",
                    Logger.Severity.Information);
            }
        }

        /// <summary>
        /// Does nothing when there is no logging switch, and only warns about a switch without the
        /// {path} placeholder. Otherwise the chosen file path is quoted if needed, substituted into
        /// the switch and appended to MainArg after a space. Its folder is then created, and
        /// LoggingPath is overwritten with the resolved folder.
        /// </summary>
        internal static void InitializeLoggingPath(Arguments arg, bool isSystem, bool isIntuneDeployment)
        {
            try
            {
                if (!string.IsNullOrEmpty(arg.LoggingSwitch))
                {
                    if (arg.LoggingSwitch.ToLower().Contains("{path}"))
                    {
                        string installerLogFolderPath = ResolveInstallerLogPath(isSystem, isIntuneDeployment, arg.LoggingPath);
                        // The unique name is based on MainFile, and PrefixInstallLog controls
                        // whether the machine-name prefix is added.
                        string fullLogFilePath = Path.Combine(installerLogFolderPath, GetUniqueLogFilename(installerLogFolderPath, arg.MainFile, arg.PrefixInstallLog));
                        Logger.Write("Full logging path is: " + fullLogFilePath, Logger.Severity.Information);
                        arg.MainArg = arg.MainArg + " " + arg.LoggingSwitch.Replace("{path}", PathRequireDoubleQuotes(arg.LoggingSwitch, fullLogFilePath) ? '"' + fullLogFilePath + '"' : fullLogFilePath);
                        CreateLogFolder(fullLogFilePath);
                        arg.LoggingPath = installerLogFolderPath; //If this is changed for user receiving Error 1618, Admin to receive logs would not be the same than user.
                    }
                    else
                    {
                        Logger.Write("A logging path has been provided, but no placeholder found.", Logger.Severity.Warning);
                    }
                }
            }
            catch (Exception e)
            {
                Logger.Write("An error occurred while setting logging options: " + e.Message, Logger.Severity.Warning);
            }
        }
    }
}
