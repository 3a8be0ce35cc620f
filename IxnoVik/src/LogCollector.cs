/*
 * Gathers diagnostic files from a local install directory, the machine temp folder, service and UI
 * log folders, an update-services folder, a client log folder and, when configured, a remote
 * site-server share, then writes them into one zip. Collect and CollectToTempZip drive the flow.
 * The Collect*DiagFiles methods return source paths that BuildArchivePaths turns into flat entry
 * names under a top folder. AddRootRelativeFiles maps whole directory trees and keeps their
 * relative structure. All results go into one case-insensitive dictionary keyed by source path,
 * which SaveAsZipFile writes out, renaming duplicate entry names and, when redaction is on,
 * masking sensitive XML values.
 */
using System;
using System.Collections.Generic;
using System.IO;
using System.IO.Compression;
using System.Linq;
using System.Reflection;
using System.Text.RegularExpressions;
using Microsoft.Win32;

namespace IxnoVik
{
    /// <summary>
    /// Every member is static, so nothing is kept between calls except the static fields and
    /// constants declared here.
    /// </summary>
    public class LogCollector
    {
        /// <summary>
        /// Folder of the executing assembly; GetVELVERENLogPath returns it when neither registry
        /// key holds a non-blank LogPath.
        /// </summary>
        private static string _defaultLogPath = Path.GetDirectoryName(Assembly.GetExecutingAssembly().Location);

        // RallaTix registry locations: the machine base key and its client mirror.
        private const string VELVEREN_REGISTRY_KEY = @"SOFTWARE\RallaTix Publishing Service";
        /// <summary>
        /// ReadVelverenRegistryValue opens this key only after the base key is missing, throws, or
        /// holds a blank value.
        /// </summary>
        private const string VELVEREN_CLIENT_SUBKEY = @"SOFTWARE\RallaTix Publishing Service\Client";

        // Top-level folders inside the archive.
        internal const string ARCHIVE_FOLDER_RALLATIX = "RallaTix";
        /// <summary>
        /// Service Logs, User Logs and Backups keep their source folder trees through
        /// AddRootRelativeFiles; the other top folders get flat names from BuildArchivePaths.
        /// </summary>
        internal const string ARCHIVE_FOLDER_SERVICE_LOGS = "Service Logs";
        internal const string ARCHIVE_FOLDER_USER_LOGS = "User Logs";
        /// <summary>
        /// StartsWithArchiveFolder tests entry paths for this folder plus a backslash, so every XML
        /// archived under it is redacted, not only files whose names contain Settings.
        /// </summary>
        internal const string ARCHIVE_FOLDER_BACKUPS = "Backups";
        internal const string ARCHIVE_FOLDER_UPDATE_SERVICES = "UpdateServices";
        internal const string ARCHIVE_FOLDER_SITE_SERVER = "SiteServer";
        internal const string ARCHIVE_FOLDER_CLIENT = "Client";

        // Known RallaTix settings/localization artifacts.
        public const string LOCALIZATION_FILENAME = "NotificationLocalization.xml";
        /// <summary>
        /// IsLocalizationXML accepts files directly inside a folder with this name, compared
        /// case-insensitively, when they are the global settings file or an XML file named by a
        /// GUID.
        /// </summary>
        public const string LOCALIZATION_FOLDER = "Notification Localizations";
        public const string LOCALIZATION_GLOBAL_SETTINGS_FILENAME = "GlobalSettings.xml";
        /// <summary>
        /// CollectSelfUpdateLogFile looks for this name in the machine temp folder unless a folder
        /// is passed in.
        /// </summary>
        public const string SELF_UPDATE_LOG_FILENAME = "RallaTix-Publishing-Service_Upgrade.log";

        // Event-inbox database files
        internal const string DATABASE_FOLDER = "Database";
        /// <summary>
        /// IsEventInboxDatabaseFile matches either of these two names, case-insensitively, and only
        /// when the immediate parent folder is named Database.
        /// </summary>
        internal const string EVENT_INBOX_DATABASE_FILENAME = "EventInbox.db";
        internal const string EVENT_INBOX_LOG_FILENAME = "EventInbox-log.db";

        /// <summary>
        /// Returns the full path of each listed log that exists in the remote site-server log
        /// folder. Missing files are printed and skipped. An unreachable folder returns an empty
        /// list and prints the folder and log names to collect by hand, so this method itself
        /// throws nothing on a missing share.
        /// </summary>
        private static List<string> CollectConfigMgrDiagFiles(DiagArgs allArgs)
        {
            Console.WriteLine("Begin collecting ConfigMgr logs");

            // A fixed list of seven names; the returned paths keep this order.
            List<string> cMFiles = new List<string>
            {
                "wsyncmgr.log", "WSUSCtrl.log", "WCM.log", "ruleengine.log", "PatchDownloader.log",
                "SMS_ISVUPDATES_SYNCAGENT.log", "SMSProv.log"
            };

            List<string> matchingCmFiles = new List<string>();
            // The share path is built only from the arguments. Reachability is first tested by the
            // Directory.Exists call below.
            string cmLogDirectory = GetConfigMgrLogDirectory(allArgs);
            // Directory.Exists returns false both for an absent share and for one that cannot be
            // accessed, so both cases take the else branch.
            if (Directory.Exists(cmLogDirectory))
            {
                Console.WriteLine("Identified ConfigMgr log directory: " + cmLogDirectory);
                foreach (string cmLog in cMFiles)
                {
                    string newFilePath = Path.Combine(cmLogDirectory, cmLog);
                    if (File.Exists(newFilePath))
                    {
                        matchingCmFiles.Add(newFilePath);
                    }
                    else
                    {
                        Console.WriteLine("File " + cmLog + " does not exist or could not be accessed at " + cmLogDirectory);
                    }
                }
            }
            else
            {
                Console.WriteLine("Unable to reach ConfigMgr site server log directory, please manually collect logs [Directory: " + cmLogDirectory + "] [Logs: " + string.Join(";", cMFiles) + "]");
            }

            return matchingCmFiles;

        }

        /// <summary>
        /// Returns the client-side PatchDownloader.log path. It throws rather than returning null
        /// when the folder or file is missing, so the callers' catch blocks print the error and
        /// skip the Client section.
        /// </summary>
        private static string CollectPatchDownloaderDiagFiles()
        {
            Console.WriteLine("Begin collecting PatchDownloader");

            string ccmLogPath = GetCcmLogPath();

            if (Directory.Exists(ccmLogPath))
            {
                Console.WriteLine("Identified ConfigMgr client log directory: " + ccmLogPath);
                string newFilePath = Path.Combine(ccmLogPath, "PatchDownloader.log");
                if (File.Exists(newFilePath))
                {
                    return newFilePath;
                }
                else
                {
                    throw new FileNotFoundException("File PatchDownloader.log does not exist or could not be accessed: " + newFilePath);
                }
            }
            else
            {
                throw new DirectoryNotFoundException("Folder does not exist or could not be accessed: " + ccmLogPath);
            }
        }

