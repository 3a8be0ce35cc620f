using System;
using System.Collections.Generic;
using System.Diagnostics;
using System.Globalization;
using System.IO;
using System.Linq;
using System.Windows;
using ObdaDor.Helpers;
using evlaDex.Shared.Enums;

namespace BeldaVia
{
    /// <summary>
    /// Shows PSADT prompts through a PowerShell runner that supports RunCommand and keeps an ADT
    /// session open. A deferral can be counted on the user's behalf when the prompt is suppressed.
    /// Disposing this object also disposes that runner.
    /// </summary>
    public class PsadtNotificationDisplayer : INotificationDisplayer, IDisposable
    {
        const int postInstallationNotificationTimeoutSeconds = 15;
        private readonly IPowerShellScriptRunner _psScriptRunner;
        private bool disposedValue;
        private readonly PsadtDeferHistory _psadtDeferHistory = new PsadtDeferHistory();
        private string OrganizationName { get; set; } = "Your Organization"; //Initialized with a default value to ensure it is never null

        public PsadtNotificationDisplayer(IPowerShellScriptRunner psScriptRunner)
        {
            _psScriptRunner = psScriptRunner ?? throw new ArgumentNullException(nameof(psScriptRunner));
            // Runs PowerShell while the object is being built. ClassicPsScriptRunner throws
            // NotSupportedException from RunCommand, so construction fails with that runner.
            DeferHistoryRegistryValueName = _psScriptRunner.RunCommand("$adtSession.InstallName").FirstOrDefault();
        }

        /// <summary>
        /// registry value name used to store defer history for the application.
        /// This is a "wildcard" or "stable" name that PSADT will use as the base for the registry value name.
        /// .e.g. "Mozilla_Firefox_ESR_102_8_1_0_EN_US".
        /// </summary>
        private string DeferHistoryRegistryValueName { get; set; }

        /// <summary>
        /// Asks the user to close the application before updating.
        /// </summary>
        /// <param name="blockingSessions"></param>
        /// <param name="arg"></param>
        /// <param name="isSystem"></param>
        /// <param name="isUserAdmin"></param>
        /// <param name="workMode"></param>
        /// <returns>
        /// True if the user decided to proceed with the update or the update deadline has passed.
        /// </returns>
        public bool AskUserToClose(
            Dictionary<int, int> blockingSessions,
            Arguments arg, bool isSystem,
            bool isUserAdmin,
            ScriptRunnerEnums.EngineMode workMode)
        {
            try
            {
                // Evaluated before any branch. When no history exists for the target, it also
                // writes an initial defer history entry, which the count decrease below then works
                // on.
                var isLastChance = IsLastChance(arg, isSystem || isUserAdmin);
                // Always show the prompt when:
                // - Focus Assist is NOT enabled, or
                // - Focus Assist IS enabled AND policy is ShowEvenInFocusAssist AND it's the last chance to defer, or
                // - policy is ShowAlways.
                if (!IsFocusAssistEnabled() ||
                     (arg.FocusAssistPolicy == ScriptRunnerEnums.FocusAssistPolicy.ShowIfLastChance && isLastChance) ||
                      arg.FocusAssistPolicy == ScriptRunnerEnums.FocusAssistPolicy.ShowNotification)
                {
                    // The UI notification folder has to exist before the prompt command runs.
                    Setup(isSystem, isUserAdmin);
                    Logger.Write($"Conflicting processes found in {blockingSessions.Count} session(s).", Logger.Severity.Information);
                    var psCommand = GetShowCommand(arg, isSystem, isUserAdmin, workMode);
                    Logger.Write($"PSADT Show-InstallationWelcome command: {psCommand}", Logger.Severity.Debug);
                    _psScriptRunner.RunCommand(psCommand);
                    // The runner must also implement IAdtSession. If it doesn't, the cast throws,
                    // the outer catch logs it and the method returns false.
                    return !((IAdtSession)_psScriptRunner).IsAdtSessionClosed();
                }
                // This condition prevents decreasing the defer count when the user is asked to close the application
                // even if they set the VELVEREN notification policy to "Silent".
                // This senario occurs when the defer deadline is reached but the user hasn't deferred the update.
                else if (!isLastChance && arg.DeferPolicy == ScriptRunnerEnums.DeferPolicy.Count)
                {
                    try
                    {
                        Logger.Write($"Notification deferred on behalf of the user. Decreasing remaining deferral count.", Logger.Severity.Information);
                        PsadtDeferHistory.DecreaseDeferCount(arg, this.DeferHistoryRegistryValueName, (isSystem || isUserAdmin) ? DeferHistoryTarget.Machine : DeferHistoryTarget.User);
                        // 1602 is the Windows Installer code for an installation cancelled by the
                        // user.
                        _psScriptRunner.RunCommand("$adtSession.SetExitCode(1602)"); //Overriding adtSession.SetExitCode() for the current session as it will be reset to 0 in any subsequent PSADT session.
                    }
                    catch (Exception e)
                    {
                        Logger.WriteException("while decreasing defer count on behalf of the user.", e, Logger.Severity.Errors);
                    }
                }
            }
            catch (Exception ex)
            {
                Logger.Write($"An error occurred while asking users to close the application before updating: {ex.Message}", Logger.Severity.Errors);
            }
            // Reached when the prompt is suppressed or anything throws, so the caller treats both
            // cases as not proceeding.
            return false;
        }

