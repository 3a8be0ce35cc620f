/*
 * Shows PowerShell App Deployment Toolkit prompts through an injected script runner: a
 * close-applications welcome dialog before an update and a short result prompt after it. Both
 * prompt methods skip the dialog only when Focus Assist or presentation mode is active and the
 * policy is Dismiss. AskUserToClose prepares the notification folder, builds a multi-line script
 * with GetShowCommand, runs it, and then asks the same runner, as IAdtSession, whether the
 * deployment session is still open. GetShowCommand sets the asset paths and loads the localized
 * strings through GetNotificationText, which also stores OrganizationName for token replacement.
 * It then writes the PSADT string table and appends Show-ADTInstallationWelcome with switches
 * derived from the arguments.
 */
using System;
using System.Collections.Generic;
using System.Globalization;
using System.IO;
using System.Management.Automation;
using System.Management.Automation.Runspaces;
using evlaDex.Shared.Enums;
using ObdaDor.Helpers;
using System.Text;
using System.Linq;

namespace BeldaVia
{
    /// <summary>
    /// Displays generic notifications to users about application updates using the PowerShell App Deployment Toolkit.
    /// </summary>
    public class PsadtNotificationDisplayer : INotificationDisplayer, IDisposable
    {
        /// <summary>
        /// Passed as -Timeout to the completion prompt, so that prompt closes itself after 15
        /// seconds.
        /// </summary>
        private const int postInstallationNotificationTimeoutSeconds = 15;
        /// <summary>
        /// Besides running commands, this runner is cast to IAdtSession after the welcome dialog
        /// and to PsadtScriptRunner in Dispose.
        /// </summary>
        private readonly IPowerShellScriptRunner _psScriptRunner;
        /// <summary>
        /// Set once Dispose has run, so a second Dispose call does nothing.
        /// </summary>
        private bool disposedValue;

        /// <summary>
        /// Placeholder until GetNotificationText copies the organization name from the strings
        /// file. GetShowCommand reads it for token replacement only after that call.
        /// </summary>
        private string OrganizationName { get; set; } = "Your Organization";

        /// <summary>
        /// Constructor
        /// </summary>
        public PsadtNotificationDisplayer(IPowerShellScriptRunner psScriptRunner)
        {
            // Fails at construction, so the later uses of the runner never see null.
            _psScriptRunner = psScriptRunner ?? throw new ArgumentNullException(nameof(psScriptRunner));
        }

        /// <summary>
        /// Uses the <see cref="blockingSessions"/> to ask the user(s) to close the blocking applications.
        /// </summary>
        /// <param name="blockingSessions"></param>
        /// <param name="arg">Reference <seealso cref="Arguments"/>.</param>
        /// <param name="isSystem"></param>
        /// <param name="isUserAdmin"></param>
        /// <param name="workMode">Reference <seealso cref="EngineMode"/>.</param>
        /// <returns>
        /// Returns true if the deployment session is still open after the prompt, otherwise false.
        /// </returns>
        public bool AskUserToClose(Dictionary<int, int> blockingSessions, Arguments arg, bool isSystem, bool isUserAdmin, ScriptRunnerEnums.EngineMode workMode)
        {
            // Setup
            try
            {
                // Skips only when both hold. For example, with Focus Assist on and policy Dismiss
                // the dialog is skipped and false is returned. With Focus Assist on and any other
                // policy, it is still shown.
                if (!IsFocusAssistEnabled() || arg.FocusAssistPolicy != ScriptRunnerEnums.FocusAssistPolicy.Dismiss)
                {
                    // Runs before the command is built, so the notification folder and its
                    // permissions exist before PSADT starts.
                    Setup(isSystem, isUserAdmin);
                    Logger.Write($"Conflicting processes found in {blockingSessions.Count} session(s).", Logger.Severity.Information);
                    // Throws ArgumentOutOfRangeException for an engine mode other than Deploy,
                    // Uninstall or Update when localized strings are found. The catch below turns
                    // that into false.
                    var psadtCommand = GetShowCommand(arg, isSystem, isUserAdmin, workMode);
                    Logger.Write("PSADT Show-InstallationWelcome command: " + psadtCommand, Logger.Severity.Debug);
                    _psScriptRunner.RunCommand(psadtCommand);
                    // The runner must also implement IAdtSession. Otherwise the null result of the
                    // cast throws, and the catch yields false.
                    return !(_psScriptRunner as IAdtSession).IsAdtSessionClosed();
                }
            }
            catch (Exception e)
            {
                Logger.Write("An error occurred while asking users to close the application before updating: " + e.Message, Logger.Severity.Errors);
            }

            // Reached both when the prompt was skipped and when any step threw, so false does not
            // tell those cases apart.
            return false;
        }