        /// <summary>
        /// Returns the path of the self-update log in the system temp folder (or the given folder).
        /// Throws FileNotFoundException when no such log exists.
        /// </summary>
        internal static string CollectSelfUpdateLogFile(string systemTempFolder = null)
        {
            Console.WriteLine("Begin collecting the RallaTix self-update log.");

            // A passed folder skips the environment lookup; null falls back to the machine TEMP
            // variable or its fixed fallback.
            string tempFolder = systemTempFolder ?? GetSystemTempFolder();
            string transcriptPath = Path.Combine(tempFolder, SELF_UPDATE_LOG_FILENAME);
            if (File.Exists(transcriptPath))
            {
                return transcriptPath;
            }

            throw new FileNotFoundException("File " + SELF_UPDATE_LOG_FILENAME + " does not exist or could not be accessed: " + transcriptPath);
        }

        /// <summary>
        /// Recursively collects diagnostic files from the RallaTix installation directory. The returned
        /// paths are full source paths; their archive locations are assigned by BuildArchivePaths.
        /// </summary>
        /// <param name="redactSettings">When true, the encrypted settings .cab is excluded from collection.</param>
        private static List<string> CollectVELVERENInstallDirectoryDiagFiles(bool redactSettings)
        {
            Console.WriteLine("Begin collecting RallaTix diagnostic files.");

            var diagFiles = new List<string>();

            try
            {
                // An empty registry result makes Directory.Exists false, so an unconfigured
                // install path returns the empty list without throwing.
                string velverenInstallPath = GetInstallDirectory();

                if (!Directory.Exists(velverenInstallPath))
                {
                    Console.WriteLine($"RallaTix installation directory does not exist or is not configured: '{velverenInstallPath}'.");
                    return diagFiles;
                }

                // Backups and service logs are collected into their own categories, so their folders
                // are skipped here.
                string backupDirectory = Path.Combine(velverenInstallPath, "Backup");
                // Uses the same resolution as AddServiceLogFiles, so this scan does not also pick
                // up files that the service-log section archives from that folder.
                string serviceLogDirectory = GetServiceLogDirectory();

                // Walks the whole tree once. The first Where drops anything in the backup or
                // service-log folders. The second keeps the two history CSVs,
                // RepublishedUpdates.xml, localization XML, event-inbox database files, and
                // Settings XML written in the last 7 days, plus Settings .cab files of that age
                // unless redacting. EndsWith and Contains are case-sensitive here, and Contains
                // tests the full path, so a file in a folder whose path contains Settings also
                // qualifies.
                var diagnosticFiles = Directory.EnumerateFiles(velverenInstallPath, "*", SearchOption.AllDirectories)
                                               .Where(s => !IsUnderDirectory(s, backupDirectory) &&
                                                           !IsUnderDirectory(s, serviceLogDirectory))
                                               .Where(s => s.EndsWith("RallaTix-DownloadHistory.csv") ||
                                                   s.EndsWith("RallaTix-PublishingHistory.csv") ||
                                                   s.EndsWith("RepublishedUpdates.xml") ||
                                                   IsLocalizationXML(s) ||
                                                   IsEventInboxDatabaseFile(s) ||
                                                   (s.Contains("Settings") && s.EndsWith(".xml") && IsFileNewerThan(s, 7)) ||
                                                   (!redactSettings && s.Contains("Settings") && s.EndsWith(".cab") && IsFileNewerThan(s, 7)));

                // The File.Exists recheck drops paths whose files were deleted after enumeration.
                foreach (var file in diagnosticFiles)
                {
                    if (File.Exists(file))
                    {
                        diagFiles.Add(file);
                    }
                }

                // Only recently modified detection scripts are collected.
                string[] scriptFolders = Directory.GetDirectories(velverenInstallPath, "Detection Method Scripts*", SearchOption.TopDirectoryOnly);
                foreach (var folder in scriptFolders)
                {
                    var scriptFiles = Directory.EnumerateFiles(folder, "*.ps1", SearchOption.TopDirectoryOnly)
                                               .Where(s => IsFileNewerThan(s, 7));

                    foreach (var file in scriptFiles)
                    {
                        if (File.Exists(file))
                        {
                            diagFiles.Add(file);
                        }
                    }
                }
            }
            catch (Exception ex)
            {
                // An exception here, including one raised partway through the lazy enumeration,
                // keeps the paths already added and returns them.
                Console.WriteLine($"An error occurred while collecting RallaTix install-directory diagnostic files: {ex.GetBaseException().Message}");
            }

            return diagFiles;
        }

        /// <summary>
        /// Resolves the configured RallaTix service log directory, falling back to the configured
        /// log path when no dedicated log folder is configured (or it cannot be used).
        /// </summary>
        private static string GetServiceLogDirectory()
        {
            // Returns the registry LogPath, or the assembly folder when no key holds one.
            string configuredLogPath = GetVELVERENLogPath();
            string effectiveDirectory = PublisherUiLogPaths.GetEffectiveLogDirectory(configuredLogPath);
            // The effective directory is used only when it is non-blank and exists. Otherwise the
            // configured path is returned even if it does not exist, and AddRootRelativeFiles then
            // prints that it is missing.
            return !string.IsNullOrWhiteSpace(effectiveDirectory) && Directory.Exists(effectiveDirectory)
                ? effectiveDirectory
                : configuredLogPath;
        }

        /// <summary>
        /// Adds the service logs from the service log directory to Service Logs @ their relative paths.
        /// </summary>
        private static void AddServiceLogFiles(IDictionary<string, string> entries)
        {
            string serviceLogDirectory = GetServiceLogDirectory();
            Console.WriteLine("Collecting service logs from: " + serviceLogDirectory);
            // Only files ending in .log or .lo_ are kept, and each keeps its folder path relative
            // to the service log directory.
            AddRootRelativeFiles(entries, ARCHIVE_FOLDER_SERVICE_LOGS, serviceLogDirectory, IsVelverenLogFile);
        }