        /// <inheritdoc/>
        public void NotifyUpdateCompleted(string vendorName,
                                          string appName,
                                          string appVersion,
                                          bool isSuccessful,
                                          ScriptRunnerEnums.FocusAssistPolicy focusAssistPolicy,
                                          bool isSystem)
        {
            Logger.Write($"Update of {appName} completed with success status: {isSuccessful}.", Logger.Severity.Information);
            try
            {
                // Unlike AskUserToClose, any non-default policy shows this notification even in
                // Focus Assist.
                if (!IsFocusAssistEnabled() || focusAssistPolicy != default(ScriptRunnerEnums.FocusAssistPolicy))
                {
                    // -NoWait keeps the prompt from blocking the caller. The prompt closes by
                    // itself after postInstallationNotificationTimeoutSeconds.
                    string psCommand =
                        $"Show-ADTInstallationPrompt -Message \"{EscapeForDoubleQuotes(appName)} update {(isSuccessful ? "complete" : "failed")}.\" -ButtonRightText 'OK' -NoWait -Timeout {postInstallationNotificationTimeoutSeconds}";
                    Logger.Write($"PSADT Show-ADTInstallationPrompt command: {psCommand}", Logger.Severity.Debug);
                    _psScriptRunner.RunCommand(psCommand);
                }
                else
                {
                    Logger.Write($"FocusAssist is enabled, skipping update completion notification.", Logger.Severity.Information);
                }
            }
            catch (Exception ex)
            {
                Logger.WriteException("An error occurred while showing the update completion notification for " + appName + ".", ex, Logger.Severity.Errors);
            }
        }

        /// <inheritdoc />
        public void Dispose()
        {
            // Do not change this code. Put cleanup code in 'Dispose(bool disposing)' method
            Dispose(disposing: true);
            GC.SuppressFinalize(this);
        }

        public PsadtNotificationStrings GetNotificationText(CultureInfo targetCulture, string filePath = null)
        {
            PsadtNotificationStringsCollection strings =
                PsadtHelper.GetPsadtNotificationStrings(
                        filePath ?? LocalizationHelper.GetLocalizedStringPath(false));

            // Set before the lookup so the organization name is stored even if the lookup fails.
            // GetShowCommand reads it right after this call.
            OrganizationName = strings.OrganizationName; //Stores the organization name to use it inside the defer history registry key
            // Only the lookup is guarded; an exception while loading the file propagates to the
            // caller. An invalid DefaultLanguage throws here, and the method then returns null.
            try
            {
                //Get the "best match"
                return GetPsadtNotificationStrings(targetCulture, strings)
                       //Fallback to default language
                       ?? GetPsadtNotificationStrings(new CultureInfo(strings.DefaultLanguage), strings);
            }
            catch (Exception exception)
            {
                Logger.WriteException("while reading the PSADT notification strings.", exception, Logger.Severity.Errors);
            }

            return null;
        }

        /// <summary>
        /// Matches the full culture name first, then the two-letter language code. For de-AT an
        /// entry "de-AT" wins, else "de". Returns null if neither exists.
        /// </summary>
        private PsadtNotificationStrings GetPsadtNotificationStrings(CultureInfo targetCulture, PsadtNotificationStringsCollection languages)
        {
            //1. Look for "target language" e.g. "en-US"
            PsadtNotificationStrings local = languages.NotificationStrings.Find(l => l.Language.Equals(targetCulture.Name, StringComparison.OrdinalIgnoreCase));
            if (local != null)
                return local;
            //2. Looking for "target language" e.g. "en"
            PsadtNotificationStrings language = languages.NotificationStrings.Find(l => l.Language.Equals(targetCulture.TwoLetterISOLanguageName, StringComparison.OrdinalIgnoreCase));
            if (language != null)
                return language;

            //If not found
            return null;
        }


