/*
 * Runs a borderless, topmost prompt in one user session that asks the user to close applications
 * that block an install, uninstall or update, or to snooze it. Load reads a per-session XML
 * settings file, applies the Focus Assist rule, picks localized strings for the mode, and fills
 * the controls. Shown starts a one-second timer and a stopwatch. Each tick rescans running
 * processes, closes the prompt when no blocking process remains or the timeout has passed, and
 * otherwise refreshes the countdown text. Every outcome goes through WriteResult, which stores the
 * code in NotificationResult and in a file named after the session.
 */
using System;
using System.Collections.Generic;
using System.ComponentModel;
using System.Diagnostics;
using System.Drawing;
using System.Globalization;
using System.IO;
using System.Linq;
using System.Threading;
using System.Threading.Tasks;
using System.Windows.Forms;
using System.Xml;
using System.Xml.Linq;
using evlaDex.Shared.Enums;
using evlaDex.Shared.Models;
using ObdaDor.Helpers;

namespace ObdaDor
{
    public partial class FrmUINotification : FrmBase
    {
        /// <summary>
        /// Starts as Undefined and changes only through WriteResult, so Load can read it after
        /// ReadSettings to detect a missing settings file even when the result folder does not
        /// exist.
        /// </summary>
        public ErrorCode NotificationResult { get; private set; } = ErrorCode.Undefined;
        /// <summary>
        /// Placeholder until the AppName setting is read; it is also the fallback entry in the
        /// conflicting-apps list.
        /// </summary>
        private string AppName { get; set; } = "*Application Name*";
        /// <summary>
        /// Holds lower-cased names, compared with lower-cased module file names such as "app.exe",
        /// so entries must include the file extension to match.
        /// </summary>
        private List<string> BlockingProcesses { get; } = new List<string>();
        /// <summary>
        /// Defaults to seven days from construction; a DeferUntil setting replaces it and the
        /// Deadline policy compares it with the current time.
        /// </summary>
        private DateTime DeferUntil { get; set; } = DateTime.Now.AddDays(7);
        /// <summary>
        /// Used only by the testing constructor; LoadLocalizedStrings copies it into
        /// InstallationMode when IsForTesting is set.
        /// </summary>
        private ScriptRunnerEnums.EngineMode ExpliciteIntent { get; set; } = ScriptRunnerEnums.EngineMode.UpdateInstallation;
        private ScriptRunnerEnums.EngineMode InstallationMode { get; set; } = ScriptRunnerEnums.EngineMode.UpdateInstallation;
        /// <summary>
        /// Starts as the UI culture's two-letter code; Load overwrites it with the culture the
        /// localized strings actually resolved to, so translations and the loaded text stay in one
        /// language.
        /// </summary>
        private string Language { get; set; } = Thread.CurrentThread.CurrentUICulture.TwoLetterISOLanguageName;
        private NotificationPolicy NotificationPolicy { get; } = new NotificationPolicy();
        /// <summary>
        /// Can be set twice: first by ReadSettings and then by LoadLocalizedStrings, which runs
        /// later and wins when the localization file gives a non-blank name.
        /// </summary>
        private string OrganizationName { get; set; } = "Your organization";

        /// <summary>
        /// The session id chooses which settings file is read, names the result file and limits the
        /// process scans to that session.
        /// </summary>
        public FrmUINotification(Int32 sessionId)
        {
            InitializeComponent();

            SessionId = sessionId;
        }

        // This constructor is only for localization testing purposes
        internal FrmUINotification(string expliciteLanguage, string expliciteIntent)
        {
            // Builds the form for checking translations: no settings-driven session is passed, so
            // the current process's session is used.
            InitializeComponent();

            // IsForTesting stops Focus Assist from cancelling the form and stops Timer_Tick from
            // closing it when nothing is blocking.
            IsForTesting = true;
            Language = expliciteLanguage;
            // EngineMode.AppInstallation stands for install here, matching InstallationModeShortName.
            ExpliciteIntent = expliciteIntent switch
            {
                "Install" => ScriptRunnerEnums.EngineMode.AppInstallation,
                "Uninstall" => ScriptRunnerEnums.EngineMode.AppUninstallation,
                _ => ScriptRunnerEnums.EngineMode.UpdateInstallation,
            };
            // Uses the current process's session so the scans and file names match the session the
            // test runs in.
            SessionId = Process.GetCurrentProcess().SessionId;
        }

        /// <summary>
        /// Snapshot of all processes on the machine, taken in SetupForm and replaced on every tick;
        /// the background scans in GetAllConflictingProcessName and IsBlockedByProcess both read
        /// it.
        /// </summary>
        private Process[] AllProcesses { get; set; }
        /// <summary>
        /// Gives an English word for the mode, used only in log messages; ClearStaledRegistryHooks
        /// gets its own label here, though the button text maps it to install.
        /// </summary>
        private string InstallationModeShortName
        {
            get
            {
                return InstallationMode switch
                {
                    ScriptRunnerEnums.EngineMode.AppInstallation => "Install",
                    ScriptRunnerEnums.EngineMode.AppUninstallation => "Uninstall",
                    ScriptRunnerEnums.EngineMode.ClearStaledRegistryHooks => "Registry Cleanup",
                    ScriptRunnerEnums.EngineMode.UpdateInstallation => "Update",
                    _ => "Unknown",
                };
            }
        }
        /// <summary>
        /// True when no further snooze is allowed: any policy other than AllowDefer, a Count policy
        /// with DeferCount at or below zero, or a Deadline policy whose DeferUntil has been
        /// reached. For example, AllowDefer with Count and DeferCount 0 gives true, and with
        /// DeferCount 2 gives false. Any other defer policy under AllowDefer gives false.
        /// </summary>
        private bool IsLastNotification
        {
            get
            {
                if (NotificationPolicy.Policy == ScriptRunnerEnums.NotificationPolicy.AllowDefer)
                {
                    if (NotificationPolicy.DeferPolicy.Policy == ScriptRunnerEnums.DeferPolicy.Count)
                    {
                        if (NotificationPolicy.DeferPolicy.DeferCount <= 0)
                        {
                            return true;
                        }
                    }
                    else if (NotificationPolicy.DeferPolicy.Policy == ScriptRunnerEnums.DeferPolicy.Deadline)
                    {
                        if (DeferUntil <= DateTime.Now)
                        {
                            return true;
                        }
                    }

                    return false;
                }
                return true;
            }
        }