        /// <summary>
        /// Adds the non-elevated UI logs at each collection root to User Logs @ their relative paths.
        /// Roots other than the ProgramData root are placed under a per-user folder.
        /// </summary>
        private static void AddUserLogFiles(IDictionary<string, string> entries)
        {
            // Trailing separators are trimmed on both sides of the comparison, so C:\X\ and C:\X
            // count as the same root.
            string programDataRoot = PublisherUiLogPaths.ProgramDataUiLogRoot?.TrimEnd(Path.DirectorySeparatorChar, Path.AltDirectorySeparatorChar);
            foreach (string uiLogRoot in PublisherUiLogPaths.GetCollectionRoots())
            {
                bool isProgramDataRoot = string.Equals(
                    uiLogRoot?.TrimEnd(Path.DirectorySeparatorChar, Path.AltDirectorySeparatorChar),
                    programDataRoot,
                    StringComparison.OrdinalIgnoreCase);

                // Files from the ProgramData root go straight under User Logs. Files from any
                // other root are nested one level deeper, in the folder name returned by
                // GetSafeUserFolderName.
                string subPrefix = isProgramDataRoot
                    ? null
                    : PublisherUiLogPaths.GetSafeUserFolderName();

                Console.WriteLine("Collecting non-elevated UI logs from: " + uiLogRoot);
                // Entries are stored in the shared dictionary by source path, so a file reached
                // from two roots keeps the entry path from the later root.
                AddRootRelativeFiles(entries, ARCHIVE_FOLDER_USER_LOGS, uiLogRoot, IsVelverenLogFile, subPrefix);
            }
        }

        /// <summary>
        /// Adds the files from the install directory's backup folder to Backups @ their relative paths.
        /// When redacting, settings .cab files are left out.
        /// </summary>
        private static void AddBackupFiles(IDictionary<string, string> entries, bool redactSettings)
        {
            // Only a blank install path stops here. A path that is set but missing is reported by
            // AddRootRelativeFiles.
            string velverenInstallPath = GetInstallDirectory();
            if (string.IsNullOrWhiteSpace(velverenInstallPath))
            {
                Console.WriteLine("RallaTix installation directory is not configured; skipping settings backups.");
                return;
            }

            string backupDirectory = Path.Combine(velverenInstallPath, "Backup");
            Console.WriteLine("Collecting settings backups from: " + backupDirectory);
            // A null filter archives every file under Backup. With redaction, only settings .cab
            // files are dropped; XML backups are still archived and are masked in AddFileToArchive
            // because their entry paths start with Backups\.
            AddRootRelativeFiles(entries, ARCHIVE_FOLDER_BACKUPS, backupDirectory, redactSettings ? (Func<string, bool>)ShouldIncludeDiagnosticFileWhenRedactingSettings : null);
        }

        /// <summary>
        /// Redaction mode filter: returns false (so the file is NOT archived) if it is a settings .cab,
        /// which is encrypted and cannot be redacted. All other files pass.
        /// </summary>
        internal static bool ShouldIncludeDiagnosticFileWhenRedactingSettings(string path)
        {
            return !IsSettingsCab(path);
        }

        /// <summary>
        /// The match is case-insensitive and only on the .log and .lo_ endings, so names such as
        /// a.log.old or a.log.1 are not included.
        /// </summary>
        private static bool IsVelverenLogFile(string path)
        {
            return path.EndsWith(".log", StringComparison.OrdinalIgnoreCase) ||
                   path.EndsWith(".lo_", StringComparison.OrdinalIgnoreCase);
        }

        /// <summary>
        /// Collects SoftwareDistribution.log and SoftwareDistribution.log.old from anywhere under
        /// the update-services folder, using a case-sensitive EndsWith. A missing folder, including
        /// the empty string GetUSDirectory returns when its registry key is absent, throws
        /// FileNotFoundException so callers skip this section.
        /// </summary>
        private static List<string> CollectUSDiagFiles()
        {
            Console.WriteLine("Begin collecting Update Services diagnostic files.");

            var diagFiles = new List<string>();

            string usInstallPath = GetUSDirectory();
            if (Directory.Exists(usInstallPath))
            {
                var diagnosticFiles = Directory.EnumerateFiles(usInstallPath, "*", SearchOption.AllDirectories)
                                               .Where(s =>
                                                                  s.EndsWith("SoftwareDistribution.log") ||
                                                                  s.EndsWith("SoftwareDistribution.log.old"));

                foreach (var file in diagnosticFiles)
                {
                    if (File.Exists(file))
                    {
                        diagFiles.Add(file);
                    }
                }
            }
            else
            {
                Console.WriteLine("Update Services installation directory does not exist.");
                throw new FileNotFoundException("Unable to find Update Services Installation directory", usInstallPath);
            }

            return diagFiles;
        }