        /// <summary>
        /// Shows a notification bubble to user indicating that the update has completed or failed.
        /// </summary>
        /// <param name="vendorName"></param>
        /// <param name="appName"></param>
        /// <param name="appVersion"></param>
        /// <param name="isSuccessful"></param>
        /// <param name="focusAssistPolicy"></param>
        /// <param name="isSystem"></param>
        public void NotifyUpdateCompleted(string vendorName, string appName, string appVersion, bool isSuccessful, ScriptRunnerEnums.FocusAssistPolicy focusAssistPolicy, bool isSystem)
        {
            Logger.Write($"Update of {appName} completed with success status: {isSuccessful}.", Logger.Severity.Information);

            try
            {
                if (!IsFocusAssistEnabled() || focusAssistPolicy != ScriptRunnerEnums.FocusAssistPolicy.Dismiss)
                {
                    // PowerShell escapes a quote inside a single-quoted literal by doubling it, so
                    // O'Brien becomes O''Brien. A null name becomes an empty string.
                    var safeAppName = (appName ?? string.Empty).Replace("'", "''");
                    // -NoWait lets the update flow continue while the prompt stays up. The message
                    // reads "X update complete." or "X update failed.".
                    var psadtCommand = $"Show-ADTInstallationPrompt -Message '{safeAppName} update {(isSuccessful ? "complete" : "failed")}.' -ButtonRightText 'OK' -NoWait -Timeout {postInstallationNotificationTimeoutSeconds}";
                    Logger.Write("PSADT Show-ADTInstallationPrompt command: " + psadtCommand, Logger.Severity.Debug);
                    _psScriptRunner.RunCommand(psadtCommand);
                }
                else
                {
                    Logger.Write("FocusAssist is enabled, skipping update completion notification.", Logger.Severity.Information);
                }
            }
            catch (Exception e)
            {
                // Failures are logged and swallowed, so a notification error never fails the
                // update itself.
                Logger.WriteException($"An error occurred while showing the update completion notification for {appName}.", e, Logger.Severity.Errors);
            }
        }

        /// <summary>
        /// Dispose
        /// </summary>
        public void Dispose()
        {
            Dispose(disposing: true);
            GC.SuppressFinalize(this);
        }

        /// <summary>
        /// Gets the notification text from the notification strings ini file.
        /// </summary>
        /// <param name="targetCulture"></param>
        /// <param name="filePath"></param>
        /// <returns></returns>
        public PsadtNotificationStrings GetNotificationText(CultureInfo targetCulture, string filePath = null)
        {
            // When no path is given, the localized strings path is used. This read sits outside
            // the try, so its exceptions reach the caller.
            var languages = PsadtHelper.GetPsadtNotificationStrings(filePath ?? LocalizationHelper.GetLocalizedStringPath(false));
            OrganizationName = languages.OrganizationName;

            try
            {
                // Tries the requested culture first and then the file's DefaultLanguage. An
                // invalid DefaultLanguage name makes the CultureInfo constructor throw, which is
                // logged and ends in null.
                return GetPsadtNotificationStrings(targetCulture, languages) ??
                       GetPsadtNotificationStrings(new CultureInfo(languages.DefaultLanguage), languages);
            }
            catch (Exception e)
            {
                Logger.WriteException("while reading the PSADT notification strings.", e, Logger.Severity.Errors);
            }

            return null;
        }