        /// <summary>
        /// Generates a multi-line command string to execute PowerShell App Deployment Toolkit (PSADT)
        /// with parameters corresponding to the provided settings of a ScriptRunner application update.
        /// </summary>
        public string GetShowCommand(
            Arguments arg,
            bool isSystem,
            bool isUserAdmin,
            ScriptRunnerEnums.EngineMode deploymentType)
        {
            // Builds one script. The asset and string table lines must come before the final
            // Show-ADTInstallationWelcome line so they are in place when it runs.
            var psCommand = new System.Text.StringBuilder();

            // 1. Icons and banners
            if (PsadtHelper.IsAppIconExists())
            {
                var updatedIconPath = PsadtHelper.GetAppIconPath();
                psCommand.AppendLine($"(Get-ADTConfig).Assets.Logo = '{EscapeForSingleQuotes(updatedIconPath)}'");
                psCommand.AppendLine($"(Get-ADTConfig).Assets.LogoDark = '{EscapeForSingleQuotes(updatedIconPath)}'"); // Use the same icon for both light and dark themes
            }
            if (PsadtHelper.IsAppBannerExists())
            {
                Logger.Write("Custom application banner found, setting it in the notification.", Logger.Severity.Information);
                var updatedBannerPath = PsadtHelper.GetAppBannerPath();
                Logger.Write($"App banner path: {updatedBannerPath}", Logger.Severity.Information);
                psCommand.AppendLine($"(Get-ADTConfig).Assets.Banner = '{EscapeForSingleQuotes(updatedBannerPath)}'");
            }
            else
            {
                Logger.Write("No custom application banner found.", Logger.Severity.Warning);
            }
            // 2. Determine the UI language to use with PSADT
            var overridingCulture = TestingHelper.GetOverridingCulture();
            CultureInfo targetCulture;
            // In system context this process's UI culture is not the signed-in user's, so the
            // user's locale is read from PSADT.
            if (isSystem)
                targetCulture = overridingCulture ?? GetUserLocaleCulture();
            else
                targetCulture = overridingCulture ?? CultureInfo.CurrentUICulture;
            Logger.Write($"Target culture for localization: {targetCulture}", Logger.Severity.Information);

            // 3. Replace PSADT Strings based on availability and active policies
            PsadtNotificationStrings text = GetNotificationText(targetCulture);
            // With no localized strings, PSADT keeps its own texts. Deferral tokens are then not
            // filled, and an unsupported deployment type does not throw.
            if (text != null)
            {
                var action = deploymentType switch
                {
                    ScriptRunnerEnums.EngineMode.AppInstallation => text.Install,
                    ScriptRunnerEnums.EngineMode.AppUninstallation => text.Uninstall,
                    ScriptRunnerEnums.EngineMode.UpdateInstallation => text.Update, // For PSADT, RallaTix is the same as Update
                    _ => throw new ArgumentOutOfRangeException(nameof(deploymentType), $"Unsupported deployment type: {deploymentType}")
                };
                var psadtDeploymentType = deploymentType switch
                {
                    ScriptRunnerEnums.EngineMode.AppInstallation => "Install",
                    ScriptRunnerEnums.EngineMode.AppUninstallation => "Uninstall",
                    ScriptRunnerEnums.EngineMode.UpdateInstallation => "Install", // For PSADT, RallaTix is the same as Install
                    _ => throw new ArgumentOutOfRangeException(nameof(deploymentType), $"Unsupported deployment type: {deploymentType}")
                };
                // Get defer history item from registry if any and modify its DeferHistory value
                var deferTarget = (isSystem || isUserAdmin) ? DeferHistoryTarget.Machine : DeferHistoryTarget.User; // Treating admin users as 'NT AUTHORITY\SYSTEM' so ask them to close or asking users in general
                // With no stored entry, an item built from arg still gives the tokens deferral
                // values for the first prompt.
                DeferHistoryItem deferHistoryItem = _psadtDeferHistory.GetItem(DeferHistoryRegistryValueName, deferTarget)
                                                         ?? PsadtDeferHistory.GetNewDeferHistoryItem(arg, DeferHistoryRegistryValueName, deferTarget);
                Logger.Write($"App defer history: DeferTimesRemaining={deferHistoryItem?.DeferTimesRemaining}, DeferDeadline={deferHistoryItem?.DeferDeadline}, Target={deferHistoryItem?.Target}", Logger.Severity.Debug);
                PsadtHelper.ReplaceTokens(text, arg,
                                       OrganizationName,
                                       deferHistoryItem?.DeferTimesRemaining,
                                       deferHistoryItem?.DeferDeadline);
                // Doubles single quotes in place, the filled-in values' too, so each value can sit
                // inside the single-quoted literals below.
                PsadtHelper.EscapeSingleQuotes(text);

                psCommand.AppendLine("$adtStringTable = Get-ADTStringTable");
                // The same main text is used whether or not blocking processes are running.
                psCommand.AppendLine($"$adtStringTable.CloseAppsPrompt.Fluent.DialogMessage.{psadtDeploymentType} = '{action.MainText}'");
                psCommand.AppendLine($"$adtStringTable.CloseAppsPrompt.Fluent.DialogMessageNoProcesses.{psadtDeploymentType} = '{action.MainText}'");
                psCommand.AppendLine($"$adtStringTable.CloseAppsPrompt.Fluent.AutomaticStartCountdown = '{text.AutomaticStartCountdown}'");
                psCommand.AppendLine($"$adtStringTable.CloseAppsPrompt.Fluent.DeferralsRemaining = '{text.DeferralsRemaining}'");
                psCommand.AppendLine($"$adtStringTable.CloseAppsPrompt.Fluent.DeferralDeadline = '{text.DeferralDeadline}'");
                psCommand.AppendLine($"$adtStringTable.CloseAppsPrompt.Fluent.ButtonLeftText.{psadtDeploymentType} = '{action.ProceedButton}'");
                psCommand.AppendLine($"$adtStringTable.CloseAppsPrompt.Fluent.ButtonRightText = '{text.DeferButton}'");
                psCommand.AppendLine($"$adtStringTable.CloseAppsPrompt.Fluent.Subtitle.{psadtDeploymentType} = '{action.Header}'");
            }
            else
            {
                Logger.Write($"No custom localization found for culture {targetCulture}, " +
                             $"falling back to default PSADT strings set.", Logger.Severity.Warning);
            }

            // 4. Assemble Show-InstallationWelcome PSADT command based on active policies and update settings
            var closeProcessesSwitch = GetCloseProcessesSwitch(arg);
            var deferSwitch = GetDeferSwitch(arg);
            var forceCountdownSwitch = GetForceCountdownSwitch(arg); //Sets optional or forced countdown for the prompt
            var deferLimitSwitch = GetDeferLimitSwitch(arg);

            psCommand.AppendLine(
                $"Show-ADTInstallationWelcome {closeProcessesSwitch}{deferSwitch}{forceCountdownSwitch}{deferLimitSwitch}");

            return psCommand.ToString();
        }