        /// <summary>
        /// Reads LogDirectory from the client logging registry key. A missing key, a blank value or
        /// any exception falls through to the ccm\logs folder under the Windows directory.
        /// </summary>
        private static string GetCcmLogPath()
        {
            try
            {
                using (var hklm = Registry.LocalMachine)
                {
                    using (var ccmKey = hklm.OpenSubKey(@"SOFTWARE\Microsoft\CCM\Logging\@Global"))
                    {
                        if (ccmKey != null)
                        {
                            // The empty-string default keeps ToString from being called on null
                            // when the value is absent.
                            string value = ccmKey.GetValue("LogDirectory", string.Empty).ToString();

                            if (!String.IsNullOrWhiteSpace(value))
                            {
                                return value;
                            }
                        }
                    }
                }
            }
            catch
            {
                // Ignore error, default to manual creation below
            }

            return Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.Windows), "ccm", "logs");
        }

        /// <summary>
        /// Builds a UNC path from the arguments: server SRV01 with site code ABC gives
        /// \\SRV01\SMS_ABC\Logs. Collect calls this only when both values are non-empty.
        /// </summary>
        private static string GetConfigMgrLogDirectory(DiagArgs allArgs)
        {
            return @"\\" + allArgs.SiteServer + "\\SMS_" + allArgs.SiteCode + @"\Logs";
        }

        /// <summary>
        /// Gets the installation directory from the RallaTix registry keys
        /// </summary>
        /// <returns>Installation location, or an empty string</returns>
        private static string GetInstallDirectory()
        {
            return ReadVelverenRegistryValue("Path", string.Empty);
        }

        /// <summary>
        /// Returns a fixed folder path only when the update-services registry key exists, and the
        /// empty string otherwise. A registry exception is printed and also yields the empty
        /// string.
        /// </summary>
        private static string GetUSDirectory()
        {
            string usInstallPath = string.Empty;
            try
            {
                using (var hklm = Registry.LocalMachine)
                {
                    using (var usKey = hklm.OpenSubKey(@"SOFTWARE\Microsoft" + @"\" + @"Update Services"))
                    {
                        if (usKey != null)
                        {
                            // For now, we'll hard code this.
                            usInstallPath = "C:\\Program Files\\Update Services\\";
                        }
                    }
                }
            }
            catch (Exception e)
            {
                Console.WriteLine("An error occurred while getting the Update Services installation directory: " + e.Message);
            }
            return usInstallPath;
        }

        /// <summary>
        /// Resolves LogPath through both registry keys, defaults to the assembly folder, and prints
        /// the result.
        /// </summary>
        private static string GetVELVERENLogPath()
        {
            string result = ReadVelverenRegistryValue("LogPath", _defaultLogPath);
            Console.WriteLine("Identified VELVEREN log path: " + result);
            return result;
        }

        /// <summary>
        /// Reads a RallaTix setting from the machine base key, falling back to the client mirror
        /// and then to the given default.
        /// </summary>
        private static string ReadVelverenRegistryValue(string valueName, string defaultValue)
        {
            try
            {
                using (var hklm = Registry.LocalMachine)
                {
                    using (var baseKey = hklm.OpenSubKey(VELVEREN_REGISTRY_KEY))
                    {
                        if (baseKey != null)
                        {
                            object value = baseKey.GetValue(valueName, null);
                            // A whitespace-only value counts as absent, so the lookup moves on to
                            // the client mirror.
                            if (value != null && !String.IsNullOrWhiteSpace(value.ToString()))
                            {
                                return value.ToString();
                            }
                        }
                    }
                }
            }
            catch (Exception ex)
            {
                // An exception on the base key is printed but does not stop the attempt on the
                // client mirror.
                Console.WriteLine($"Unable to read '{valueName}' from the RallaTix base registry key: {ex.Message}. Trying the client mirror.");
            }

            try
            {
                using (var hklm = Registry.LocalMachine)
                {
                    using (var clientKey = hklm.OpenSubKey(VELVEREN_CLIENT_SUBKEY))
                    {
                        if (clientKey != null)
                        {
                            object value = clientKey.GetValue(valueName, null);
                            if (value != null && !String.IsNullOrWhiteSpace(value.ToString()))
                            {
                                return value.ToString();
                            }
                        }
                    }
                }
            }
            catch (Exception ex)
            {
                Console.WriteLine($"Unable to read '{valueName}' from the RallaTix client registry mirror: {ex.Message}.");
            }

            // Reached when both keys are missing, throw, or hold null or blank values.
            return defaultValue;
        }

        /// <summary>
        /// Resolves the system temp folder from the machine TEMP environment variable, with a hard fallback.
        /// </summary>
        private static string GetSystemTempFolder()
        {
            // Used when the machine TEMP variable is unset, names a folder that does not exist, or
            // cannot be read. Directory.Exists(null) returns false, so an unset variable takes
            // this path without an exception.
            string fallback = @"C:\Windows\Temp";
            try
            {
                string machineTemp = Environment.GetEnvironmentVariable("Temp", EnvironmentVariableTarget.Machine);
                return Directory.Exists(machineTemp) ? machineTemp : fallback;
            }
            catch (Exception ex)
            {
                Console.WriteLine($"Unable to resolve the system temp folder, defaulting to {fallback}: {ex.Message}");
                return fallback;
            }
        }

        /// <summary>
        /// Compares against the local current time minus the given days. With 7, a file written 6
        /// days ago passes and one written 8 days ago fails. Directory.GetLastWriteTime also
        /// accepts file paths, and for a missing path it returns a very old default time, so the
        /// check fails.
        /// </summary>
        private static bool IsFileNewerThan(string filePath, int days)
        {
            return (Directory.GetLastWriteTime(filePath) > DateTime.Now.AddDays(-days));
        }

        /// <summary>
        /// True only for existing files. A file matches if it ends with the main localization file
        /// name anywhere in the tree, or if it sits directly in the localization folder and is the
        /// global settings file or an .xml file whose base name parses as a GUID. For example,
        /// Notification Localizations\&lt;guid&gt;.xml matches and Notification
        /// Localizations\notes.xml does not. The EndsWith checks are case-sensitive.
        /// </summary>
        private static bool IsLocalizationXML(string filePath)
        {
            bool isLocalizationFile = false;

            if (File.Exists(filePath))
            {
                isLocalizationFile =
                    filePath.EndsWith(
                        LOCALIZATION_FILENAME) ||
                    (
                        Directory.GetParent(filePath).Name.Equals(
                            LOCALIZATION_FOLDER, StringComparison.InvariantCultureIgnoreCase)
                        &&
                        (
                            filePath.EndsWith(LOCALIZATION_GLOBAL_SETTINGS_FILENAME)
                            ||
                            (
                                Path.GetExtension(filePath).ToLowerInvariant() == ".xml" &&
                                Guid.TryParse(Path.GetFileNameWithoutExtension(filePath), out Guid callbackOrchestrationId)
                            )
                        )
                    );
            }

            return isLocalizationFile;
        }

        /// <summary>
        /// True for the event-inbox database file or its journal file inside a Database folder.
        /// </summary>
        internal static bool IsEventInboxDatabaseFile(string filePath)
        {
            if (string.IsNullOrWhiteSpace(filePath))
            {
                return false;
            }

            string fileName = Path.GetFileName(filePath);
            if (!fileName.Equals(EVENT_INBOX_DATABASE_FILENAME, StringComparison.OrdinalIgnoreCase) &&
                !fileName.Equals(EVENT_INBOX_LOG_FILENAME, StringComparison.OrdinalIgnoreCase))
            {
                return false;
            }

            DirectoryInfo parent = Directory.GetParent(filePath);
            // Only the immediate parent is checked, so Database\Sub\EventInbox.db does not match.
            return parent != null && parent.Name.Equals(DATABASE_FOLDER, StringComparison.OrdinalIgnoreCase);
        }

        /// <summary>
        /// Deletes any existing file at filePath, then writes each dictionary pair (source path →
        /// entry path) into a new zip. If the delete fails, the error is printed and rethrown, so
        /// no archive is written. If one entry fails, its error is printed and the rest are still
        /// added. Pairs with a blank source or entry path, or whose source no longer exists, are
        /// skipped without a message.
        /// </summary>
        internal static void SaveAsZipFile(string filePath, IDictionary<string, string> archiveEntries, bool redactSettings = false)
        {
            if (File.Exists(filePath))
            {
                try
                {
                    File.Delete(filePath);
                }
                catch (Exception ex)
                {
                    Console.WriteLine(string.Format("Zip file was not deleted successfully: [ErrorType: {0}] [ErrorMessage: {1}]", ex.GetBaseException().GetType(), ex.GetBaseException().Message));
                    throw;
                }
            }

            // ZipArchiveMode.Create writes entries in sequence, and the archive is finished when
            // the using block disposes it.
            using (var zipArchive = ZipFile.Open(filePath, ZipArchiveMode.Create))
            {
                // Tracks the entry paths already written, case-insensitively, so that two sources
                // mapped to the same entry path, for example by different sections, get distinct
                // names instead of duplicate zip entries.
                var usedPaths = new HashSet<string>(StringComparer.OrdinalIgnoreCase);
                foreach (var archiveEntry in archiveEntries)
                {
                    string filePathToAdd = archiveEntry.Key;
                    string archivePath = archiveEntry.Value;

                    try
                    {
                        if (string.IsNullOrWhiteSpace(filePathToAdd) ||
                            string.IsNullOrWhiteSpace(archivePath) ||
                            !File.Exists(filePathToAdd))
                        {
                            continue;
                        }

                        // The name is claimed before AddFileToArchive runs, so it stays reserved
                        // even if that call throws, and a later duplicate is numbered.
                        archivePath = GetUniqueArchivePath(usedPaths, archivePath);

                        AddFileToArchive(zipArchive, filePathToAdd, archivePath, redactSettings);
                        Console.WriteLine(filePathToAdd + " added to archive under " + archivePath);
                    }
                    catch (Exception ex)
                    {
                        Console.WriteLine(string.Format("Failed to add [File: {0}] to archive: [ErrorType: {1}] [ErrorMessage: {2}]", filePathToAdd, ex.GetBaseException().GetType(), ex.GetBaseException().Message));
                    }
                }
            }

        }

        /// <summary>
        /// Creates the entry with the source file's last write time. It then either streams the raw
        /// bytes, or, for settings XML under redaction, reads the whole file as text, masks it with
        /// RedactSettingsXml and writes the result.
        /// </summary>
        private static void AddFileToArchive(ZipArchive archive, string sourceFilePath, string archivePath, bool redactSettings)
        {
            var zipFileEntry = archive.CreateEntry(archivePath);
            zipFileEntry.LastWriteTime = File.GetLastWriteTime(sourceFilePath);

            using (var zipFileStream = zipFileEntry.Open())
            {
                if (ShouldRedactSettingsXml(sourceFilePath, archivePath, redactSettings))
                {
                    string redactedXml;
                    // Uses the same sharing flags as the raw copy below, so settings files that
                    // another process holds open can still be read.
                    using (var sourceFileStream = new FileStream(sourceFilePath, FileMode.Open, FileAccess.Read, FileShare.Read | FileShare.Write | FileShare.Delete))
                    using (var reader = new StreamReader(sourceFileStream))
                    {
                        redactedXml = RedactSettingsXml(reader.ReadToEnd());
                    }

                    // The StreamWriter writes UTF-8 by default, whatever encoding the StreamReader
                    // detected in the source.
                    using (var writer = new StreamWriter(zipFileStream))
                    {
                        writer.Write(redactedXml);
                    }
                }
                else
                {
                    // Share read, write and delete so a file another process keeps open for writing can still be read.
                    using (var sourceFileStream = new FileStream(sourceFilePath, FileMode.Open, FileAccess.Read, FileShare.Read | FileShare.Write | FileShare.Delete))
                    {
                        sourceFileStream.CopyTo(zipFileStream);
                    }
                }
            }
        }

        /// <summary>
        /// These fragments are matched case-insensitively as substrings of attribute and element
        /// names, so any name that contains one is masked, for example BaseUri, AccessToken or
        /// WebhookUrl.
        /// </summary>
        private static readonly string[] SensitiveXmlNameFragments =
        {
            "password",
            "secret",
            "apikey",
            "api_key",
            "token",
            "credential",
            "connectionstring",
            "webhook",
            "uri",
            "siteid",
            "cloudapikey"
        };

        /// <summary>
        /// Redacts sensitive values from XML settings while leaving the structure intact. Handles XML
        /// attributes and elements whose name contains a sensitive fragment, e.g.
        /// &lt;ClientSecret&gt;value&lt;/ClientSecret&gt;.
        /// </summary>
        internal static string RedactSettingsXml(string xml)
        {
            // Null, empty and whitespace-only input is returned unchanged.
            if (string.IsNullOrWhiteSpace(xml))
            {
                return xml;
            }

            string redactedXml = xml;

            // Both passes for each fragment run on the output of the earlier fragments, so a value
            // already replaced by [REDACTED] is simply replaced again.
            foreach (string fragment in SensitiveXmlNameFragments)
            {
                // Escaping keeps each fragment literal inside both patterns. The attribute pattern
                // needs leading whitespace, a name containing the fragment, then a quoted value,
                // and keeps the name and the quotes: ApiKey="abc" becomes ApiKey="[REDACTED]". The
                // element pattern captures an opening tag whose name contains the fragment,
                // matches lazily up to the first closing tag with that same name, and replaces
                // only the text between them.
                string escapedFragment = Regex.Escape(fragment);

                // Sensitive XML attribute, e.g. ApiKey="plain-secret".
                redactedXml = Regex.Replace(
                    redactedXml,
                    "(\\s+[^\\s=<>'\"]*" + escapedFragment + "[^\\s=<>'\"]*\\s*=\\s*)(['\"])(.*?)\\2",
                    "$1$2[REDACTED]$2",
                    RegexOptions.IgnoreCase | RegexOptions.Singleline);

                // Sensitive element, e.g. <ClientSecret>plain-secret</ClientSecret>.
                redactedXml = Regex.Replace(
                    redactedXml,
                    "(<(?<name>(?:[A-Za-z_][\\w:.-]*)?" + escapedFragment + "[\\w:.-]*)\\b[^>]*>)(.*?)(</\\k<name>>)",
                    "$1[REDACTED]$3",
                    RegexOptions.IgnoreCase | RegexOptions.Singleline);
            }

            return redactedXml;
        }

        /// <summary>
        /// Requires redaction to be on and a .xml source. It also requires either Settings anywhere
        /// in the file name, case-insensitively, or an entry path under Backups\. For example,
        /// Backups\x\Config.xml is masked, but a flat Config.xml entry in another top folder is
        /// not.
        /// </summary>
        private static bool ShouldRedactSettingsXml(string sourceFilePath, string archivePath, bool redactSettings)
        {
            return redactSettings &&
                   Path.GetExtension(sourceFilePath).Equals(".xml", StringComparison.OrdinalIgnoreCase) &&
                   (Path.GetFileName(sourceFilePath).IndexOf("Settings", StringComparison.OrdinalIgnoreCase) >= 0 ||
                    StartsWithArchiveFolder(archivePath, ARCHIVE_FOLDER_BACKUPS));
        }

        /// <summary>
        /// Looks only at the file name and extension, both case-insensitively, unlike the
        /// case-sensitive full-path test in the install-directory scan.
        /// </summary>
        private static bool IsSettingsCab(string path)
        {
            return Path.GetExtension(path).Equals(".cab", StringComparison.OrdinalIgnoreCase) &&
                   Path.GetFileName(path).IndexOf("Settings", StringComparison.OrdinalIgnoreCase) >= 0;
        }

        /// <summary>
        /// Requires the folder name followed by a backslash, which matches how entry paths are
        /// joined. So the bare word Backups, or BackupsOld\x, does not count.
        /// </summary>
        private static bool StartsWithArchiveFolder(string archivePath, string folder)
        {
            return !string.IsNullOrEmpty(archivePath) &&
                   archivePath.StartsWith(folder + "\\", StringComparison.OrdinalIgnoreCase);
        }

        /// <summary>
        /// Assigns an archive entry path to every collected file (source path -> entry path inside the
        /// log source folder). Files whose entry names collide are archived under the part of their
        /// source folder path that differs. Null or blank file entries are skipped.
        /// </summary>
        internal static Dictionary<string, string> BuildArchivePaths(string logSourceFolder, IEnumerable<string> diagFiles)
        {
            var archivePaths = new Dictionary<string, string>(StringComparer.OrdinalIgnoreCase);

            if (diagFiles == null)
            {
                return archivePaths;
            }

            // Blank entries, and paths that differ only in case, are removed before grouping, so a
            // file listed twice cannot collide with itself.
            List<string> files = diagFiles.Where(f => !string.IsNullOrWhiteSpace(f)).Distinct(StringComparer.OrdinalIgnoreCase).ToList();

            // Files are grouped case-insensitively by their preferred entry name: the file name,
            // or folder\name.txt for scripts.
            foreach (var nameGroup in files.GroupBy(GetPreferredEntryName, StringComparer.OrdinalIgnoreCase))
            {
                var groupFiles = nameGroup.ToList();
                // A name that no other file in this call uses goes directly under logSourceFolder.
                if (groupFiles.Count == 1)
                {
                    archivePaths[groupFiles[0]] = CombineArchivePath(logSourceFolder, nameGroup.Key);
                }
                else
                {
                    // Name collision: qualify each file with its folder path relative to the folders all files in the group share.
                    string commonPrefix = GetCommonDirectoryPrefix(groupFiles);
                    // Example: C:\A\x\a.log and C:\A\y\a.log share the prefix C:\A, so their
                    // qualifiers are x and y, and their entries become Top\x\a.log and
                    // Top\y\a.log.
                    foreach (var file in groupFiles)
                    {
                        string qualifier = GetDirectoryQualifier(file, commonPrefix);
                        // For scripts, Path.GetFileName drops the folder prefix added by
                        // GetPreferredEntryName, and the directory qualifier takes its place. An
                        // empty qualifier, meaning the file's folder is the common prefix itself,
                        // leaves just the file name.
                        string entryPath = string.IsNullOrEmpty(qualifier)
                            ? Path.GetFileName(GetPreferredEntryName(file))
                            : qualifier + "\\" + Path.GetFileName(GetPreferredEntryName(file));
                        archivePaths[file] = CombineArchivePath(logSourceFolder, entryPath);
                        Console.WriteLine(file + " shares a file name with another collected file and will be archived under its source folder as " + archivePaths[file]);
                    }
                }
            }

            return archivePaths;
        }

        /// <summary>
        /// The entry name preferred for a source file. Scripts are archived with a ".txt" extension and
        /// prefixed with the name of their containing folder.
        /// </summary>
        private static string GetPreferredEntryName(string diagFile)
        {
            string sourceExtension = Path.GetExtension(diagFile);

            if (sourceExtension.Equals(".ps1", StringComparison.InvariantCultureIgnoreCase))
            {
                // Example: ...\Detection Method Scripts\check.ps1 becomes Detection Method
                // Scripts\check.txt, which keeps same-named scripts from different script folders
                // apart.
                string scriptFileName = Path.GetFileName(diagFile).Replace(sourceExtension, ".txt");
                string folderName = Path.GetDirectoryName(diagFile);
                folderName = string.IsNullOrEmpty(folderName) ? null : new DirectoryInfo(folderName).Name;
                return string.IsNullOrEmpty(folderName)
                    ? scriptFileName
                    : folderName + "\\" + scriptFileName;
            }

            return Path.GetFileName(diagFile);
        }

        /// <summary>
        /// Returns the deepest directory path shared by every file's containing folder. An empty string
        /// means the files share no folder.
        /// </summary>
        private static string GetCommonDirectoryPrefix(IEnumerable<string> filePaths)
        {
            string[] commonSegments = null;
            foreach (string filePath in filePaths)
            {
                string directory = Path.GetDirectoryName(filePath) ?? string.Empty;
                string[] segments = SplitDirectorySegments(directory);

                // The first file sets the prefix, and each later file cuts it down to the leading
                // segments both share, compared case-insensitively.
                if (commonSegments == null)
                {
                    commonSegments = segments;
                    continue;
                }

                int index = 0;
                while (index < commonSegments.Length && index < segments.Length &&
                       string.Equals(commonSegments[index], segments[index], StringComparison.OrdinalIgnoreCase))
                {
                    index++;
                }
                commonSegments = commonSegments.Take(index).ToArray();

                if (commonSegments.Length == 0)
                {
                    // The prefix can only shrink, so once it is empty the remaining files cannot
                    // change the result.
                    break;
                }
            }

            // Segments are joined again with backslashes, so a drive comes back as C: with no
            // trailing separator. GetDirectoryQualifier only counts this string's segments, so
            // that form does not affect the result.
            return commonSegments == null || commonSegments.Length == 0
                ? string.Empty
                : string.Join("\\", commonSegments);
        }

        /// <summary>
        /// The directory path segments of a file's containing folder below the shared common prefix,
        /// sanitized for use as archive folder names.
        /// </summary>
        private static string GetDirectoryQualifier(string filePath, string commonPrefix)
        {
            string directory = Path.GetDirectoryName(filePath) ?? string.Empty;
            string[] segments = SplitDirectorySegments(directory);
            string[] commonSegments = SplitDirectorySegments(commonPrefix);

            // Skips as many leading segments as the prefix has; this works because the prefix was
            // built from these same split segments. Invalid characters are then stripped, and
            // segments left empty are dropped.
            IEnumerable<string> qualifier = segments
                .Skip(commonSegments.Length)
                .Select(SanitizePathSegment)
                .Where(segment => !string.IsNullOrEmpty(segment));

            return string.Join("\\", qualifier.ToArray());
        }

        /// <summary>
        /// RemoveEmptyEntries drops leading, doubled and trailing separators, so \\srv\share splits
        /// into srv and share.
        /// </summary>
        private static string[] SplitDirectorySegments(string directory)
        {
            if (string.IsNullOrEmpty(directory))
            {
                return new string[0];
            }

            return directory.Split(new[] { Path.DirectorySeparatorChar, Path.AltDirectorySeparatorChar }, StringSplitOptions.RemoveEmptyEntries);
        }

        /// <summary>
        /// Removes every character that is invalid in a file name, which includes both path
        /// separators, and trims surrounding whitespace, so the result can be empty.
        /// </summary>
        private static string SanitizePathSegment(string segment)
        {
            char[] invalidChars = Path.GetInvalidFileNameChars();
            string sanitized = new string(segment.Where(c => Array.IndexOf(invalidChars, c) < 0).ToArray());
            return sanitized.Trim();
        }

        /// <summary>
        /// An empty folder name returns the bare entry name; otherwise the two parts are joined
        /// with a backslash.
        /// </summary>
        private static string CombineArchivePath(string logSourceFolder, string entryName)
        {
            return string.IsNullOrEmpty(logSourceFolder)
                ? entryName
                : logSourceFolder + "\\" + entryName;
        }

        /// <summary>
        /// Adds every file under root (recursively) that passes filter into entries, mapped to its path
        /// relative to root under topFolder. subPrefix (optional) inserts an extra directory level after
        /// topFolder, used for user log folders.
        /// </summary>
        private static void AddRootRelativeFiles(IDictionary<string, string> entries, string topFolder, string root, Func<string, bool> filter, string subPrefix = null)
        {
            try
            {
                if (string.IsNullOrWhiteSpace(root))
                {
                    return;
                }

                if (!Directory.Exists(root))
                {
                    Console.WriteLine($"{topFolder} source directory does not exist: '{root}'.");
                    return;
                }

                // The root's segments come from its full path, and BuildRootRelativeEntryName also
                // splits full file paths, so skipping the root's segment count lines up with each
                // file's own segments.
                string normalizedRoot = Path.GetFullPath(root);
                string[] rootSegments = SplitDirectorySegments(normalizedRoot);

                // Enumeration is lazy. An access error raised partway through escapes the inner
                // try and is caught by the outer handler, which keeps the entries already mapped.
                foreach (var file in Directory.EnumerateFiles(normalizedRoot, "*", SearchOption.AllDirectories))
                {
                    try
                    {
                        if (filter != null && !filter(file))
                        {
                            continue;
                        }

                        string archivePath = BuildRootRelativeEntryName(topFolder, rootSegments, file, subPrefix);
                        if (!string.IsNullOrEmpty(archivePath) && File.Exists(file))
                        {
                            // The indexer assignment means a source already added by an earlier
                            // section takes this entry path instead.
                            entries[file] = archivePath;
                        }
                    }
                    catch (Exception ex)
                    {
                        Console.WriteLine($"Failed to map [File: {file}] into the archive: {ex.GetBaseException().Message}");
                    }
                }
            }
            catch (Exception ex)
            {
                Console.WriteLine($"An error occurred while collecting {topFolder} from '{root}': {ex.GetBaseException().Message}");
            }
        }

        /// <summary>
        /// Builds the archive entry name for a file under a root directory: topFolder, the optional
        /// subPrefix, then every folder between the root and the file, then the file name. Folder
        /// segments are sanitized for use as archive folder names.
        /// </summary>
        private static string BuildRootRelativeEntryName(string topFolder, string[] rootSegments, string filePath, string subPrefix)
        {
            string filePathDirectory = Path.GetDirectoryName(Path.GetFullPath(filePath)) ?? string.Empty;
            string[] fileSegments = SplitDirectorySegments(filePathDirectory);

            IEnumerable<string> relativeSegments = fileSegments
                .Skip(rootSegments?.Length ?? 0)
                .Select(SanitizePathSegment)
                .Where(segment => !string.IsNullOrEmpty(segment));

            var entryParts = new List<string>();

            if (!string.IsNullOrEmpty(topFolder))
            {
                entryParts.Add(topFolder);
            }

            if (!string.IsNullOrWhiteSpace(subPrefix))
            {
                entryParts.Add(SanitizePathSegment(subPrefix));
            }

            entryParts.AddRange(relativeSegments);
            entryParts.Add(Path.GetFileName(filePath));

            // Blank parts are filtered again, so an empty top folder or file name leaves no
            // doubled or leading separator.
            return string.Join("\\", entryParts.Where(p => !string.IsNullOrEmpty(p)));
        }

        /// <summary>
        /// Maps a file's path relative to root to its archive path with the given top folder, without
        /// requiring the file to exist on disk.
        /// </summary>
        internal static string GetRootRelativeArchivePath(string topFolder, string root, string filePath, string subPrefix = null)
        {
            // A null root is turned into an empty string, which Path.GetFullPath rejects with an
            // ArgumentException that reaches the caller.
            string[] rootSegments = SplitDirectorySegments(Path.GetFullPath(root ?? string.Empty));
            return BuildRootRelativeEntryName(topFolder, rootSegments, filePath, subPrefix);
        }

        /// <summary>
        /// True when path is the directory itself or located beneath it (segment comparison on
        /// full paths, case-insensitive).
        /// </summary>
        private static bool IsUnderDirectory(string path, string directory)
        {
            if (string.IsNullOrWhiteSpace(path) || string.IsNullOrWhiteSpace(directory))
            {
                return false;
            }

            string[] pathSegments = SplitDirectorySegments(Path.GetFullPath(path));
            string[] directorySegments = SplitDirectorySegments(Path.GetFullPath(directory));

            // A directory that splits into no segments cannot contain anything, and a path with
            // fewer segments than the directory cannot be beneath it.
            if (directorySegments.Length == 0 || pathSegments.Length < directorySegments.Length)
            {
                return false;
            }

            // Whole segments are compared, so C:\Inst\Backup2\x is not under C:\Inst\Backup,
            // although a plain string-prefix test would say it is.
            for (int i = 0; i < directorySegments.Length; i++)
            {
                if (!string.Equals(pathSegments[i], directorySegments[i], StringComparison.OrdinalIgnoreCase))
                {
                    return false;
                }
            }

            return true;
        }

        /// <summary>
        /// Name collisions are resolved only among the files passed in one call. An entry path that
        /// also appears in another section is renamed later by GetUniqueArchivePath when the zip is
        /// written.
        /// </summary>
        private static void MergeFlatArchivePaths(IDictionary<string, string> entries, string topFolder, IEnumerable<string> files)
        {
            foreach (var entry in BuildArchivePaths(topFolder, files))
            {
                entries[entry.Key] = entry.Value;
            }
        }

        /// <summary>
        /// Numbering starts at 2 and counts up until an unused name is found: a second Top\a.log
        /// becomes Top\a (2).log and a third becomes Top\a (3).log. Path.Combine keeps the
        /// directory part joined with a backslash.
        /// </summary>
        private static string GetUniqueArchivePath(HashSet<string> usedPaths, string archivePath)
        {
            if (usedPaths.Add(archivePath))
            {
                return archivePath;
            }

            string directory = Path.GetDirectoryName(archivePath);
            string fileName = Path.GetFileNameWithoutExtension(archivePath);
            string extension = Path.GetExtension(archivePath);
            int suffix = 2;
            string candidatePath;

            do
            {
                candidatePath = Path.Combine(directory ?? string.Empty, string.Format("{0} ({1}){2}", fileName, suffix, extension));
                suffix++;
            }
            while (!usedPaths.Add(candidatePath));

            Console.WriteLine("Archive entry " + archivePath + " was already used; the duplicate was written as " + candidatePath);
            return candidatePath;
        }


        /// <summary>
        /// Collects diagnostic files and writes "[Directory]/[CompanyName]-VELVERENPublisherDiagFiles-[Date]-[Time].zip"
        /// containing every available log from all sections into one archive. Sections are independent and
        /// best-effort: a section that fails is skipped and the remaining sections still run. The archive is
        /// written even if some sections fail.
        /// </summary>
        /// <returns>Full path to the archive file created</returns>
        public static string Collect(string[] args)
        {
            // Reads the redact flag, site server, site code, company name and archive folder from
            // the parsed arguments.
            DiagArgs allDiagArgs = new DiagArgs(args);

            // One dictionary serves every section. It is keyed case-insensitively by source path,
            // so a source added by two sections keeps the entry path from the later one.
            var archiveEntries = new Dictionary<string, string>(StringComparer.OrdinalIgnoreCase);
            var velverenDiagFiles = new List<string>();

            try
            {
                // The install-directory files and the self-update log are merged in one call, so
                // any name collision between them is qualified within a single group.
                velverenDiagFiles.AddRange(CollectVELVERENInstallDirectoryDiagFiles(allDiagArgs.RedactSettings));
            }
            catch (Exception ex)
            {
                Console.WriteLine($"An error occurred while collecting logs from the RallaTix directory: {ex.GetBaseException().Message}");
            }

            try
            {
                velverenDiagFiles.Add(CollectSelfUpdateLogFile());
            }
            catch (Exception ex)
            {
                Console.WriteLine($"An error occurred while collecting the RallaTix self-update log: {ex.GetBaseException().Message}");
            }

            // This flat merge happens before the tree-based sections, which write into the same
            // dictionary.
            MergeFlatArchivePaths(archiveEntries, ARCHIVE_FOLDER_RALLATIX, velverenDiagFiles);

            // Service logs
            AddServiceLogFiles(archiveEntries);
            // User logs
            AddUserLogFiles(archiveEntries);
            // Backups
            AddBackupFiles(archiveEntries, allDiagArgs.RedactSettings);

            try
            {
                MergeFlatArchivePaths(archiveEntries, ARCHIVE_FOLDER_UPDATE_SERVICES, CollectUSDiagFiles());
            }
            catch (Exception ex)
            {
                Console.WriteLine($"An error occurred while collecting logs from the Update Services directory: {ex.GetBaseException().Message}");
            }

            // Optional remote sources
            if (!string.IsNullOrEmpty(allDiagArgs.SiteServer) && !string.IsNullOrEmpty(allDiagArgs.SiteCode))
            {
                try
                {
                    // Runs only when both the site server and the site code are set. Each flat
                    // section is merged separately, so collisions are qualified within each top
                    // folder.
                    MergeFlatArchivePaths(archiveEntries, ARCHIVE_FOLDER_SITE_SERVER, CollectConfigMgrDiagFiles(allDiagArgs));
                }
                catch (Exception ex)
                {
                    Console.WriteLine($"An error occurred while collecting logs from the ConfigMgr site server: {ex.GetBaseException().Message}");
                }
            }

            try
            {
                // The client log is wrapped in a one-item list. A missing folder or file throws
                // before the list is built, which skips the section.
                MergeFlatArchivePaths(archiveEntries, ARCHIVE_FOLDER_CLIENT, new List<string> { CollectPatchDownloaderDiagFiles() });
            }
            catch (Exception ex)
            {
                Console.WriteLine($"An error occurred while collecting logs from the ConfigMgr client logs directory: {ex.GetBaseException().Message}");
            }

            // Still write the archive even if the other directories error'ed out
            string fileName = (String.IsNullOrWhiteSpace(allDiagArgs.CompanyName) ? null : allDiagArgs.CompanyName + "-") +
                              "VELVERENPublisherDiagFiles-" + DateTime.Now.ToShortDateString().Replace("/", "-") + "-" +
                              DateTime.Now.ToShortTimeString().Replace(":", "-") + ".zip";
            // The name is an optional company prefix with a dash, a fixed stem, then the local
            // short date and short time with / and : replaced by -. A blank company name drops the
            // prefix and its dash. Two runs in the same minute give the same name, and
            // SaveAsZipFile deletes the earlier file first.
            string fullZipFilePath = Path.Combine(allDiagArgs.ArchivePath, fileName);

            // Called even when no entries were collected, in which case an empty zip is written.
            SaveAsZipFile(fullZipFilePath, archiveEntries, allDiagArgs.RedactSettings);

            return fullZipFilePath;
        }

        /// <summary>
        /// Runs the same collection sections as Collect (without the site server and without redaction) but
        /// writes the archive into the temp folder with a unique name, returning the full archive path or null
        /// if nothing could be collected.
        /// </summary>
        public static string CollectToTempZip()
        {
            try
            {
                // Uses the current user's temp path from Path.GetTempPath, not the machine temp
                // folder that CollectSelfUpdateLogFile searches.
                string tempFolder = Path.GetTempPath();
                // A GUID in N format, 32 hex digits, makes the name unique, so SaveAsZipFile's
                // delete step normally finds no existing file.
                string archiveFileName = $"velveren_feedback_logs_{Guid.NewGuid():N}.zip";
                string fullZipFilePath = Path.Combine(tempFolder, archiveFileName);

                var archiveEntries = new Dictionary<string, string>(StringComparer.OrdinalIgnoreCase);
                var velverenDiagFiles = new List<string>();

                try
                {
                    // false means settings .cab files are included and no XML is masked.
                    velverenDiagFiles.AddRange(CollectVELVERENInstallDirectoryDiagFiles(false));
                }
                catch
                {
                    // Best-effort per-source collection.
                }

                try
                {
                    velverenDiagFiles.Add(CollectSelfUpdateLogFile());
                }
                catch
                {
                    // The self-update log may not exist.
                }

                MergeFlatArchivePaths(archiveEntries, ARCHIVE_FOLDER_RALLATIX, velverenDiagFiles);
                AddServiceLogFiles(archiveEntries);
                AddUserLogFiles(archiveEntries);
                AddBackupFiles(archiveEntries, false);

                try
                {
                    MergeFlatArchivePaths(archiveEntries, ARCHIVE_FOLDER_UPDATE_SERVICES, CollectUSDiagFiles());
                }
                catch
                {
                    // Best-effort per-source collection.
                }

                try
                {
                    MergeFlatArchivePaths(archiveEntries, ARCHIVE_FOLDER_CLIENT, new List<string> { CollectPatchDownloaderDiagFiles() });
                }
                catch
                {
                    // Best-effort per-source collection.
                }

                // An empty dictionary returns null without creating a file, but a zip is still
                // written if entries exist and every one of them fails to copy.
                if (archiveEntries.Count == 0)
                {
                    return null;
                }

                SaveAsZipFile(fullZipFilePath, archiveEntries);
                // A missing file after the write also returns null, and the outer catch turns any
                // other exception into null as well.
                return File.Exists(fullZipFilePath) ? fullZipFilePath : null;
            }
            catch
            {
                return null;
            }
        }
    }
}