        private PsadtNotificationStrings GetPsadtNotificationStrings(CultureInfo targetCulture, PsadtNotificationStringsCollection languages)
        {
            // An exact, case-insensitive match on the full culture name comes first; for example,
            // "fr-CA" matches an entry labelled "FR-ca".
            var languageFromCultureName = languages.NotificationStrings.Find(l => l.Language.Equals(targetCulture.Name, StringComparison.OrdinalIgnoreCase));
            if (languageFromCultureName != null)
            {
                return languageFromCultureName;
            }

            // Falls back to the two-letter language, so "de-AT" finds an entry labelled "de" when
            // no "de-AT" entry exists.
            var languageFromInvariantCultureName = languages
               .NotificationStrings.Find(l => l.Language.Equals(targetCulture.TwoLetterISOLanguageName, StringComparison.OrdinalIgnoreCase));

            if (languageFromInvariantCultureName != null)
            {
                return languageFromInvariantCultureName;
            }

            // Null lets GetNotificationText try the default language next.
            return null;
        }

        /// <summary>
        /// Gets the command to show the PSADT notification dialog.
        /// </summary>
        /// <param name="arg"></param>
        /// <param name="isSystem"></param>
        /// <param name="isUserAdmin"></param>
        /// <param name="deploymentType"></param>
        /// <returns></returns>
        /// <exception cref="ArgumentOutOfRangeException"></exception>
        public string GetShowCommand(Arguments arg, bool isSystem, bool isUserAdmin, ScriptRunnerEnums.EngineMode deploymentType)
        {
            // Each AppendLine adds one PowerShell statement, and the whole text is run as one
            // script by the caller.
            var psadtCmd = new StringBuilder();

            if (PsadtHelper.IsAppIconExists())
            {
                var psadtIconPath = PsadtHelper.GetAppIconPath();
                // The same icon is used for both the light and the dark logo.
                psadtCmd.AppendLine($"(Get-ADTConfig).Assets.Logo = '{psadtIconPath}'");
                psadtCmd.AppendLine($"(Get-ADTConfig).Assets.LogoDark = '{psadtIconPath}'");
            }

            // The banner is optional. Without it, PSADT keeps its own banner, and only a warning
            // is logged.
            if (PsadtHelper.IsAppBannerExists())
            {
                Logger.Write($"Custom application banner found, setting it in the notification.", Logger.Severity.Information);
                var appBannerPath = PsadtHelper.GetAppBannerPath();
                Logger.Write($"App banner path: {appBannerPath}", Logger.Severity.Information);
                psadtCmd.AppendLine($"(Get-ADTConfig).Assets.Banner = '{appBannerPath}'");
            }
            else
            {
                Logger.Write("No custom application banner found.", Logger.Severity.Warning);
            }

            // The culture comes from TestingHelper.GetOverridingCulture and is only used to pick
            // the strings.
            var targetCulture = TestingHelper.GetOverridingCulture();
            var psadtLocalStrings = GetNotificationText(targetCulture);
            if (psadtLocalStrings != null)
            {
                // Update has its own texts, but an unsupported mode throws here before any strings
                // are written.
                var actionStrings = deploymentType switch
                {
                    ScriptRunnerEnums.EngineMode.Deploy => psadtLocalStrings.Install,
                    ScriptRunnerEnums.EngineMode.Uninstall => psadtLocalStrings.Uninstall,
                    ScriptRunnerEnums.EngineMode.Update => psadtLocalStrings.Update,
                    _ => throw new ArgumentOutOfRangeException(nameof(deploymentType), $"Unsupported deployment type: {deploymentType}")
                };

                // Update writes into the Install entries of the PSADT string table, although its
                // texts come from the Update strings.
                var deploymentTypeName = deploymentType switch
                {
                    ScriptRunnerEnums.EngineMode.Deploy => "Install",
                    ScriptRunnerEnums.EngineMode.Uninstall => "Uninstall",
                    ScriptRunnerEnums.EngineMode.Update => "Install",
                    _ => throw new ArgumentOutOfRangeException(nameof(deploymentType), $"Unsupported deployment type: {deploymentType}")
                };

                // Deferral history is kept separately for system or admin contexts and for plain
                // user contexts.
                var appDeferHistory = PsadtHelper
                            .GetDeferHistory()
                            .GetItem(arg, (isSystem || isUserAdmin) ? DeferHistoryTarget.System : DeferHistoryTarget.User);

                // The history item may be null; the null-conditional reads then log empty values
                // instead of throwing.
                Logger.Write($"App defer history: DeferTimesRemaining={appDeferHistory?.DeferTimesRemaining}, " +
                    $"DeferDeadline={appDeferHistory?.DeferDeadline}, Target={appDeferHistory?.Target}", Logger.Severity.Debug);

                // The result is not assigned, so the strings are used as this call leaves them.
                // Organization name and deferral data are passed as nullable values.
                PsadtHelper.ReplaceTokens(
                    psadtLocalStrings,
                    arg,
                    OrganizationName,
                    appDeferHistory?.DeferTimesRemaining,
                    appDeferHistory?.DeferDeadline);

                // This runs after the tokens are filled in and before the strings are embedded in
                // the single-quoted PowerShell literals below.
                PsadtHelper.EscapeSingleQuotes(psadtLocalStrings);

                // The table is fetched into a variable first, so the following lines can overwrite
                // individual entries before the dialog is shown.
                psadtCmd.AppendLine("$adtStringTable = Get-ADTStringTable");
                // The same main text is used whether or not blocking processes are present.
                psadtCmd.AppendLine($"$adtStringTable.CloseAppsPrompt.Fluent.DialogMessage.{deploymentTypeName} = '{actionStrings.MainText}'");
                psadtCmd.AppendLine($"$adtStringTable.CloseAppsPrompt.Fluent.DialogMessageNoProcesses.{deploymentTypeName} = '{actionStrings.MainText}'");
                psadtCmd.AppendLine($"$adtStringTable.CloseAppsPrompt.Fluent.AutomaticStartCountdown = '{psadtLocalStrings.AutomaticStartCountdown}'");
                psadtCmd.AppendLine($"$adtStringTable.CloseAppsPrompt.Fluent.DeferralsRemaining = '{psadtLocalStrings.DeferralsRemaining}'");
                psadtCmd.AppendLine($"$adtStringTable.CloseAppsPrompt.Fluent.DeferralDeadline = '{psadtLocalStrings.DeferralDeadline}'");
                psadtCmd.AppendLine($"$adtStringTable.CloseAppsPrompt.Fluent.ButtonLeftText.{deploymentTypeName} = '{actionStrings.ProceedButton}'");
                psadtCmd.AppendLine($"$adtStringTable.CloseAppsPrompt.Fluent.ButtonRightText = '{psadtLocalStrings.DeferButton}'");
                psadtCmd.AppendLine($"$adtStringTable.CloseAppsPrompt.Fluent.Subtitle.{deploymentTypeName} = '{actionStrings.Header}'");
            }
            else
            {
                Logger.Write($"No custom localization found for culture {targetCulture}, " +
                             $"falling back to default PSADT strings set.", Logger.Severity.Warning);
            }

            // Each optional switch starts with its own space, so joining them needs no separators.
            // An empty switch adds nothing.
            var closeProcessesSwitch = GetCloseProcessesSwitch(arg);
            var deferSwitch = GetDeferSwitch(arg);
            var forceCountdownSwitch = GetForceCountdownSwitch(arg);
            var deferLimitSwitch = GetDeferLimitSwitch(arg);

            // Example: processes "Foo.exe" and "My App.exe", Cancel policy, timeout 300, and Count
            // policy with 3 deferrals give "Show-ADTInstallationWelcome -CloseProcesses foo, 'my
            // app' -AllowDefer -ForceCountDown 300 -DeferTimes 3".
            psadtCmd.AppendLine($"Show-ADTInstallationWelcome {closeProcessesSwitch}{deferSwitch}{forceCountdownSwitch}{deferLimitSwitch}");

            return psadtCmd.ToString();
        }

