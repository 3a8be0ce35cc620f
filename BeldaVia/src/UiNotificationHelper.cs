using System;
using System.Diagnostics;
using System.IO;
using System.Security.AccessControl;
using System.Security.Principal;
using System.Text;
using System.Xml;
using Microsoft.Win32;
using evlaDex.Shared.Enums;

namespace BeldaVia
{
    /// <summary>
    /// Shares notification state through a per-application registry key, under HKLM when running as
    /// system and HKCU otherwise, and through files in the common application data folder.
    /// </summary>
    public static class UiNotificationHelper
    {
        private static readonly DirectoryInfo NOTIFICATION_FOLDER =
        new DirectoryInfo(Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.CommonApplicationData),
            "RallaTix", "UINotification"));

        private static readonly DirectoryInfo SETTINGS_FOLDER =
        new DirectoryInfo(Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.CommonApplicationData),
            "RallaTix", "UISettings"));

        private static readonly string NOTIFICATION_REGISTRY_KEY = @"SOFTWARE\RallaTix Publishing Service\UINotification";

        /// <summary>
        /// Writes one file per session and overwrites any earlier one. The settings folder must
        /// already exist, which CreateUiSettingsFolder ensures.
        /// </summary>
        public static void WriteNotificationSettings(Arguments arg, ScriptRunnerEnums.EngineMode workMode, int sessionId, bool isSystem)
        {
            var xmlSetting = new XmlWriterSettings
            {
                Encoding = Encoding.UTF8,
                Indent = true
            };
            var filename = $"UINotificationSettings-{sessionId}.xml";
            var filePath = Path.Combine(SETTINGS_FOLDER.FullName, filename);
            using (var fileStream = new FileStream(filePath, FileMode.Create, FileAccess.ReadWrite, FileShare.None))
            {
                using (XmlWriter writer = XmlWriter.Create(fileStream, xmlSetting))
                {
                    writer.WriteStartDocument(true);
                    writer.WriteStartElement("Settings");
                    writer.WriteElementString("AppName", arg.ApplicationName);
                    writer.WriteElementString("InstallationMode", workMode.ToString());
                    // OrganizationName is left out when blank, so readers must treat it as
                    // optional.
                    if (!string.IsNullOrWhiteSpace(arg.OrganizationName))
                    {
                        writer.WriteElementString("OrganizationName", arg.OrganizationName);
                    }
                    // An empty kill list writes an empty element.
                    writer.WriteElementString("BlockingProcesses", string.Join(",", arg.KillProcessList));
                    writer.WriteElementString("Timeout", arg.UserNotificationTimeOut.ToString());
                    writer.WriteElementString("NotificationPolicy", arg.NotificationPolicy.ToString());
                    writer.WriteElementString("FocusAssistPolicy", arg.FocusAssistPolicy.ToString());
                    // Defer elements are written only for AllowDefer.
                    if (arg.NotificationPolicy == ScriptRunnerEnums.NotificationPolicy.AllowDefer)
                    {
                        writer.WriteElementString("DeferPolicy", arg.DeferPolicy.ToString());
                        writer.WriteElementString("DeferPolicyDefaultAction", arg.DeferPolicyDefaultAction.ToString());

                        if (arg.DeferPolicy == ScriptRunnerEnums.DeferPolicy.Count)
                        {
                            // The value written is the remaining deferrals. For example,
                            // DeferCount 3 with a stored CurrentCount of 1 writes 2.
                            writer.WriteElementString("DeferCount", (arg.DeferCount - GetCurrentDeferCount(arg.ApplicationID, isSystem)).ToString());
                        }
                        if (arg.DeferPolicy == ScriptRunnerEnums.DeferPolicy.Deadline)
                        {
                            // Only the date part is written, in invariant format. DeferUntilDate
                            // is derived in CreateUINotificationRegKey.
                            writer.WriteElementString("DeferUntil", arg.DeferUntilDate.Date.ToString(System.Globalization.CultureInfo.InvariantCulture));
                        }
                    }
                    writer.WriteEndElement();
                    writer.WriteEndDocument();
                    writer.Flush();
                    writer.Close();
                }

                Logger.Write($"UINotification settings written to {fileStream.Name}", Logger.Severity.Debug);
            }
        }

        /// <summary>
        /// Makes sure the folder exists and removes files left from earlier runs.
        /// </summary>
        public static DirectoryInfo CreateUiSettingsFolder()
        {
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

        internal static void CleanUpUiSettingsFolder()
        {
            SETTINGS_FOLDER.Refresh();
            if (SETTINGS_FOLDER.Exists)
            {
                Logger.Write("Cleaning up existing notification settings folder.", Logger.Severity.Information);
                FileSystemHelper.DeleteFiles(SETTINGS_FOLDER,false);
            }
        }

        /// <summary>
        /// DeferUntilDate counts from the key's first creation, not from this run. A key created 10
        /// days ago with DeferUntil 14 gives a deadline 4 days from now.
        /// </summary>
        internal static void CreateUINotificationRegKey(Arguments arg, bool isSystem)
        {
            Logger.Write("Creating UINotification key in the registry", Logger.Severity.Information);

            using (var registryHive = isSystem ? Registry.LocalMachine : Registry.CurrentUser)
            {
                using (var regKey = registryHive.CreateSubKey($"{NOTIFICATION_REGISTRY_KEY}\\{arg.ApplicationID}"))
                {
                    object creationDateValue = regKey.GetValue("CreationDate", null);

                    if (creationDateValue == null)
                    {
                        // The date is written in the current culture's format, and the parse below
                        // reads it back with the current culture.
                        regKey.SetValue("CreationDate", DateTime.Now.ToString());
                        arg.DeferUntilDate = DateTime.Now.AddDays(arg.DeferUntil);
                    }
                    else
                    {
                        var snzdate = DateTime.Parse(creationDateValue.ToString());
                        arg.DeferUntilDate = snzdate.AddDays(arg.DeferUntil);
                    }

                    if (arg.NotificationPolicy == ScriptRunnerEnums.NotificationPolicy.AllowDefer)
                    {
                        if (arg.DeferPolicy == ScriptRunnerEnums.DeferPolicy.Count)
                        {
                                // The counter is set to 0 only once, so deferrals add up across
                                // runs.
                                if (regKey.GetValue("CurrentCount", null) == null)
                                {
                                    regKey.SetValue("CurrentCount", 0);
                                }
                        }
                        else if (arg.DeferPolicy == ScriptRunnerEnums.DeferPolicy.Deadline)
                        {
                            // Switching to the Deadline policy drops any stored count. A missing
                            // value is not an error.
                            regKey.DeleteValue("CurrentCount",false);
                        }

                    }
                }
            }

        }

        /// <summary>
        /// Deletes this application's key, then any sibling key whose CreationDate is more than two
        /// months old. A failure on one sibling is ignored and the loop moves on.
        /// </summary>
        internal static void CleanUpUINotificationRegKey(Arguments arg, bool isSystem)
        {
            Logger.Write("Cleaning up Notification RegKey", Logger.Severity.Information);
            try
            {
                using (var registryHive = isSystem ? Registry.LocalMachine : Registry.CurrentUser)
                {
                    using (var regKey = registryHive.OpenSubKey(NOTIFICATION_REGISTRY_KEY,true))
                    {
                        if (regKey != null)
                        {
                            Logger.Write($"Deleting {regKey.Name}\\{arg.ApplicationID}", Logger.Severity.Information);
                            regKey.DeleteSubKey(arg.ApplicationID.ToString(), false);
                            //cleans up any stale keys.
                            foreach (string subKeyName in regKey.GetSubKeyNames())
                            {
                                try
                                {
                                    var subregKey = regKey.OpenSubKey(subKeyName);
                                    // A missing CreationDate defaults to six months ago, so keys
                                    // without one are always treated as stale.
                                    var tempDate = DateTime.Parse(subregKey.GetValue("CreationDate", DateTime.Now.AddMonths(-6).ToShortDateString()).ToString());
                                    if (tempDate.AddMonths(2) < DateTime.Now)
                                    {
                                        Logger.Write("Deleting stale RegKey: " + regKey.Name + @"\" + subKeyName, Logger.Severity.Information);
                                        regKey.DeleteSubKey(subKeyName);
                                    }
                                }
                                catch
                                {
                                    //do nothing
                                }
                            }
                        }
                    }
                }
            }
            catch (Exception ex)
            {
                Logger.Write("An Error occurred while cleaning Notification RegKey " + ex.Message, Logger.Severity.Errors);
            }
        }


        internal static void CreateUINotificationFolder(bool isSystem, bool isUserAdmin)
        {
            Logger.Write("Creating NotificationResult folder", Logger.Severity.Information);
            NOTIFICATION_FOLDER.Refresh();
            if (!NOTIFICATION_FOLDER.Exists)
            {
                NOTIFICATION_FOLDER.Create();
            }

            // The ACL changes only when running as system or admin.
            if (isSystem | isUserAdmin)
            {
                // Get a DirectorySecurity object that represents the current security settings.
                var dirInfo = NOTIFICATION_FOLDER.GetAccessControl();
                // InheritOnly makes the rule apply to files and subfolders created inside, not to
                // the folder itself.
                var rule = new FileSystemAccessRule(
                    new SecurityIdentifier(WellKnownSidType.AuthenticatedUserSid, null),
                    FileSystemRights.Write | FileSystemRights.Read, InheritanceFlags.ContainerInherit | InheritanceFlags.ObjectInherit, PropagationFlags.InheritOnly, AccessControlType.Allow);
                // Add the FileSystemAccessRule to the security settings.
                dirInfo.AddAccessRule(rule);
                // Set the access control
                NOTIFICATION_FOLDER.SetAccessControl(dirInfo);
            }

            //cleanup the folder.
            FileSystemHelper.DeleteFiles(NOTIFICATION_FOLDER,false);
        }

        /// <summary>
        /// Deletes only top-level files. Errors are logged and swallowed.
        /// </summary>
        internal static void CleanUpUINotificationFolder()
        {
            Logger.Write($"Cleaning up Notification folder", Logger.Severity.Information);

            try
            {
                NOTIFICATION_FOLDER.Refresh();

                if (NOTIFICATION_FOLDER.Exists)
                {
                    foreach (FileInfo item in NOTIFICATION_FOLDER.GetFiles())
                    {
                        item.Delete();
                    }
                }
            }
            catch (Exception ex)
            {
                Logger.Write($"An error occurred while cleaning the notification folder: {ex.Message}", Logger.Severity.Errors);
            }
        }

        /// <summary>
        /// Reads the first line of the file named after the session id. Returns -1 when the folder
        /// or file is missing or the line is not an integer.
        /// </summary>
        internal static int GetNotificationResult(int sessionId)
        {
            var result = -1;
            try
            {
                NOTIFICATION_FOLDER.Refresh();
                if (NOTIFICATION_FOLDER.Exists)
                {
                    using (var reader = new StreamReader(Path.Combine(NOTIFICATION_FOLDER.FullName, sessionId.ToString())))
                    {
                        result = int.Parse(reader.ReadLine());
                        Logger.Write($"Notification for sessionId {sessionId} returns {result}: {TranslateNotificationResult(result)}.",Logger.Severity.Information);
                    }
                }
                else
                {
                    Logger.Write($"Unable to find the notification folder [{NOTIFICATION_FOLDER.FullName}].", Logger.Severity.Errors);
                }
            }
            catch (Exception ex)
            {
                Logger.Write($"Unable to get the result of the notification: {ex.Message}", Logger.Severity.Errors);
            }
            return result;
        }

        /// <summary>
        /// Returns 0 when the key is absent. A missing CurrentCount reads as 0.
        /// </summary>
        internal static int GetCurrentDeferCount(Guid applicationID, bool isSystem)
        {
            Logger.Write($"Getting current defer count for {applicationID}.", Logger.Severity.Information);
            using (var registryHive = isSystem ? Registry.LocalMachine : Registry.CurrentUser)
            {
                using (var regKey = registryHive.OpenSubKey($"{NOTIFICATION_REGISTRY_KEY}\\{applicationID}", false))
                {
                    if (regKey != null)
                    {
                        return int.Parse(regKey.GetValue("CurrentCount","0").ToString());
                    }

                    Logger.Write("Defer count not found", Logger.Severity.Warning);
                    return 0;
                }
            }
        }

        /// <summary>
        /// Opens the key, or creates it if absent. The first call stores the current time in
        /// round-trip "O" format; later calls return the stored value.
        /// </summary>
        internal static DateTime GetSnoozingNotificationCreationDate(Guid applicationId, bool isSystem)
        {
            Logger.Write($"Getting snoozing notification creation date for {applicationId}.", Logger.Severity.Information);
            using (var registryHive = isSystem ? Registry.LocalMachine : Registry.CurrentUser)
            {
                using (var regKey = registryHive.OpenSubKey($"{NOTIFICATION_REGISTRY_KEY}\\{applicationId}", true) ??
                                    registryHive.CreateSubKey($"{NOTIFICATION_REGISTRY_KEY}\\{applicationId}")
                )
                {
                    var creationDateValue = regKey.GetValue("CreationDate", null);
                    if (creationDateValue != null)
                    {
                        return DateTime.Parse(creationDateValue.ToString());
                    }

                    var snzdate = DateTime.Now;
                    regKey.SetValue("CreationDate", snzdate.ToString("O"), RegistryValueKind.String);
                    return snzdate;
                }
            }

        }

        /// <summary>
        /// Requires the application's key to exist already.
        /// </summary>
        internal static void IncreaseDeferCount(Guid applicationID, bool isSystem)
        {
            using (var registryHive = isSystem ? Registry.LocalMachine : Registry.CurrentUser)
            {
                using (var regKey = registryHive.OpenSubKey($"{NOTIFICATION_REGISTRY_KEY}\\{applicationID}", true))
                {
                    int value = int.Parse(regKey.GetValue("CurrentCount", "1").ToString());
                    regKey.SetValue("CurrentCount", value + 1);
                }
            }
        }

        /// <summary>
        /// -1 from GetNotificationResult, and any code other than 0, 1 or 7, is reported as an
        /// error.
        /// </summary>
        internal static string TranslateNotificationResult(int result)
        {
            return result == 0 ? "Close and Update" 
                : result == 1 ? "Ignore" 
                : result == 7 ? "Notification cancelled (Focus Assist enabled)" 
                : $" Error: {result}";
        }
    }
}