        /// <summary>
        /// This function is used to obtain the user's locale from PSADT in the scenario where the script is run in system context.
        /// </summary>
        /// <returns></returns>
        private CultureInfo GetUserLocaleCulture()
        {
            try
            {
                // This script reads the language name held by the PSADT PowerShell module, unless it is already defined in the session.
                // Returns like: en-US
                var psCommand =
                    "if (!(Get-Variable -Name RunAsActiveUserLocale -ErrorAction Ignore)) { $RunAsActiveUserLocale = & (Get-Module PSAppDeployToolkit) { $script:ADT.Language.Name } }\r\n$RunAsActiveUserLocale";
                string psOutput = _psScriptRunner.RunCommand(psCommand).FirstOrDefault();
                Logger.Write($"User locale obtained from PSADT: {psOutput}", Logger.Severity.Information);
                // Empty output gives null, so this throws and the catch falls back to
                // CurrentCulture.
                return new CultureInfo(psOutput);
            }
            catch (Exception e)
            {
                Logger.WriteException("getting user locale culture.", e, Logger.Severity.Errors);
            }

            return CultureInfo.CurrentCulture;
        }

        /// <summary>
        /// Not supported for PSADT notifications; does nothing.
        /// </summary>
        /// <param name="applicationID"></param>
        /// <param name="isSystem"></param>
        public void IncreaseDeferCount(Guid applicationID, bool isSystem)
        {
        }

