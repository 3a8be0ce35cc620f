using System;
using System.Collections.Generic;
using System.Diagnostics;
using System.Linq;
using evlaDex.Shared.Enums;

namespace BeldaVia
{
    /// <summary>
    /// Asks the users through RallaTix-UINotification.exe: one notification per blocking session, started with the
    /// session ID, reading the settings written for that session and writing its answer to the notification folder.
    /// </summary>
    internal class LegacyNotificationDisplayer : INotificationDisplayer
    {
        private const string NotificationFileName = "RallaTix-UINotification.exe";

        /// <summary>
        /// True when every session answered "Close and Update"; a snooze, a dismissed notification or no answer
        /// keeps the conflicting processes running.
        /// </summary>
        public bool AskUserToClose(Dictionary<int, int> blockingSessions, Arguments arg, bool isSystem, bool isUserAdmin, ScriptRunnerEnums.EngineMode workMode)
        {
            UiNotificationHelper.CreateUINotificationRegKey(arg, isSystem);
            try
            {
                UiNotificationHelper.CreateUINotificationFolder(isSystem, isUserAdmin);
                if (isSystem)
                {
                    FileSystemHelper.SetAccessControl();
                }
            }
            catch (Exception ex)
            {
                // Without the access rules, the notification still runs; only other accounts may be unable to
                // answer.
                Logger.WriteException("while granting users access to the notification files.", ex, Logger.Severity.Warning);
                UiNotificationHelper.CleanUpUINotificationFolder();
            }

            UiNotificationHelper.CreateUiSettingsFolder();
            var notificationPath = System.IO.Path.Combine(FileSystemHelper.GetCurrentFolder(), NotificationFileName);
            var notifications = new List<Process>();
            foreach (var session in blockingSessions)
            {
                try
                {
                    UiNotificationHelper.WriteNotificationSettings(arg, workMode, session.Key, isSystem);
                    var notification = isSystem
                        ? ProcessFactory.StartUIProcessAsUser((uint)session.Value, notificationPath, session.Key.ToString())
                        : Process.Start(new ProcessStartInfo(notificationPath, session.Key.ToString()) { UseShellExecute = false });
                    notifications.Add(notification);
                }
                catch (Exception ex)
                {
                    Logger.WriteException($"while showing the notification in session {session.Key}.", ex, Logger.Severity.Errors);
                }
            }

            foreach (var notification in notifications)
            {
                notification.WaitForExit();
            }

            return notifications.Count == blockingSessions.Count &&
                   blockingSessions.Keys.All(sessionId => UiNotificationHelper.GetNotificationResult(sessionId) == 0);
        }

        public void IncreaseDeferCount(Guid applicationID, bool isSystem)
        {
            UiNotificationHelper.IncreaseDeferCount(applicationID, isSystem);
        }

        /// <summary>
        /// The notification application has no completion message; the result is logged.
        /// </summary>
        public void NotifyUpdateCompleted(string vendorName, string appName, string appVersion, bool isSuccessful, ScriptRunnerEnums.FocusAssistPolicy focusAssistPolicy, bool isSystem)
        {
            Logger.Write($"Update of {vendorName} {appName} {appVersion} {(isSuccessful ? "completed" : "failed")}.", Logger.Severity.Information);
        }

        public void Dispose()
        {
        }
    }
}