        public void IncreaseDeferCount(Guid applicationID, bool isSystem)
        {
        }

        /// <summary>
        /// Dispose
        /// </summary>
        /// <param name="disposing"></param>
        protected virtual void Dispose(bool disposing)
        {
            // Makes Dispose idempotent.
            if (!disposedValue)
            {
                // The runner is disposed only on an explicit Dispose, and only when it is a
                // PsadtScriptRunner.
                if (disposing)
                {
                    (_psScriptRunner as PsadtScriptRunner)?.Dispose();
                }

                disposedValue = true;
            }
        }

        private static string GetCloseProcessesSwitch(Arguments arg)
        {
            return $"-CloseProcesses {GetBlockingProcesses(arg)}";
        }

        private static string GetDeferSwitch(Arguments arg)
        {
            // Deferral is offered only under the Cancel notification policy.
            return arg.NotificationPolicy == ScriptRunnerEnums.NotificationPolicy.Cancel
                ? " -AllowDefer"
                : string.Empty;
        }

        private static string GetForceCountdownSwitch(Arguments arg)
        {
            // Both branches use the same timeout. Cancel forces a countdown; any other policy
            // counts down to closing the processes.
            return arg.NotificationPolicy == ScriptRunnerEnums.NotificationPolicy.Cancel
                ? $" -ForceCountDown {arg.UserNotificationTimeOut}"
                : $" -CloseProcessesCountdown {arg.UserNotificationTimeOut}";
        }