        /// <summary>
        /// Runs once. Only a PsadtScriptRunner is disposed, which ends its PSADT session; other
        /// runner types are left as they are.
        /// </summary>
        protected virtual void Dispose(bool disposing)
        {
            if (!disposedValue)
            {
                if (disposing)
                {
                    // Dispose managed state (managed objects).
                    (_psScriptRunner as PsadtScriptRunner)?.Dispose(); // Ensure PSADT session is closed
                }

                disposedValue = true;
            }
        }

        #region Balloon Notification helper Functions

        /// <summary>
        /// Builds the '-CloseProcesses' switch of the PSADT command from the blocking processes of the provided arguments.
        /// </summary>
        private static string GetCloseProcessesSwitch(Arguments arg)
        {
            return $"-CloseProcesses {GetBlockingProcesses(arg)}";
        }

        /// <summary>
        /// Builds the '-AllowDefer' switch of the PSADT command based on the provided arguments.
        /// </summary>
        /// <param name="arg">
        /// The arguments containing the notification policy and deferral settings.
        /// </param>
        /// <returns>
        /// A string representing the '-AllowDefer' switch value to be appended to the PSADT command.
        /// Returns an empty string if deferrals are not permitted.
        /// </returns>
        private static string GetDeferSwitch(Arguments arg)
        {
            // Deferral is offered only under the Normal notification policy.
            if (arg.NotificationPolicy == ScriptRunnerEnums.NotificationPolicy.AllowDefer)
                return " -AllowDefer";
            return string.Empty;
        }

        /// <summary>
        /// Constructs the value to the '-ForceCountDown' or "-CloseProcessesCountDown" switch to be appended to a Show-InstallationWelcome PSADT command.
        /// Semantically, a countdown without a defer history in the Show-InstallationWelcome prompt means that
        /// if the countdown expires, the prompt will close the blocking application(s) and proceed with the update process.
        /// If no countdown is specified, PSADT will not perform any action after the countdown is finished (note, the countdown is always visible in the PSADT prompt).
        /// Read more: <see href="https://psappdeploytoolkit.com/docs/reference/functions/Show-ADTInstallationWelcome"/>
        /// </summary>
        /// <see href="https://psappdeploytoolkit.com/docs/reference/functions/Show-ADTInstallationWelcome"/>
        private static string GetForceCountdownSwitch(Arguments arg)
        {
            // When force countdown is enabled, the prompt will close the blocking application(s) and proceed with the update process after the countdown expires.
            if ((arg.NotificationPolicy == ScriptRunnerEnums.NotificationPolicy.AllowDefer))
            {
                return $" -ForceCountDown {arg.UserNotificationTimeOut}";
            }
            // This does not make a semantical difference to what PSADT does when the timeout expires. It only changes the behavior of the FE balloon to automatically go away after the -CloseProcessesCountdown seconds.
            return $" -CloseProcessesCountdown {arg.UserNotificationTimeOut}";
        }

        /// <summary>
        /// Determines the '-DeferTimes' or '-DeferDays' value to be appended to a Show-InstallationWelcome PSADT command based on the defer policy.
        /// </summary>
        /// <param name="arg">The argument object containing update settings.</param>
        /// <returns>
        /// A formatted string for the PSADT command indicating the defer limit,
        /// either in days or times, depending on the defer policy configuration.
        /// Returns an empty string if there is no defer limit.
        /// </returns>
        private static string GetDeferLimitSwitch(Arguments arg)
        {
            if (arg.NotificationPolicy == ScriptRunnerEnums.NotificationPolicy.AllowDefer)
            {
                // With DeferPolicy None or any other value, no defer limit switch is added.
                string deferSwitchFlag =
                    arg.DeferPolicy switch
                    {
                        ScriptRunnerEnums.DeferPolicy.Count => $" -DeferTimes {arg.DeferCount}",
                        ScriptRunnerEnums.DeferPolicy.Deadline => $" -DeferDays {arg.DeferUntil}",
                        _ => string.Empty //ScriptRunnerEnums.DeferPolicy.None
                    };
                return deferSwitchFlag;
            }

            return string.Empty;
        }

