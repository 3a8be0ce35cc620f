/*
 * Exchanges state with a separate notification UI through files and the registry. Per-session XML
 * settings are written to a UISettings folder under common application data, and the UI's answer
 * is read back from a file named by the session id in a UINotification folder. Per-application
 * defer state (a CreationDate and an attempt counter) lives under a GUID-named subkey in HKLM when
 * running as system, otherwise in HKCU. CreateUINotificationRegKey sets the deadline that
 * WriteNotificationSettings writes out. CreateUiSettingsFolder must run first, because FileStream
 * fails when the folder is missing. UninstallKey holds values read from an uninstall registry
 * entry.
 */
using Microsoft.Win32;
using evlaDex.Shared.Enums;
using evlaDex.Shared.Models;
using BeldaVia.Services.Implementations.FileLauncher;
using BeldaVia.Services.Implementations.PowerShell;
using System;
using System.Diagnostics;
using System.IO;
using System.Linq;
using System.Security.AccessControl;
using System.Security.Principal;
using System.Text;
using System.Threading;
using System.Xml;

namespace BeldaVia
{
    #region RallaTix Helper

    public static class UiNotificationHelper
    {
        /// <summary>
        /// Shared folder holding result files, each named by a session id with no extension;
        /// CreateUINotificationFolder creates it and may widen its permissions.
        /// </summary>
        private readonly static DirectoryInfo NOTIFICATION_FOLDER = new DirectoryInfo(Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.CommonApplicationData), "RallaTix", "UINotification"));

        /// <summary>
        /// Folder holding one UINotificationSettings-&lt;sessionId&gt;.xml file per session.
        /// </summary>
        private readonly static DirectoryInfo SETTINGS_FOLDER = new DirectoryInfo(Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.CommonApplicationData), "RallaTix", "UISettings"));

        /// <summary>
        /// Relative path, rooted under LocalMachine or CurrentUser by each caller's isSystem flag;
        /// each application gets a subkey named by its GUID.
        /// </summary>
        private static readonly string NOTIFICATION_REGISTRY_KEY = "SOFTWARE\\RallaTix Publishing Service\\UINotification";

        /// <summary>
        /// Builds the XML settings the UI reads for one session; the Days deadline is
        /// arg.DeferUntilDate, so CreateUINotificationRegKey must already have run.
        /// </summary>
        public static void WriteNotificationSettings(Arguments arg, ScriptRunnerEnums.EngineMode workMode, int sessionId, bool isSystem)
        {
            XmlWriterSettings settings = new XmlWriterSettings();
            settings.Encoding = Encoding.UTF8;
            settings.Indent = true;

            // For example, session 3 gives UINotificationSettings-3.xml.
            string xmlFilePath = Path.Combine(SETTINGS_FOLDER.FullName, string.Format("UINotificationSettings-{0}.xml", sessionId));

            // FileMode.Create replaces an earlier file for the same session, and FileShare.None
            // keeps other readers out until the write completes.
            using (FileStream fs = new FileStream(xmlFilePath, FileMode.Create, FileAccess.ReadWrite, FileShare.None))
            {
                using (XmlWriter writer = XmlWriter.Create(fs, settings))
                {
                    writer.WriteStartDocument(true);
                    writer.WriteStartElement("Settings");

                    writer.WriteElementString("AppName", arg.ApplicationName);

                    writer.WriteElementString("InstallationMode", workMode.ToString());

                    if (!string.IsNullOrWhiteSpace(arg.OrganizationName))
                    {
                        writer.WriteElementString("OrganizationName", arg.OrganizationName);
                    }

                    writer.WriteElementString("BlockingProcesses", string.Join(",", arg.KillProcessList));
                    writer.WriteElementString("Timeout", arg.UserNotificationTimeOut.ToString());

                    writer.WriteElementString("NotificationPolicy", arg.NotificationPolicy.ToString());
                    writer.WriteElementString("FocusAssistPolicy", arg.FocusAssistPolicy.ToString());

                    // Defer elements are written only under the Defer policy, and only the one
                    // matching the defer policy (attempts or days).
                    if (arg.NotificationPolicy == ScriptRunnerEnums.NotificationPolicy.Defer)
                    {
                        writer.WriteElementString("DeferPolicy", arg.DeferPolicy.ToString());
                        writer.WriteElementString("DeferPolicyDefaultAction", arg.DeferPolicyDefaultAction.ToString());

                        if (arg.DeferPolicy == ScriptRunnerEnums.DeferPolicy.Attempts)
                        {
                            // Writes the attempts left rather than the total, e.g. 5 allowed with
                            // 2 recorded in the registry gives 3.
                            writer.WriteElementString("DeferCount", (arg.DeferCount - GetCurrentDeferCount(arg.ApplicationID, isSystem)).ToString());
                        }

                        if (arg.DeferPolicy == ScriptRunnerEnums.DeferPolicy.Days)
                        {
                            // Uses the invariant culture so the written date does not depend on
                            // the machine's locale; .Date drops the time part.
                            writer.WriteElementString("DeferUntil", arg.DeferUntilDate.Date.ToString(System.Globalization.CultureInfo.InvariantCulture));
                        }
                    }

                    writer.WriteEndElement();
                    writer.WriteEndDocument();
                    writer.Flush();
                    writer.Close();
                }

                Logger.Write(string.Format("UINotification settings written to {0}", fs.Name), Logger.Severity.Debug);
            }
        }

        /// <summary>
        /// Ensures an empty settings folder exists and returns it; an existing folder is emptied
        /// rather than recreated.
        /// </summary>
        public static DirectoryInfo CreateUiSettingsFolder()
        {
            // The static DirectoryInfo caches its Exists state, so Refresh is needed to see
            // changes made since an earlier call.
            SETTINGS_FOLDER.Refresh();

            
            if (!SETTINGS_FOLDER.Exists)
            {
                Logger.Write("Creating notification settings folder.", Logger.Severity.Information);
                SETTINGS_FOLDER.Create();
            }
            else
            {
                CleanUpUiSettingsFolder();
            }

            return SETTINGS_FOLDER;
        }

        /// <summary>
        /// Acts only if the folder exists; errors from deleting files are not caught here.
        /// </summary>
        internal static void CleanUpUiSettingsFolder()
        {
            SETTINGS_FOLDER.Refresh();

            if (SETTINGS_FOLDER.Exists)
            {
                Logger.Write("Cleaning up existing notification settings folder.", Logger.Severity.Information);
                FileSystemHelper.DeleteFiles(SETTINGS_FOLDER, false);
            }
        }

        /// <summary>
        /// CreateSubKey opens the application's key or creates it. The defer deadline is anchored
        /// to the first run, not the current one. For example, a key created 10 days ago with
        /// DeferUntil 14 gives a deadline 4 days from now.
        /// </summary>
        internal static void CreateUINotificationRegKey(Arguments arg, bool isSystem)
        {
            Logger.Write("Creating UINotification key in the registry", Logger.Severity.Information);

            RegistryKey rootBaseKey = isSystem ? Registry.LocalMachine : Registry.CurrentUser;

            using (RegistryKey notificationKey = rootBaseKey.CreateSubKey(string.Format(@"{0}\{1}", NOTIFICATION_REGISTRY_KEY, arg.ApplicationID)))
            {
                object creationDate = notificationKey.GetValue("CreationDate", null);

                if (creationDate == null)
                {
                    // Stored in the current culture's ToString format; DateTime.Parse, also
                    // culture-dependent, reads it back on later runs.
                    notificationKey.SetValue("CreationDate", DateTime.Now.ToString());
                    arg.DeferUntilDate = DateTime.Now.AddDays(arg.DeferUntil);
                }
                else
                {
                    DateTime creationDateTime = DateTime.Parse(creationDate.ToString());
                    arg.DeferUntilDate = creationDateTime.AddDays(arg.DeferUntil);
                }

                if (arg.NotificationPolicy == ScriptRunnerEnums.NotificationPolicy.Defer)
                {
                    if (arg.DeferPolicy == ScriptRunnerEnums.DeferPolicy.Attempts)
                    {
                        // The counter starts at 0 only when it is absent, so attempts already used
                        // survive repeated runs.
                        if (notificationKey.GetValue("CurrentCount", null) == null)
                        {
                            notificationKey.SetValue("CurrentCount", 0);
                        }
                    }
                    else if (arg.DeferPolicy == ScriptRunnerEnums.DeferPolicy.Days)
                    {
                        // Under the Days policy the counter is removed; false means a missing
                        // value raises no error.
                        notificationKey.DeleteValue("CurrentCount", false);
                    }
                }
            }
        }

        /// <summary>
        /// Deletes this application's subkey, then removes any sibling whose CreationDate is more
        /// than two months old. A failure on one sibling is swallowed so the scan continues, and
        /// other failures are logged, not thrown.
        /// </summary>
        internal static void CleanUpUINotificationRegKey(Arguments arg, bool isSystem)
        {
            Logger.Write("Cleaning up Notification RegKey", Logger.Severity.Information);

            try
            {
                RegistryKey rootBaseKey = isSystem ? Registry.LocalMachine : Registry.CurrentUser;
                using (RegistryKey notificationKey = rootBaseKey.OpenSubKey(NOTIFICATION_REGISTRY_KEY, true))
                {
                    if (notificationKey != null)
                    {
                        Logger.Write(string.Format("Deleting {0}\\{1}", notificationKey.Name, arg.ApplicationID), Logger.Severity.Information);
                        // The false argument makes a missing subkey a no-op instead of an
                        // exception.
                        notificationKey.DeleteSubKey(arg.ApplicationID.ToString(), false);

                        string[] subKeys = notificationKey.GetSubKeyNames();

                        foreach (string keyID in subKeys)
                        {
                            try
                            {
                                RegistryKey childKey = notificationKey.OpenSubKey(keyID);
                                // A missing CreationDate defaults to six months ago, so such keys
                                // count as stale; an unparsable date throws, and that key is kept.
                                DateTime createdDate = DateTime.Parse(childKey.GetValue("CreationDate", DateTime.Now.AddMonths(-6).ToShortDateString()).ToString());

                                // For example, a key created three months ago plus two months is
                                // still in the past, so it is deleted.
                                if (createdDate.AddMonths(2) < DateTime.Now)
                                {
                                    Logger.Write("Deleting stale RegKey: " + notificationKey.Name + "\\" + keyID, Logger.Severity.Information);
                                    notificationKey.DeleteSubKey(keyID);
                                }
                            }
                            catch { }
                        }
                    }
                }
            }
            catch (Exception ex)
            {
                Logger.Write("An Error occurred while cleaning Notification RegKey " + ex.Message, Logger.Severity.Errors);
            }
        }

        /// <summary>
        /// Ensures the result folder exists and clears old results. When elevated, it first grants
        /// Authenticated Users read and write on the folder's contents so a process in a user's
        /// context can write its result there.
        /// </summary>
        internal static void CreateUINotificationFolder(bool isSystem, bool isUserAdmin)
        {
            Logger.Write("Creating NotificationResult folder", Logger.Severity.Information);

            NOTIFICATION_FOLDER.Refresh();
            if (!NOTIFICATION_FOLDER.Exists)
            {
                NOTIFICATION_FOLDER.Create();
            }

            // Non-short-circuit OR; both operands are plain bools, so this acts like ||.
            if (isSystem | isUserAdmin )
            {
                DirectorySecurity directorySecurity = NOTIFICATION_FOLDER.GetAccessControl();

                // InheritOnly with container and object inheritance applies the rule to child
                // files and folders, not to the folder itself.
                FileSystemAccessRule accessRule = new FileSystemAccessRule(
                    new SecurityIdentifier(WellKnownSidType.AuthenticatedUserSid, null),
                    FileSystemRights.Write | FileSystemRights.Read, 
                    InheritanceFlags.ContainerInherit | InheritanceFlags.ObjectInherit, 
                    PropagationFlags.InheritOnly, 
                    AccessControlType.Allow);


                directorySecurity.AddAccessRule(accessRule);

                // AddAccessRule changes only the in-memory descriptor; SetAccessControl writes it
                // back to the folder.
                NOTIFICATION_FOLDER.SetAccessControl(directorySecurity);
            }
            // Removes results left by earlier runs so GetNotificationResult cannot read a stale
            // answer.
            FileSystemHelper.DeleteFiles(NOTIFICATION_FOLDER, false);
        }

        /// <summary>
        /// Deletes top-level files only; subfolders remain. The first failed delete stops the loop,
        /// and the error is logged rather than thrown.
        /// </summary>
        internal static void CleanUpUINotificationFolder()
        {
            Logger.Write("Cleaning up Notification folder", Logger.Severity.Information);
            try
            {
                NOTIFICATION_FOLDER.Refresh();
                if (NOTIFICATION_FOLDER.Exists)
                {
                    FileInfo[] files = NOTIFICATION_FOLDER.GetFiles();

                    foreach (FileInfo file in files)
                    {
                        file.Delete();
                    }
                }
            }
            catch (Exception ex)
            {
                Logger.Write("An error occurred while cleaning the notification folder: " + ex.Message, Logger.Severity.Errors);
            }
        }

        /// <summary>
        /// Returns the integer on the first line of the session's result file. It returns -1 when
        /// the folder or file is missing, the file is empty (ReadLine gives null) or the text is
        /// not a number.
        /// </summary>
        internal static int GetNotificationResult(int sessionId)
        {
            int notificationResult = -1;

            try
            {
                NOTIFICATION_FOLDER.Refresh();
                if (NOTIFICATION_FOLDER.Exists)
                {
                    using (StreamReader reader = new StreamReader(Path.Combine(NOTIFICATION_FOLDER.FullName, sessionId.ToString())))
                    {
                        notificationResult = int.Parse(reader.ReadLine());
                        Logger.Write(string.Format("Notification for sessionId {0} returns {1}: {2}.", sessionId, notificationResult, TranslateNotificationResult(notificationResult)), Logger.Severity.Information);
                    }
                }
                else
                {
                    Logger.Write("Unable to find the notification folder [" + NOTIFICATION_FOLDER.FullName + "].", Logger.Severity.Errors);
                }
            }
            catch (Exception ex)
            {
                Logger.Write("Unable to get the result of the notification: " + ex.Message, Logger.Severity.Errors);
            }

            return notificationResult;
        }

        /// <summary>
        /// Returns the attempts recorded for the application, or 0 when the key or value is
        /// missing; the key is opened read-only. A non-numeric value makes int.Parse throw to the
        /// caller.
        /// </summary>
        internal static int GetCurrentDeferCount(Guid applicationID, bool isSystem)
        {
            Logger.Write(string.Format("Getting current defer count for {0}.", applicationID), Logger.Severity.Information);

            RegistryKey rootBaseKey = isSystem ? Registry.LocalMachine : Registry.CurrentUser;
            using (RegistryKey key = rootBaseKey.OpenSubKey(string.Format(@"{0}\{1}", NOTIFICATION_REGISTRY_KEY, applicationID), false))
            {
                if (key != null)
                {
                    return int.Parse(key.GetValue("CurrentCount", "0").ToString());
                }
                else
                {
                    Logger.Write("Defer count not found", Logger.Severity.Warning);
                }
            }

            return 0;
        }

        /// <summary>
        /// Gets the creation date of the snoozing notification.
        /// </summary>
        internal static DateTime GetSnoozingNotificationCreationDate(Guid applicationId, bool isSystem)
        {
            // Opens the key writable, or creates it, so a first call can record the creation date
            // and later calls return the same date.
            Logger.Write(string.Format("Getting snoozing notification creation date for {0}.", applicationId), Logger.Severity.Information);

            RegistryKey rootBaseKey = isSystem ? Registry.LocalMachine : Registry.CurrentUser;
            using (RegistryKey key = rootBaseKey.OpenSubKey(string.Format(@"{0}\{1}", NOTIFICATION_REGISTRY_KEY, applicationId), true) ?? rootBaseKey.CreateSubKey(string.Format(@"{0}\{1}", NOTIFICATION_REGISTRY_KEY, applicationId)))
            {
                object creationDate = key.GetValue("CreationDate", null);

                if (creationDate != null)
                {
                    return DateTime.Parse(creationDate.ToString());
                }
                var now = DateTime.Now;
                // Stored in the round-trip "O" format, which DateTime.Parse reads as readily as
                // the culture format written elsewhere.
                key.SetValue("CreationDate", now.ToString("O"), RegistryValueKind.String);
                return now;
            }
        }

        /// <summary>
        /// The application's key must already exist; if it is missing, OpenSubKey returns null and
        /// the next line throws. For example, a stored 2 becomes 3.
        /// </summary>
        internal static void IncreaseDeferCount(Guid applicationID, bool isSystem)
        {
            RegistryKey rootBaseKey = isSystem ? Registry.LocalMachine : Registry.CurrentUser;
            using (RegistryKey key = rootBaseKey.OpenSubKey(string.Format(@"{0}\{1}", NOTIFICATION_REGISTRY_KEY, applicationID), true))
            {
                int currentCount = int.Parse(key.GetValue("CurrentCount", "1").ToString());
                key.SetValue("CurrentCount", currentCount + 1);
            }
        }

        /// <summary>
        /// Maps result codes to log text: 0, 1 and 7 have names, and anything else, including -1
        /// from GetNotificationResult, becomes " Error: &lt;code&gt;".
        /// </summary>
        internal static string TranslateNotificationResult(int result)
        {
            switch (result)
            {
                case 0:
                    return "Close and Update";

                case 1:
                    return "Ignore";
                case 7:
                    return "Notification cancelled (Focus Assist enabled)";

                default:
                    return string.Format(" Error: {0}", result);
            }
        }

    }

    /// <summary>
    /// Holds one application's entry from an uninstall registry key; both uninstall strings default
    /// to empty.
    /// </summary>
    public class UninstallKey
    {
        public string DisplayName { get; set; }
        public string DisplayVersion { get; set; }
        public string QuietUninstallString { get; set; } = string.Empty;
        public int SystemComponent { get; set; }
        public string UninstallString { get; set; } = string.Empty;

        /// <summary>
        /// Sets only name and version; the uninstall strings stay empty and SystemComponent stays
        /// 0.
        /// </summary>
        public UninstallKey(string _displayName, string _displayVersion)
        {
            DisplayName = _displayName;
            DisplayVersion = _displayVersion;
        }

        /// <summary>
        /// Each missing string value is read as empty, so no property ends up null.
        /// </summary>
        public UninstallKey(RegistryKey registryKey)
        {
            DisplayName = registryKey.GetValue("DisplayName", string.Empty).ToString();
            DisplayVersion = registryKey.GetValue("DisplayVersion", string.Empty).ToString();
            QuietUninstallString = registryKey.GetValue("QuietUninstallString", string.Empty).ToString();
            try
            {
                // A non-numeric value such as "yes" makes int.Parse throw, and the catch falls
                // back to 0.
                SystemComponent = int.Parse(registryKey.GetValue("SystemComponent", "0").ToString());
            }
            catch (Exception)
            {
                SystemComponent = 0;
            }
            UninstallString = registryKey.GetValue("UninstallString", string.Empty).ToString();
        }
    }

    #endregion RallaTix Helper

}