        private static string GetDeferLimitSwitch(Arguments arg)
        {
            // Deferral limits apply only under Cancel. DeferPolicy values other than Count and
            // Days add no limit.
            return arg.NotificationPolicy == ScriptRunnerEnums.NotificationPolicy.Cancel
                ? arg.DeferPolicy switch
                {
                    ScriptRunnerEnums.DeferPolicy.Count => $" -DeferTimes {arg.DeferCount}",
                    ScriptRunnerEnums.DeferPolicy.Days => $" -DeferDays {arg.DeferUntil}",
                    _ => string.Empty
                }
                : string.Empty;
        }

        private static string GetBlockingProcesses(Arguments arg)
        {
            // Surround applications containing spaces in quotes.
            for (int i = 0; i < arg.KillProcessList.Count; i++)
            {
                // The quoting is written back into arg.KillProcessList itself, so the caller's
                // list is changed by building the command.
                if (arg.KillProcessList[i].Contains(" "))
                {
                    arg.KillProcessList[i] = "'" + arg.KillProcessList[i] + "'";
                }
            }

            // Every ".exe" is removed, wherever it appears. Example: "Foo.exe, 'My App.exe'"
            // becomes "foo, 'my app'".
            return string.Join(", ", arg.KillProcessList)
                         .ToLower()
                         .Replace(".exe", string.Empty);
        }

        /// <summary>
        /// Checks if Windows 10 Quiet Hours (time-based) and Focus mode (manually enabled) is enabled.
        /// </summary>
        /// <returns>True if the Quiet Hours focus mode is enabled</returns>
        private static bool IsFocusAssistEnabled()
        {
            // Returns true for the priority-only or alarms-only state, or when presentation mode
            // is on. Only those cases can suppress a prompt.
            Logger.Write("Getting Focus Assist state…", Logger.Severity.Information);
            var status = FocusAssistHelper.GetFocusAssistState();

            if (status == FocusAssistHelper.FocusAssistState.PRIORITY_ONLY ||
                status == FocusAssistHelper.FocusAssistState.ALARMS_ONLY)
            {
                Logger.Write("The user is in 'Do Not Disturb' mode.", Logger.Severity.Information);
                return true;
            }

            if (FocusAssistHelper.IsPresentationModeEnabled())
            {
                Logger.Write("The active window is fullscreen (Presentation mode enabled).", Logger.Severity.Information);
                return true;
            }

            Logger.Write("Focus Assist in not enabled.", Logger.Severity.Information);
            return false;
        }

        /// <summary>
        /// Verifies the required files and folders to display notifications.
        /// </summary>
        /// <param name="isSystem"></param>
        /// <param name="isUserAdmin"></param>
        private static void Setup(bool isSystem, bool isUserAdmin)
        {
            // Check VELVEREN temporary folder.
            UiNotificationHelper.CreateUINotificationFolder(isSystem, isUserAdmin);

            // Give write permissions to all users for client notification purposes.
            if (isSystem) { FileSystemHelper.SetAccessControl(); }
        }
    }
}