        private DirectoryInfo NotificationResultFolder { get; set; }

        /// <summary>
        /// Whole seconds since the form was shown, truncated and capped at int.MaxValue so the cast
        /// cannot overflow; it stays 0 until Shown starts the stopwatch.
        /// </summary>
        private int RunningFor
        {
            get
            {
                return (int)Math.Min(int.MaxValue, _runningTime.Elapsed.TotalSeconds);
            }
        }

        /// <summary>
        /// Every file path and process filter in the form uses this value.
        /// </summary>
        private Int32 SessionId { get; set; }

        /// <summary>
        /// Expects args[1] to be a session id and args[2] onward to be process file names. For each
        /// name it finds matching processes in that session and asks each one, on its own task, to
        /// close its main window, then waits for all the tasks.
        /// </summary>
        public static void SendCloseMainWindow(string[] args)
        {
            List<Task> tasks = new List<Task>();
            try
            {
                // The filter is lazy and reruns for each name in the loop below; a non-numeric
                // args[1] makes int.Parse throw during enumeration, which the outer catch logs.
                IEnumerable<Process> processes = Process.GetProcesses().Where(p => p.SessionId == int.Parse(args[1]));
                for (int i = 2; i < args.Length; i++)
                {
                    foreach (Process p in processes)
                    {
                        try
                        {
                            // ResolveProcessName returns lower case and CompareTo is
                            // case-sensitive, so a name such as "App.EXE" in args never matches.
                            if (args[i].CompareTo(ResolveProcessName(p)) == 0)
                            {
                                UILogger.Write("Sending CloseMainWindow to process: " + args[i], UILogger.Severity.Information);
                                // One task per matching process, so a slow process does not delay
                                // requests to the others; per-process failures are caught and
                                // logged inside CloseProcess.
                                tasks.Add(Task.Factory.StartNew(() => CloseProcess(p)));
                            }
                        }
                        catch { }
                    }
                }

                try
                {
                    // Waits for every request before returning, so the caller gets back only after
                    // all close attempts have finished.
                    Task.WaitAll(tasks.ToArray());
                }
                catch (AggregateException aggregateException)
                {
                    // Writes one log line for each inner exception the wait collected.
                    for (int j = 0; j < aggregateException.InnerExceptions.Count; j++)
                    {
                        UILogger.Write($"Aggregate exception #{j}: {aggregateException.Message}", UILogger.Severity.Errors);
                    }
                }
                catch (Exception exception)
                {
                    UILogger.Write(exception.Message, UILogger.Severity.Errors);
                }
            }
            catch (Exception ex)
            {
                UILogger.Write("An error occurred while sending CloseMainWindow command: " + ex.Message, UILogger.Severity.Errors);
            }
        }