        /// <summary>
        /// Retrieves the list of blocking processes from the provided arguments as a comma-separated string in lowercase, excluding any ".exe" extensions.
        /// </summary>
        private static string GetBlockingProcesses(Arguments arg)
        {
            // Names containing spaces are wrapped in single quotes so PowerShell reads each one as
            // a single array element. ["Chrome.exe", "My App.exe"] becomes "chrome, 'my app'".
            for (int i = 0; i < arg.KillProcessList.Count; i++)
            {
                if (arg.KillProcessList[i].Contains(" "))
                    arg.KillProcessList[i] = "'" + arg.KillProcessList[i] + "'";
            }

            return string.Join(", ", arg.KillProcessList)
                .ToLower()
                .Replace(".exe", string.Empty);
        }

        private static string EscapeForSingleQuotes(object value)
        {
            // Inside a PowerShell single-quoted string the only escape is a doubled quote. A null
            // value becomes an empty string.
            return Convert.ToString(value)?.Replace("'", "''");
        }

        private static string EscapeForDoubleQuotes(string value)
        {
            // Backticks are escaped first so the backticks added for " and $ are not doubled
            // again. Null stays null.
            return value?.Replace("`", "``").Replace("\"", "`\"").Replace("$", "`$");
        }
        #endregion

        #region Last chance to defer helper functions
        /// <returns>
        /// True if the user is in a Do Not Disturb state (priority only or alarms only) or presentation mode is enabled.
        /// </returns>
        private static bool IsFocusAssistEnabled()
        {
            Logger.Write("Getting Focus Assist state…", Logger.Severity.Information);
            FocusAssistHelper.FocusAssistState currentState = FocusAssistHelper.GetFocusAssistState();
            // State is read fresh on every call. Priority-only, alarms-only and a fullscreen
            // foreground window each count as enabled.
            if (currentState == FocusAssistHelper.FocusAssistState.PRIORITY_ONLY ||
                currentState == FocusAssistHelper.FocusAssistState.ALARMS_ONLY)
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

        /// <returns>True if no deferrals remain or the defer deadline has passed.</returns>
        private bool IsLastChance(Arguments arg, bool isSystem)
        {
            try
            {
                var target = isSystem ? DeferHistoryTarget.Machine : DeferHistoryTarget.User;
                var deferHistoryItem = _psadtDeferHistory.GetItem(DeferHistoryRegistryValueName, target);
                if (deferHistoryItem == null)
                {
                    Logger.Write("No defer history found for the application.", Logger.Severity.Information);
                    // If no defer history exists, create a new item
                    deferHistoryItem = _psadtDeferHistory.CreateInitialDeferHistoryItem(arg, DeferHistoryRegistryValueName,
                                                                                        isSystem ? DeferHistoryTarget.Machine : DeferHistoryTarget.User);
                }

                // Only the Normal policy can make this the last chance. A missing count or
                // deadline also yields false.
                if (arg.NotificationPolicy == ScriptRunnerEnums.NotificationPolicy.AllowDefer)
                {
                    if (arg.DeferPolicy == ScriptRunnerEnums.DeferPolicy.Count &&
                          deferHistoryItem.DeferTimesRemaining != null)
                    {
                        Logger.Write($"Defer times remaining: {deferHistoryItem.DeferTimesRemaining.Value}", Logger.Severity.Information);
                        // A count of zero or less means no deferral is left.
                        return deferHistoryItem.DeferTimesRemaining.Value <= 0;
                    }
                    if (arg.DeferPolicy == ScriptRunnerEnums.DeferPolicy.Deadline &&
                          deferHistoryItem.DeferDeadline != null)
                    {
                        Logger.Write($"Defer deadline: {deferHistoryItem.DeferDeadline.Value}, Current time: {DateTime.Now}", Logger.Severity.Information);
                        // Compared in local time. A deadline equal to now already counts as
                        // passed.
                        return DateTime.Now >= deferHistoryItem.DeferDeadline.Value;
                    }
                }
            }
            catch (Exception e)
            {
                Logger.WriteException("while getting PSADT defer history.", e, Logger.Severity.Errors);
            }
            // Errors count as not the last chance. Under ShowEvenInFocusAssist this keeps the
            // prompt hidden while Focus Assist is on.
            return false;
        }
        #endregion

        #region Logger and environment setup Helper Functions
        private static void Setup(bool isSystem, bool isUserAdmin)
        {
            //Create UINotification folder and files
            UiNotificationHelper.CreateUINotificationFolder(isSystem, isUserAdmin);

            // Access control is applied only in system context.
            if (isSystem)
            {
                // Apply access control permissions
                FileSystemHelper.SetAccessControl();
            }
        }
        #endregion
    }
}