        /// <summary>
        /// Resolves to RallaTix\UINotification under the common application data folder; one result
        /// file per session is written there.
        /// </summary>
        internal static DirectoryInfo GetUINotificationResultFolder()
        {
            return new DirectoryInfo(Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.CommonApplicationData), "RallaTix", "UINotification"));
        }

        /// <summary>
        /// Records the outcome in memory first, then overwrites a file named after the session id.
        /// Its first line is the integer error code, followed by errMsg when one is given. If the
        /// folder does not exist, nothing is written and no error is logged; write failures are
        /// logged and not rethrown.
        /// </summary>
        internal void WriteResult(DirectoryInfo notificationResultFolder, Int32 sessionId, ErrorCode result, string errMsg = "")
        {
            NotificationResult = result;
            if (notificationResultFolder.Exists)
            {
                try
                {
                    using StreamWriter resultSw = new StreamWriter(Path.Combine(notificationResultFolder.FullName, sessionId.ToString()), false);
                    resultSw.WriteLine((int)result);
                    if (!string.IsNullOrEmpty(errMsg))
                    {
                        resultSw.Write(errMsg);
                    }
                }
                catch (Exception ex)
                {
                    UILogger.Write("Unable to write notification result: " + ex.Message, UILogger.Severity.Errors);
                }
            }
        }
        /// <summary>
        /// Runs on a worker task from SendCloseMainWindow; it only asks the window to close and
        /// does not wait for the process to exit.
        /// </summary>
        private static void CloseProcess(Process process)
        {
            try
            {
                // CloseMainWindow returns false when the process has no main window or the window
                // is disabled, which is logged as a rejection.
                if (process.CloseMainWindow())
                {
                    UILogger.Write("Successfully sent.", UILogger.Severity.Information);
                }
                else
                {
                    UILogger.Write("Command rejected.", UILogger.Severity.Information);
                }
            }
            catch (Exception ex)
            {
                UILogger.Write("An error occurred while sending CloseMainWindow to a process: " + process.ProcessName + ". " + ex.Message, UILogger.Severity.Errors);
            }
        }

        /// <summary>
        /// Gives the lower-cased module file name, or the process name plus ".exe" when the main
        /// module cannot be read. For example, "Teams" with an unreadable module becomes
        /// "teams.exe", the same form that ParseProcessList produces.
        /// </summary>
        private static string ResolveProcessName(Process process)
        {
            string processNameComp;
            try
            {
                // Reading MainModule can throw, for example for processes of another bitness or
                // with higher rights; the catch falls back to the name.
                processNameComp = process.MainModule.ModuleName;
            }
            catch
            {
                processNameComp = process.ProcessName + ".exe";
            }

            // Invariant lower case keeps the comparison the same whatever the user's culture.
            return processNameComp.ToLower(CultureInfo.InvariantCulture);
        }

        private void BtnCloseAndUpdate_Click(object sender, EventArgs e)
        {
            // Logs the click before acting; the actual result is written by CloseAndUpdate.
            UILogger.Write($"User in session: {SessionId} has clicked on Close And {InstallationModeShortName}", UILogger.Severity.Information);
            CloseAndUpdate();
        }

        private void BtnIgnore_Click(object sender, EventArgs e)
        {
            // Logs the click before acting; the actual result is written by SnoozeUpdate.
            UILogger.Write($"User in session: {SessionId} has clicked on Snooze {InstallationModeShortName}", UILogger.Severity.Information);
            SnoozeUpdate();
        }

        /// <summary>
        /// Writes CloseAndUpdate as the result before closing, so the result file exists by the
        /// time the form goes away.
        /// </summary>
        private void CloseAndUpdate()
        {
            UILogger.Write("Closing to " + InstallationModeShortName, UILogger.Severity.Information);

            WriteResult(NotificationResultFolder, SessionId, ErrorCode.CloseAndUpdate);
            Close();
        }

        /// <summary>
        /// Rebuilds the conflicting-apps list and all policy text; it runs once from SetupForm and
        /// again on every timer tick, so the countdown and list stay current.
        /// </summary>
        private async Task DisplayPolicyMessage()
        {
            List<string> allConflictingProcessName = await GetAllConflictingProcessName();

            // Skips the refresh while the user has the list open, and also when the number of
            // entries has not changed, so the selection does not jump on each tick.
            if ((!CmbBxConflictingApps.DroppedDown) && (CmbBxConflictingApps.Items.Count != allConflictingProcessName.Count))
            {
                CmbBxConflictingApps.Items.Clear();
                CmbBxConflictingApps.Items.AddRange(allConflictingProcessName.ToArray());

                if (CmbBxConflictingApps.Items.Count > 0)
                {
                    CmbBxConflictingApps.SelectedIndex = 0;
                }
            }

            // _intentStrings must already be chosen by Load, which happens before SetupForm calls
            // this.
            TxtBxPolicy.Text = ReplaceToken(_intentStrings.MainText);

            // The deferral line appears only while a snooze is still possible; these checks are
            // the opposite of the ones in IsLastNotification, so the two agree.
            if (NotificationPolicy.Policy == ScriptRunnerEnums.NotificationPolicy.AllowDefer)
            {
                if (NotificationPolicy.DeferPolicy.Policy == ScriptRunnerEnums.DeferPolicy.Count && NotificationPolicy.DeferPolicy.DeferCount > 0)
                {
                    TxtBxPolicyDeferCount.Text = ReplaceToken(_intentStrings.DeferralPolicyCount);
                    // Ensures a space before the default-action sentence that is appended further
                    // down.
                    if (!TxtBxPolicyDeferCount.Text.EndsWith(" "))
                    {
                        TxtBxPolicyDeferCount.Text = TxtBxPolicyDeferCount.Text + " ";
                    }
                }
                else if (NotificationPolicy.DeferPolicy.Policy == ScriptRunnerEnums.DeferPolicy.Deadline && DeferUntil > DateTime.Now)
                {
                    TxtBxPolicyDeferCount.Text = ReplaceToken(_intentStrings.DeferralPolicyDate);
                    if (!TxtBxPolicyDeferCount.Text.EndsWith(" "))
                    {
                        TxtBxPolicyDeferCount.Text = TxtBxPolicyDeferCount.Text + " ";
                    }
                }
                else
                {
                    TxtBxPolicyDeferCount.Text = string.Empty;
                }
            }
            else
            {
                TxtBxPolicyDeferCount.Text = string.Empty;
            }

            // Remaining seconds, never negative; for example TimeOut 300 and RunningFor 125 give
            // 175 seconds, shown as 2 minutes and 55 seconds.
            TimeSpan elapsed = new TimeSpan(0, 0, Math.Max(0, NotificationPolicy.TimeOut - RunningFor));
            string remainingTime = ToReadableString(elapsed);

            // The snooze wording appears only when snooze is the default and another deferral is
            // allowed; on the last notification the text always announces that the action will
            // proceed.
            if (NotificationPolicy.DeferPolicy.DefaultAction == ScriptRunnerEnums.DeferPolicyDefaultAction.Snooze && !IsLastNotification)
            {
                // This notification has a Defer/Snooze default action
                TxtBxPolicyDeferCount.Text += ReplaceToken(_intentStrings.DefaultActionDefer);
            }
            else
            {
                // This notification has a CloseAndUpdate default action
                TxtBxPolicyDeferCount.Text += ReplaceToken(_intentStrings.DefaultActionProceed);
            }

            // Two line breaks put the countdown on its own paragraph under the policy text.
            TxtBxPolicyDeferCount.Text += Environment.NewLine;
            TxtBxPolicyDeferCount.Text += Environment.NewLine;
            TxtBxPolicyDeferCount.Text += remainingTime;
        }

        /// <summary>
        /// Runs the setup steps in order: result folder, settings, Focus Assist, localization,
        /// intent strings, then SetupForm. Any step that ends the prompt writes a result first and
        /// then calls Application.Exit.
        /// </summary>
        private async void FrmUINotification_Load(object sender, EventArgs e)
        {
            UILogger.Write("Loading instance", UILogger.Severity.Information);

            // Must be set before ReadSettings, because ReadSettings writes SettingsFileMissing
            // through it.
            NotificationResultFolder = GetUINotificationResultFolder();

            try
            {
                // A malformed value makes Enum.Parse, int.Parse or DateTime.Parse throw; the catch
                // below records ErrorReadingSettings with the exception message and exits.
                ReadSettings();
                // ReadSettings has already written the result and requested exit, so loading stops
                // here.
                if (NotificationResult == ErrorCode.SettingsFileMissing)
                {
                    return;
                }
                UILogger.Write("Settings read", UILogger.Severity.Information);
            }
            catch (Exception ex)
            {
                UILogger.Write("Error in settings: " + ex.Message, UILogger.Severity.Information);
                WriteResult(NotificationResultFolder, SessionId, ErrorCode.ErrorReadingSettings, ex.Message);
                Application.Exit();
                return;
            }

            // ShowNotification always shows the form. DiscardNotification always cancels it. Any
            // other policy cancels only while deferral remains, so the last notification is shown
            // even when Focus Assist is on.
            if (IsFocusAssistEnabled() && !IsForTesting && (NotificationPolicy.FocusAssistPolicy != ScriptRunnerEnums.FocusAssistPolicy.ShowNotification))
            {
                // Writes DoNotDisturb to the same folder as NotificationResultFolder.
                if (NotificationPolicy.FocusAssistPolicy == ScriptRunnerEnums.FocusAssistPolicy.DiscardNotification || !IsLastNotification)
                {
                    WriteResult(GetUINotificationResultFolder(), SessionId, ErrorCode.DoNotDisturb);
                    UILogger.Write("Notification cancelled due to Focus Assist policy.", UILogger.Severity.Information);
                    Application.Exit();

                    return;
                }
            }

            // Must run before the language and intent strings are read below, because it sets
            // _localizedStrings and, in testing, InstallationMode.
            LoadLocalizedStrings();
            // Aligns Language with the culture actually loaded, which may be a fallback; for
            // example an unmatched German UI can end up on English strings.
            Language = _localizedStrings.Culture.TwoLetterISOLanguageName;

            // ClearStaledRegistryHooks and any other mode fall into the default branch and use the
            // install strings.
            switch (InstallationMode)
            {
                case ScriptRunnerEnums.EngineMode.AppInstallation:
                    _intentStrings = _localizedStrings.InstallStrings;
                    break;

                case ScriptRunnerEnums.EngineMode.AppUninstallation:
                    _intentStrings = _localizedStrings.UninstallStrings;
                    break;

                case ScriptRunnerEnums.EngineMode.UpdateInstallation:
                    _intentStrings = _localizedStrings.UpdateStrings;
                    break;

                default:
                    _intentStrings = _localizedStrings.InstallStrings;
                    break;
            }

            // Needs the process list, strings and theme in place; it also triggers the first
            // DisplayPolicyMessage.
            await SetupForm();
            UILogger.Write("Setup done", UILogger.Severity.Information);

            // The timer is only configured here; it starts in FrmUINotification_Shown, together
            // with the stopwatch behind RunningFor.
            _timer.Tick += Timer_Tick;
            _timer.Interval = 1000;

            // Runs after SetupForm, so an empty or whitespace AppName is caught only after the
            // form has been filled.
            if (string.IsNullOrWhiteSpace(AppName))
            {
                UILogger.Write("Default AppName was not provided. Closing", UILogger.Severity.Errors);
                WriteResult(NotificationResultFolder, SessionId, ErrorCode.AppNameMissing);
                Application.Exit();
            }

            // With no blocking names configured, nothing can hold the operation, so the prompt
            // ends with BlockingProcessListEmpty.
            if (BlockingProcesses.Count == 0)
            {
                UILogger.Write("No blocking process. Closing.", UILogger.Severity.Information);
                WriteResult(NotificationResultFolder, SessionId, ErrorCode.BlockingProcessListEmpty);
                Application.Exit();
            }
        }

        /// <summary>
        /// Starting the stopwatch here means the timeout counts from when the user can first see
        /// the prompt.
        /// </summary>
        private void FrmUINotification_Shown(object sender, EventArgs e)
        {
            UILogger.Write("Showing notification", UILogger.Severity.Information);
            _timer.Start();
            _runningTime.Start();

            // Places the window once it has its final size; TxtBxPolicy_TextChanged places it
            // again when a text box grows.
            SetWindowLocation();
        }

        /// <summary>
        /// Runs on the thread pool and returns display names of blocking processes in this session,
        /// using the AllProcesses snapshot.
        /// </summary>
        private async Task<List<string>> GetAllConflictingProcessName()
        {
            return await Task.Run(() =>
            {
                List<string> allConflictingProcessName = new List<string>();
                string processName = String.Empty;
                string productName = String.Empty;

                try
                {
                    // Any failure for one process is swallowed, so a process that exits or denies
                    // access is skipped.
                    foreach (Process p in AllProcesses)
                    {
                        try
                        {
                            if (p.SessionId == SessionId && BlockingProcesses.Contains(ResolveProcessName(p)))
                            {
                                try
                                {
                                    processName = p.ProcessName;
                                }
                                catch (Exception)
                                {
                                }

                                try
                                {
                                    productName = p.MainModule.FileVersionInfo.ProductName;
                                }
                                catch (Exception)
                                {
                                }

                                // Prefers the product name, then the process name, then AppName;
                                // for example a process with a ProductName entry shows that name
                                // instead of its executable name.
                                string consolidatedProcessName = !String.IsNullOrWhiteSpace(productName) ? productName : !String.IsNullOrWhiteSpace(processName) ? processName : AppName;
                                // Removes duplicates, so several windows of one product appear
                                // once.
                                if (!allConflictingProcessName.Contains(consolidatedProcessName))
                                {
                                    allConflictingProcessName.Add(consolidatedProcessName);
                                }
                            }
                        }
                        catch { }
                    }
                }
                catch { }

                // Guarantees at least one entry, so the drop-down always has something to select.
                if (allConflictingProcessName.Count == 0)
                {
                    allConflictingProcessName.Add(AppName);
                }


                return allConflictingProcessName;
            });
        }

        /// <summary>
        /// Enumerates processes off the UI thread, because the call can be slow on busy machines.
        /// </summary>
        private async Task<Process[]> GetAllRunningProcess()
        {
            return await Task.Run(() => { return Process.GetProcesses(); });
        }

        /// <summary>
        /// Chooses the button caption key; ClearStaledRegistryHooks and unknown modes reuse the
        /// install wording.
        /// </summary>
        private ScriptRunnerEnums.LocalizableString GetCloseAndUpdateLocalizableString(ScriptRunnerEnums.EngineMode installationMode)
        {
            return installationMode switch
            {
                ScriptRunnerEnums.EngineMode.AppInstallation => ScriptRunnerEnums.LocalizableString.closeandinstall,
                ScriptRunnerEnums.EngineMode.AppUninstallation => ScriptRunnerEnums.LocalizableString.closeanduninstall,
                ScriptRunnerEnums.EngineMode.ClearStaledRegistryHooks => ScriptRunnerEnums.LocalizableString.closeandinstall,
                ScriptRunnerEnums.EngineMode.UpdateInstallation => ScriptRunnerEnums.LocalizableString.closeandupdate,
                _ => ScriptRunnerEnums.LocalizableString.closeandinstall,
            };
        }

        /// <summary>
        /// Counterpart of the caption choice above for the snooze button, with the same fallback to
        /// install wording.
        /// </summary>
        private ScriptRunnerEnums.LocalizableString GetSnoozeAndUpdateLocalizableString(ScriptRunnerEnums.EngineMode installationMode)
        {
            return installationMode switch
            {
                ScriptRunnerEnums.EngineMode.AppInstallation => ScriptRunnerEnums.LocalizableString.snoozeinstall,
                ScriptRunnerEnums.EngineMode.AppUninstallation => ScriptRunnerEnums.LocalizableString.snoozeuninstall,
                ScriptRunnerEnums.EngineMode.ClearStaledRegistryHooks => ScriptRunnerEnums.LocalizableString.snoozeinstall,
                ScriptRunnerEnums.EngineMode.UpdateInstallation => ScriptRunnerEnums.LocalizableString.snoozeupdate,
                _ => ScriptRunnerEnums.LocalizableString.snoozeinstall,
            };
        }

        /// <summary>
        /// Returns true when any process in this session matches a blocking name. It keeps looping
        /// after a match, so every process is examined on each call.
        /// </summary>
        private async Task<bool> IsBlockedByProcess()
        {
            return await Task.Run(() =>
            {
                // Local to one scan; after the scan it is folded into exceptionLogged, which then
                // suppresses error logging in every later scan.
                var errorLogged = false;
                var blocked = false;

                try
                {
                    UILogger.Write($"Searching for blocking processes among {AllProcesses.Length} running processes", UILogger.Severity.Information);
                    foreach (Process p in AllProcesses)
                    {
                        try
                        {
                            if (p.SessionId == SessionId)
                            {
                                try
                                {
                                    // Compares the lower-cased module file name, the same form
                                    // that ParseProcessList and ResolveProcessName produce.
                                    if (BlockingProcesses.Contains(p.MainModule.ModuleName.ToLower(CultureInfo.InvariantCulture)))
                                    {
                                        blocked = true;
                                    }
                                }
                                catch (Win32Exception exception)
                                {
                                    // Only the first error across all scans is logged, so a
                                    // process that is always unreadable does not fill the log once
                                    // per second.
                                    if (!exceptionLogged)
                                    {
                                        UILogger.Write($"An error occurred while checking MainModule.ModuleName for [Process: {p.ProcessName}]. Falling back to process name [Error: {exception.GetBaseException().Message}] [ExceptionType: {exception.GetType()}]", UILogger.Severity.Errors);
                                        errorLogged = true;
                                    }

                                    // When the module is unreadable, the process name plus ".exe"
                                    // is used, the same fallback as ResolveProcessName.
                                    if (BlockingProcesses.Contains(p.ProcessName.ToLower(CultureInfo.InvariantCulture) + ".exe"))
                                    {
                                        blocked = true;
                                    }
                                }
                                catch (Exception exception)
                                {
                                    if (!exceptionLogged)
                                    {
                                        UILogger.Write($"An unhandled exception occurred while checking MainModule.ModuleName. [Error: {exception.GetBaseException().Message}] [ExceptionType: {exception.GetType()}] [BaseExceptionType: {exception.GetBaseException().GetType()}]", UILogger.Severity.Errors);
                                        errorLogged = true;
                                    }
                                }
                            }
                        }
                        catch (Exception exception)
                        {
                            if (!exceptionLogged)
                            {
                                UILogger.Write("An error occurred while checking for blocked processes. [Error: " + exception.GetBaseException().Message + "]", UILogger.Severity.Errors);
                                errorLogged = true;
                            }
                        }
                    }
                }
                catch (Exception ex)
                {
                    if (!exceptionLogged)
                    {
                        UILogger.Write("An error occurred while checking for blocked processes. [Error: " + ex.GetBaseException().Message + "]", UILogger.Severity.Errors);
                        errorLogged = true;
                    }
                }

                // Makes the suppression carry over to later ticks.
                if (errorLogged)
                {
                    exceptionLogged = true;
                }

                UILogger.Write($"Is blocked by process: {blocked}", UILogger.Severity.Information);

                return blocked;
            });
        }

        /// <summary>
        /// Loads the localization file if one is found, or built-in defaults otherwise, then picks
        /// the entry for Language. If the file has no entry for Language and no default language,
        /// it builds English strings.
        /// </summary>
        private void LoadLocalizedStrings()
        {

            LocalizedNotificationSettingsCollection localizedStrings;
            try
            {
                string localizationFilePath = LocalizationHelper.GetLocalizedStringPath(IsForTesting);
                // A null path means no file was found; an empty collection is used, so GetItem
                // below returns null and English defaults are built.
                if (localizationFilePath is null)
                {
                    UILogger.Write("Localization file not found. Falling back to default strings.", UILogger.Severity.Information);
                    localizedStrings = new LocalizedNotificationSettingsCollection();
                }
                else
                {
                    UILogger.Write("Loading localization file from: " + localizationFilePath, UILogger.Severity.Information);
                    localizedStrings = new LocalizedNotificationSettingsCollection(localizationFilePath);
                    // The file's organization name replaces the one from settings only when it is
                    // non-blank.
                    if (!string.IsNullOrWhiteSpace(localizedStrings.OrganizationName))
                    {
                        OrganizationName = localizedStrings.OrganizationName;
                    }
                }
            }
            catch (Exception e)
            {
                localizedStrings = new LocalizedNotificationSettingsCollection();
                UILogger.Write("Error while loading localized strings. " + e.Message, UILogger.Severity.Errors);
            }

            // Testing has no settings file, so the mode comes from the constructor's argument
            // instead.
            if (IsForTesting)
            {
                InstallationMode = ExpliciteIntent;
            }

            UILogger.Write("Current culture language: " + Language, UILogger.Severity.Information);

            // May return the entry for another language as a fallback; the mismatch is only
            // logged, and Load then switches Language to it.
            LocalizedNotificationSettings localized = localizedStrings.GetItem(Language);
            if (localized is null)
            {
                UILogger.Write("[" + Language + "] language was not found in the localization file and there is no default language defined. Falling back to English…", UILogger.Severity.Information);
                // ResetToDefault fills the new English entry with its default texts.
                localized = new LocalizedNotificationSettings(new CultureInfo("en"), false);
                evlaDex.Shared.Translator.ResetToDefault(localized);
            }
            else if (!string.Equals(localized.Culture.TwoLetterISOLanguageName, Language))
            {
                UILogger.Write("Falling back to: " + localized.Culture.TwoLetterISOLanguageName, UILogger.Severity.Information);
            }

            _localizedStrings = localized;
        }

        /// <summary>
        /// Splits on commas, drops empty entries and lower-cases each one with the invariant
        /// culture; for example "Teams.exe,,Outlook.EXE" gives ["teams.exe", "outlook.exe"]. Spaces
        /// around names are kept.
        /// </summary>
        private List<string> ParseProcessList(string argument)
        {
            string[] entries = argument.Split(new char[] { ',' }, StringSplitOptions.RemoveEmptyEntries);
            List<string> processesNameList = new List<string>();

            foreach (string value in entries)
            {
                processesNameList.Add(value.ToLower(CultureInfo.InvariantCulture));
            }

            return processesNameList;
        }

        /// <summary>
        /// Reads one element per setting under the root, switching on the element's local name;
        /// unknown names are ignored. Later elements overwrite earlier ones, except
        /// BlockingProcesses, which accumulates.
        /// </summary>
        private void ReadSettings()
        {
            // The file is per session, such as UINotificationSettings-3.xml for session 3, under
            // RallaTix\UISettings in common application data.
            FileInfo settingsFile = new FileInfo(Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.CommonApplicationData), "RallaTix", "UISettings", $"UINotificationSettings-{SessionId}.xml"));
            if (settingsFile.Exists)
            {
                XDocument settingsDocument;
                // DTDs are prohibited and no resolver is set, so the file cannot pull in external
                // entities or documents.
                using (XmlReader settingsReader = XmlReader.Create(settingsFile.FullName, new XmlReaderSettings { DtdProcessing = DtdProcessing.Prohibit, XmlResolver = null }))
                {
                    settingsDocument = XDocument.Load(settingsReader);
                }
                IEnumerable<XElement> settings = settingsDocument.Root.Elements();
                foreach (XElement setting in settings)
                {
                    switch (setting.Name.LocalName)
                    {
                        case "AppName":
                            AppName = setting.Value;
                            break;
                        case "InstallationMode":
                            // Enum.Parse is case-sensitive here and throws on unknown names; the
                            // exception reaches Load's catch.
                            InstallationMode = (ScriptRunnerEnums.EngineMode)Enum.Parse(typeof(ScriptRunnerEnums.EngineMode), setting.Value);
                            break;
                        case "OrganizationName":
                            OrganizationName = setting.Value;
                            break;
                        case "BlockingProcesses":
                            // Appends rather than replaces, so several BlockingProcesses elements
                            // combine into one list.
                            BlockingProcesses.AddRange(ParseProcessList(setting.Value));
                            break;
                        case "Timeout":
                            // Timeout is in seconds, the same unit as RunningFor.
                            NotificationPolicy.TimeOut = int.Parse(setting.Value);
                            break;
                        case "NotificationPolicy":
                            NotificationPolicy.Policy = (ScriptRunnerEnums.NotificationPolicy)Enum.Parse(typeof(ScriptRunnerEnums.NotificationPolicy), setting.Value);
                            break;
                        case "FocusAssistPolicy":
                            NotificationPolicy.FocusAssistPolicy = (ScriptRunnerEnums.FocusAssistPolicy)Enum.Parse(typeof(ScriptRunnerEnums.FocusAssistPolicy), setting.Value);
                            break;
                        case "DeferPolicy":
                            NotificationPolicy.DeferPolicy.Policy = (ScriptRunnerEnums.DeferPolicy)Enum.Parse(typeof(ScriptRunnerEnums.DeferPolicy), setting.Value);
                            break;
                        case "DeferPolicyDefaultAction":
                            NotificationPolicy.DeferPolicy.DefaultAction = (ScriptRunnerEnums.DeferPolicyDefaultAction)Enum.Parse(typeof(ScriptRunnerEnums.DeferPolicyDefaultAction), setting.Value);
                            break;
                        case "DeferCount":
                            NotificationPolicy.DeferPolicy.DeferCount = int.Parse(setting.Value);
                            break;
                        case "DeferUntil":
                            // Parsed with the invariant culture, so the file's date format does
                            // not depend on the user's locale.
                            DeferUntil = DateTime.Parse(setting.Value, CultureInfo.InvariantCulture);
                            break;
                        default:
                            break;
                    }
                }
            }
            else
            {
                // Writes SettingsFileMissing (which also sets NotificationResult) and requests
                // exit; Load checks for that code right after this returns.
                UILogger.Write("Unable to find the Settings file. " + settingsFile.FullName, UILogger.Severity.Errors);
                WriteResult(NotificationResultFolder, SessionId, ErrorCode.SettingsFileMissing);
                Application.Exit();
            }
            // Runs whether or not the settings file was found.
            SetupCompanyLogo();
        }

        /// <summary>
        /// Replaces the four placeholders in localized text; for example "%ProductName% needs
        /// %DeferralCount% more" with AppName "Editor" and DeferCount 2 gives "Editor needs 2
        /// more". Tokens are case-sensitive.
        /// </summary>
        private string ReplaceToken(string message)
        {
            try
            {
                message = message.Replace("%OrganizationName%", OrganizationName);
                message = message.Replace("%ProductName%", AppName);
                message = message.Replace("%DeferralCount%", NotificationPolicy.DeferPolicy.DeferCount.ToString());
                // The short date uses the current culture, so the same deadline is formatted
                // differently per user.
                message = message.Replace("%DeferralDate%", DeferUntil.ToShortDateString());
            }
            catch (Exception ex)
            {
                // A null message lands here, and the same null is returned.
                UILogger.Write("An error occurred while replacing a token: " + ex.Message, UILogger.Severity.Errors);
            }
            return message;
        }

        /// <summary>
        /// Fills the form for the current policy, theme and language, then builds the policy text.
        /// It must run after _intentStrings is set, and before the timer starts.
        /// </summary>
        private async Task SetupForm()
        {
            // This first snapshot feeds the first DisplayPolicyMessage call; Timer_Tick replaces
            // it on later refreshes.
            AllProcesses = Process.GetProcesses();

            // Removes the snooze button when no deferral is left, and lets the update button span
            // both columns. The Deadline check here is strict: a deadline equal to now still shows
            // the button, while IsLastNotification already counts it as last.
            if (NotificationPolicy.Policy != ScriptRunnerEnums.NotificationPolicy.AllowDefer || (NotificationPolicy.DeferPolicy.Policy == ScriptRunnerEnums.DeferPolicy.Count && NotificationPolicy.DeferPolicy.DeferCount < 1) || NotificationPolicy.DeferPolicy.Policy == ScriptRunnerEnums.DeferPolicy.Deadline && DeferUntil < DateTime.Now)
            {
                BtnIgnore.Enabled = false;
                tableLayoutPanel1.Controls.Remove(BtnIgnore);
                tableLayoutPanel1.SetColumnSpan(BtnCloseAndUpdate, 2);
            }

            try
            {
                // Any failure to assign CompanyLogo is ignored, so the banner image set at design
                // time stays.
                PctBxLogo.Image = CompanyLogo;
            }
            catch { }

            if (UseDarkTheme())
            {
                this.BackColor = DARK_MODE_BACKGROUND_COLOR;
                tableLayoutPanel1.BackColor = DARK_MODE_BACKGROUND_COLOR;
                tableLayoutPanel1.ForeColor = DARK_MODE_FOREGROUND_COLOR;

                PctBxLogo.BackColor = DARK_MODE_BACKGROUND_COLOR;

                TxtBxHeader.BackColor = DARK_MODE_BACKGROUND_COLOR;
                TxtBxHeader.ForeColor = Color.White;
                TxtBxPolicy.BackColor = DARK_MODE_BACKGROUND_COLOR;
                TxtBxPolicy.ForeColor = DARK_MODE_FOREGROUND_COLOR;
                TxtBxPolicyDeferCount.BackColor = DARK_MODE_BACKGROUND_COLOR;
                TxtBxPolicyDeferCount.ForeColor = DARK_MODE_FOREGROUND_COLOR;

                BtnCloseAndUpdate.BackColor = DARK_MODE_BACKGROUND_COLOR;
                BtnCloseAndUpdate.ForeColor = DARK_MODE_FOREGROUND_COLOR;
                BtnCloseAndUpdate.Image = global::ObdaDor.Properties.Resources.update_white;

                BtnIgnore.BackColor = DARK_MODE_BACKGROUND_COLOR;
                BtnIgnore.ForeColor = DARK_MODE_FOREGROUND_COLOR;
                BtnIgnore.Image = global::ObdaDor.Properties.Resources.snooze_white;
            }

            LblConflictingApps.Text = evlaDex.Shared.Translator.Translate(Language, ScriptRunnerEnums.LocalizableString.allconflictingapps);

            string closeAndUpdateString = evlaDex.Shared.Translator.Translate(Language, GetCloseAndUpdateLocalizableString(InstallationMode));
            Graphics closeGraphics = BtnCloseAndUpdate.CreateGraphics();
            Font closeFont = BtnCloseAndUpdate.Font;
            // The last out value counts the lines the caption fills within the button width minus
            // 14 and half its height.
            closeGraphics.MeasureString(closeAndUpdateString, closeFont, new SizeF(BtnCloseAndUpdate.Width - 14, BtnCloseAndUpdate.Height / 2), null, out int closeFontHeight, out int closeFontFontsFitted);
            // Shrinks the font by 0.1 point per step until the caption fits on one line; for
            // example a 10-point font that wraps is tried at 9.9, 9.8 and so on.
            while (closeFontFontsFitted > 1)
            {
                closeFont = new Font(closeFont.FontFamily, closeFont.SizeInPoints - 0.1f);
                closeGraphics.MeasureString(closeAndUpdateString, closeFont, new SizeF(BtnCloseAndUpdate.Width - 14, BtnCloseAndUpdate.Height / 2), null, out closeFontHeight, out closeFontFontsFitted);
            }
            BtnCloseAndUpdate.Font = closeFont;
            BtnCloseAndUpdate.Text = closeAndUpdateString;

            BtnIgnore.Text = evlaDex.Shared.Translator.Translate(Language, GetSnoozeAndUpdateLocalizableString(InstallationMode));

            TxtBxHeader.Text = ReplaceToken(_intentStrings.Header);
            await DisplayPolicyMessage();

            // Clears any selection so the header is not shown highlighted after its text is set.
            TxtBxHeader.SelectionStart = 0;
            TxtBxHeader.SelectionLength = 0;

            // Moving focus to the picture box keeps the caret and selection out of the read-only
            // text boxes.
            PctBxLogo.Focus();
        }

        /// <summary>
        /// Writes Ignore as the result before closing, so the caller knows the operation was
        /// deferred.
        /// </summary>
        private void SnoozeUpdate()
        {
            UILogger.Write("Closing to snooze " + InstallationModeShortName + ".", UILogger.Severity.Information);
            WriteResult(NotificationResultFolder, SessionId, ErrorCode.Ignore);
            Close();
        }

        /// <summary>
        /// Called once per second. It rescans processes, then either ends the prompt or refreshes
        /// the text and restarts the timer.
        /// </summary>
        private async void Timer_Tick(object sender, EventArgs e)
        {
            // Stops the timer while the awaits run, so ticks cannot overlap when a scan takes
            // longer than the interval.
            _timer.Stop();
            AllProcesses = await GetAllRunningProcess();

            // In testing the prompt never closes itself for lack of blocking processes.
            if (!IsForTesting && !await IsBlockedByProcess())
            {
                UILogger.Write("There are no more opened conflicting processes.", UILogger.Severity.Information);
                CloseAndUpdate();
            }
            else
            {
                // For example, with TimeOut 60 the first tick at or after 60 seconds applies the
                // default action.
                if (RunningFor >= NotificationPolicy.TimeOut)
                {
                    UILogger.Write("The notification has timed out.", UILogger.Severity.Information);
                    // Proceeds when the policy is AutoClose or no deferral is left, whatever the
                    // configured default action.
                    if (NotificationPolicy.Policy == ScriptRunnerEnums.NotificationPolicy.AutoClose || (NotificationPolicy.DeferPolicy.Policy == ScriptRunnerEnums.DeferPolicy.Count && NotificationPolicy.DeferPolicy.DeferCount < 1) || NotificationPolicy.DeferPolicy.Policy == ScriptRunnerEnums.DeferPolicy.Deadline && DeferUntil < DateTime.Now)
                    {
                        CloseAndUpdate();
                    }
                    else if (NotificationPolicy.DeferPolicy.DefaultAction == ScriptRunnerEnums.DeferPolicyDefaultAction.Snooze)
                    {
                        // Snoozes on timeout only when deferral remains and snooze is the
                        // configured default.
                        SnoozeUpdate();
                    }
                    else
                    {
                        CloseAndUpdate();
                    }
                }

                // Refreshes the list and countdown before the timer is started again.
                await DisplayPolicyMessage();
                _timer.Start();
            }
        }

        /// <summary>
        /// Builds text such as "1 day, 2 hours, 5 seconds" from the span, leaving out zero units
        /// and using the singular word for 1. For example, 120 seconds gives "2 minutes" with the
        /// translated unit word.
        /// </summary>
        private string ToReadableString(TimeSpan span)
        {
            try
            {
                // Every unit except seconds ends with ", ", so a trailing separator remains
                // whenever the seconds part is zero.
                string formatted = string.Format("{0}{1}{2}{3}",
                    span.Duration().Days > 0 ? string.Format("{0:0} {1}, ", span.Days, evlaDex.Shared.Translator.Translate(Language, span.Days == 1 ? ScriptRunnerEnums.LocalizableString.day : ScriptRunnerEnums.LocalizableString.days)) : string.Empty,
                    span.Duration().Hours > 0 ? string.Format("{0:0} {1}, ", span.Hours, evlaDex.Shared.Translator.Translate(Language, span.Hours == 1 ? ScriptRunnerEnums.LocalizableString.hour : ScriptRunnerEnums.LocalizableString.hours)) : string.Empty,
                    span.Duration().Minutes > 0 ? string.Format("{0:0} {1}, ", span.Minutes, evlaDex.Shared.Translator.Translate(Language, span.Minutes == 1 ? ScriptRunnerEnums.LocalizableString.minute : ScriptRunnerEnums.LocalizableString.minutes)) : string.Empty,
                    span.Duration().Seconds > 0 ? string.Format("{0:0} {1}", span.Seconds, evlaDex.Shared.Translator.Translate(Language, span.Seconds == 1 ? ScriptRunnerEnums.LocalizableString.second : ScriptRunnerEnums.LocalizableString.seconds)) : string.Empty);

                // Trims that trailing ", "; for example "2 minutes, " becomes "2 minutes".
                if (formatted.EndsWith(", "))
                {
                    formatted = formatted.Substring(0, formatted.Length - 2);
                }

                // A zero span yields no parts, so an untranslated "0 seconds" is shown.
                if (string.IsNullOrEmpty(formatted))
                {
                    formatted = "0 seconds";
                }

                return formatted;
            }
            catch (Exception ex)
            {
                UILogger.Write("An error occurred while formatting a TimeSpan: " + ex.Message, UILogger.Severity.Errors);
            }
            // Reached only after a formatting error; it returns the raw TimeSpan text, such as
            // "00:02:00".
            return span.ToString();
        }

        /// <summary>
        /// Shared by all three read-only text boxes. It grows the box to fit its wrapped lines,
        /// then places the window again, since the auto-sized form grows with it.
        /// </summary>
        private void TxtBxPolicy_TextChanged(object sender, EventArgs e)
        {
            TextBox textBox = (TextBox)sender;
            // The line index of the last character plus one gives the number of wrapped lines.
            int lineCount = textBox.GetLineFromCharIndex(textBox.TextLength) + 1;
            int borderWidth = textBox.Height - textBox.ClientSize.Height;
            // For example, a font height of 16, 5 lines and no border give 16 × 5 + 10 + 0 = 90
            // pixels.
            int delta = ((textBox.Font.Height * lineCount) + 10) + borderWidth;

            // Only grows the box above its minimum height; it never shrinks it below that size,
            // and it leaves a taller box unchanged when the new total is at or under the minimum.
            if (delta > textBox.MinimumSize.Height)
            {
                textBox.Height = delta;
            }
            // Recomputes the window position because the form's height may have changed.
            SetWindowLocation();
        }
    }
}
