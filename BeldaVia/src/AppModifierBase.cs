/*
 * Shared base for engine modes that install, update or uninstall an application. It decides how to
 * treat the processes in KillProcessList that would block the work, and it shows user
 * notifications through a displayer built fresh for each call. It also offers static helpers for
 * running package files, checking whether Windows Installer is free, splitting uninstall strings,
 * copying failed-install logs and deleting shortcuts. A subclass must set WorkMode before using
 * the notification paths, because WorkMode picks the PSADT deployment type, the wording of log
 * messages and whether a post-update notice is shown. Under Notify, a user who refuses to close
 * processes ends the operation with ConflictingProcessRunningException.
 */
using Microsoft.Win32;
using BeldaVia.Exceptions;
using evlaDex.Shared.Enums;
using evlaDex.Shared.Models;
using System;
using System.Collections.Generic;
using System.Globalization;
using System.IO;
using System.Security.AccessControl;
using System.Security.Principal;
using System.Threading;

namespace BeldaVia
{
    public abstract class AppModifierBase
    {
        /// <summary>
        /// Both factories are required, and a null one throws at construction, so the notification
        /// methods never need to check them later.
        /// </summary>
        protected AppModifierBase(INotificationDisplayerFactory notificationDisplayerFactory, IPowerShellScriptRunnerFactory powerShellScriptRunnerFactory)
        {
            _notificationDisplayerFactory = notificationDisplayerFactory ?? throw new ArgumentNullException(nameof(notificationDisplayerFactory));
            _powerShellScriptRunnerFactory = powerShellScriptRunnerFactory ?? throw new ArgumentNullException(nameof(powerShellScriptRunnerFactory));
        }

        /// <summary>
        /// The current operation, set by the subclass. GetNotificationDisplayer,
        /// DisplayNotification and DisplayPostInstallationNotification all read it.
        /// </summary>
        protected ScriptRunnerEnums.EngineMode WorkMode { get; set; }
        protected string WorkModeDescription => WorkMode.GetDescription().ToLowerInvariant();
        /// <summary>
        /// Ends every process matching KillProcessList without asking the user. The count only adds
        /// the plural ending when it is above one, so zero logs as "0 process killed".
        /// </summary>
        private static void ApplyKillBlockingProcessPolicy(Arguments arg)
        {
            Logger.Write("Applying Kill blocking process policy.", Logger.Severity.Information);
            int numOfProcKilled = ProcessHelper.KillProcesses(arg.KillProcessList);
            Logger.Write($"{numOfProcKilled} process{(numOfProcKilled > 1 ? "es" : string.Empty)} killed", Logger.Severity.Information);
        }

        /// <summary>
        /// Prompts only when at least one session runs a listed process. The session dictionary
        /// from ProcessFactory is handed to the displayer unchanged.
        /// </summary>
        private void ApplyNotifyBlockingProcessPolicy(Arguments arg, bool isSystem, bool isAdmin)
        {
            Logger.Write("Applying Notify blocking process policy.", Logger.Severity.Information);
            try
            {

                var blockingSessions = ProcessFactory.GetBlockingSessions(arg.KillProcessList);
                if (blockingSessions.Count > 0)
                {
                    Logger.Write($"Conflicting processes found in {blockingSessions.Count} session(s).", Logger.Severity.Information);
                    DisplayNotification(blockingSessions, arg, isSystem, isAdmin);
                }
            }
            finally
            {
                // Runs even when DisplayNotification throws ConflictingProcessRunningException, so
                // the UI settings folder is cleared whether the user agreed, refused or nothing
                // was found.
                UiNotificationHelper.CleanUpUiSettingsFolder();
            }
        }

        /// <summary>
        /// Skip holds back the prompt until a snooze window has passed; after that it behaves
        /// exactly like Notify.
        /// </summary>
        private void ApplySkipBlockingProcessPolicy(Arguments arg, bool isSystem, bool isAdmin)
        {
            // With a delay of zero or less, Skip only logs: nothing is shown and nothing is
            // killed, and the caller carries on with the processes still running.
            if (arg.SnoozingNotificationDelay > 0)
            {
                Logger.Write("Applying Skip blocking process policy with snoozing delay.", Logger.Severity.Information);
                // Example: a notification created on day D with SnoozingNotificationDelay 3 gives
                // day D+3. From that moment onward each run prompts as under Notify.
                DateTime snoozingNotificationDelayPassedDate = UiNotificationHelper.GetSnoozingNotificationCreationDate(arg.ApplicationID, isSystem).AddDays(arg.SnoozingNotificationDelay);
                if (snoozingNotificationDelayPassedDate <= DateTime.Now)
                {
                    Logger.Write("Snoozing delay has passed. Treating Skip policy as Notify policy.", Logger.Severity.Information);
                    ApplyNotifyBlockingProcessPolicy(arg, isSystem, isAdmin);
                }
                else
                {
                    Logger.Write($"Snoozing delay has not passed. Skipping notification until {snoozingNotificationDelayPassedDate}.", Logger.Severity.Information);
                }
            }
            else
            {
                Logger.Write("Applying Skip blocking process policy without snoozing delay.", Logger.Severity.Information);
            }
        }

        public static void ParseUninstallString(ref string uninstallString, ref string silentUninstallArg)
        {
            int position = uninstallString.IndexOf(".exe", StringComparison.InvariantCultureIgnoreCase);
            if (position != -1 && position + 4 < uninstallString.Length)
            {
                int end = position + 4;
                // Steps past a closing quote so that it does not become part of the arguments.
                if (uninstallString[end] == '"') end++;
                // Skips the one separator character after the path; Math.Min keeps Substring in
                // range, so a string ending right after the quote appends an empty remainder.
                silentUninstallArg += (!string.IsNullOrEmpty(silentUninstallArg) ? " " : "") + uninstallString.Substring(Math.Min(end + 1, uninstallString.Length));
                // Drops any leading quote. The closing quote was already left out by cutting right
                // after ".exe".
                uninstallString = uninstallString.Substring(0, position + 4).TrimStart('"');
            }
        }

        /// <summary>
        /// Reports whether the Windows Installer global mutex can be taken. The check acquires the
        /// mutex only to learn whether that works, then releases it, so it samples availability
        /// without reserving it.
        /// </summary>
        internal static bool IsMsiExecAvailable()
        {
            bool msiInstLive = false;
            Mutex m = null;
            try
            {
                Logger.Write("Checking if MsiExec is available to perform an installation/uninstallation task", Logger.Severity.Information);

                const string msiExecHandle = @"Global\_MSIExecute";
                // In this case we will be only interested in checking if global mutex is available for msiexec
                // So there is no need in trying to acquire the lock, just let it go, but we must know if it was acquired
                m = Mutex.OpenExisting(msiExecHandle, MutexRights.Modify | MutexRights.Synchronize);
                // Blocks for up to five minutes. A true result means this thread now owns the
                // mutex.
                msiInstLive = m.WaitOne(TimeSpan.FromMinutes(5), false);
            }
            catch (WaitHandleCannotBeOpenedException)
            {
                // When no such mutex exists, no installer session holds it, so Windows Installer
                // counts as available.
                msiInstLive = true;
            }
            catch (ObjectDisposedException)
            {
                msiInstLive = true;
            }
            catch (Exception ex)
            {
                // Something happen and we do not know why. Just show the message in the log so we can investigate later and move on
                Logger.Write("Unable to get MsiExec mutex. " + ex.Message, Logger.Severity.Warning);
            }
            finally
            {
                // Releases only a mutex this thread acquired, because ReleaseMutex on an unowned
                // mutex throws.
                if (m != null && msiInstLive)
                {
                    m.ReleaseMutex();
                }
            }

            Logger.Write($"MsiExec is {(msiInstLive ? "available." : "still busy.")}", Logger.Severity.Information);
            return msiInstLive;
        }

        /// <summary>
        /// Creates a launcher for the file's extension and returns the launcher's exit code. Any
        /// exception, including the ArgumentException for an unsupported extension, is logged, and
        /// its HResult is returned in place of an exit code. The caller therefore receives a code,
        /// never an exception.
        /// </summary>
        internal static int RunFile(IFileLauncherFactory fileLauncherFactory, string filePath, string arg)
        {
            try
            {
                Logger.Write($"Running file: {filePath}", Logger.Severity.Information);
                IFileLauncher fileLauncher = fileLauncherFactory.CreateInstance(filePath);
                int exitCode = fileLauncher.Run(filePath, arg);
                Logger.Write($"File {filePath} exited with return code: {exitCode}", Logger.Severity.Information);
                return exitCode;
            }
            catch (Exception ex)
            {
                Logger.Write($"An error occurred while running the file: {ex.Message}", Logger.Severity.Errors);
                return ex.HResult;
            }
        }

        protected static void CopyInstallationLog(int exitCode, Arguments args)
        {
            try
            {
                // 0 and 3010 are the same pair that IsInstallationSuccessful accepts, so a
                // successful run never has its log copied.
                switch (exitCode)
                {
                    case 0: // ERROR_SUCCESS
                    case 3010: // ERROR_SUCCESS_REBOOT_REQUIRED
                        break;
                    default: // Not an exitcode that indicates a successfull installation
                        // An empty FailedInstallLogFolder turns log copying off.
                        if (!string.IsNullOrEmpty(args.FailedInstallLogFolder))
                        {
                            Logger.Write($"Copying installation log to {args.FailedInstallLogFolder}…", Logger.Severity.Information);
                            // The destination name comes from GetPrefixedInstallationFilename.
                            // CopyTo overwrites an existing file of that name.
                            string destLogFile = Path.Combine(args.FailedInstallLogFolder, args.GetPrefixedInstallationFilename());
                            FileInfo sourceLogFileInfo = new FileInfo(args.LoggingPath);
                            sourceLogFileInfo.CopyTo(destLogFile, true);
                            Logger.Write($"{destLogFile} copied", Logger.Severity.Information);
                        }
                        break;
                }
            }
            catch (Exception ex) {
                // Failures are only logged, so a missing log or an unwritable folder never changes
                // the outcome of the installation.
                Logger.Write($"Failed to copy installation log to {args.FailedInstallLogFolder}. {ex.Message}", Logger.Severity.Errors);
            }
        }

        /// <summary>
        /// Acts only when PreventConflictingProcessRestart is set and KillProcessList has entries.
        /// A null list fails the count test, the same as an empty one.
        /// </summary>
        protected static void CreateRegistryHooks(Arguments arg, RegistryHookManager registryHookMgr)
        {
            if (arg.PreventConflictingProcessRestart)
            {
                if (arg.KillProcessList?.Count > 0)
                {
                    Logger.Write($"Creating registry hooks for {arg.KillProcessList.Count} process", Logger.Severity.Information);
                    registryHookMgr.CreateRegistryHooks(arg.KillProcessList);
                }
            }
        }

        /// <summary>
        /// Deletes only when there is at least one name and every name is non-blank. One blank
        /// entry cancels deletion of all of them.
        /// </summary>
        protected static void DeleteShortcuts(Arguments arg, ScriptRunnerEnums.InstallationBehavior InstallationBehavior)
        {
            if (arg.ShortcutFileName.Count > 0)
            {
                if (arg.ShortcutFileName.TrueForAll(s => !string.IsNullOrWhiteSpace(s)))
                {
                    // Full command lines always delete; minified ones delete only when
                    // DeleteShortcut is set.
                    if (!arg.IsMinified || arg.DeleteShortcut)
                    {
                        DesktopShortcutRemover.DeleteShortcuts(arg.ShortcutFileName, InstallationBehavior);
                    }
                }
            }
        }

        /// <summary>
        /// Matches extensions case-insensitively, so "SETUP.EXE" gives EXE. A file without an
        /// extension, or with any unlisted one, gives UNSUPPORTED.
        /// </summary>
        protected static ScriptRunnerEnums.FileType GetFileType(string filename)
        {
            var file = new FileInfo(filename);
            switch (file.Extension.ToLower(CultureInfo.InvariantCulture))
            {
                case ".exe":
                    return ScriptRunnerEnums.FileType.EXE;
                case ".msi":
                    return ScriptRunnerEnums.FileType.MSI;
                case ".msp":
                    return ScriptRunnerEnums.FileType.MSP;
                case ".ps1":
                    return ScriptRunnerEnums.FileType.PS1;
                case ".vbs":
                    return ScriptRunnerEnums.FileType.VBS;
                case ".cmd":
                    return ScriptRunnerEnums.FileType.CMD;
                case ".bat":
                    return ScriptRunnerEnums.FileType.BAT;
                default:
                    return ScriptRunnerEnums.FileType.UNSUPPORTED;
            }
        }

        /// <summary>
        /// Only a minified overriding set is merged into arg; a null or non-minified set leaves arg
        /// as it was. The details are logged in both cases.
        /// </summary>
        protected static void OverrideArguments(Arguments arg, Arguments overridingArguments)
        {
            if (overridingArguments?.IsMinified == true)
            {
                Logger.Write("Overriding arguments with minified command line", Logger.Severity.Information);
                MinifiedCommandLineExpander.OverrideArguments(arg, overridingArguments);
            }
            LogArgumentDetails(arg, overridingArguments);
        }

        /// <summary>
        /// Uses PSADT only when it is requested and its module is present; otherwise it uses the
        /// legacy displayer. Callers dispose the result with using.
        /// </summary>
        protected INotificationDisplayer GetNotificationDisplayer(Arguments arg)
        {
            if (PsadtHelper.IsPsadtNotificationRequested() && PsadtHelper.IsPsadtModulePresent())
            {
                Logger.Write("Creating a PSADT notification displayer.", Logger.Severity.Information);
                // The session is built for the pre-installation phase, with a deployment type
                // taken from WorkMode.
                var settings = new AdtSessionSettings(arg, PsadtHelper.GetDeploymentType(WorkMode), PsadtInstallPhase.PreInstallation, null);
                var psadtRunner = _powerShellScriptRunnerFactory.GetPsadtInstance(ScriptRunnerEnums.PsadtContentVersion.PsadtV4, settings);
                return _notificationDisplayerFactory.GetInstance(psadtRunner);
            }
            else
            {
                Logger.Write("Creating a legacy notification displayer.", Logger.Severity.Information);
                return _notificationDisplayerFactory.GetInstance();
            }
        }
        /// <summary>
        /// Entry point for blocking processes. Each of the four known policies has its own path,
        /// and any other value throws InvalidOperationException. A user's refusal under Notify, or
        /// under Skip once its snooze has passed, surfaces here as
        /// ConflictingProcessRunningException.
        /// </summary>
        protected void KillRunningProcesses(Arguments arg, bool isSystem, bool isAdmin)
        {
            switch (arg.BlockingProcessPolicy)
            {
                case ScriptRunnerEnums.BlockingProcessMgmtPolicy.Kill:
                    ApplyKillBlockingProcessPolicy(arg);
                    break;
                case ScriptRunnerEnums.BlockingProcessMgmtPolicy.Skip:
                    ApplySkipBlockingProcessPolicy(arg, isSystem, isAdmin);
                    break;
                case ScriptRunnerEnums.BlockingProcessMgmtPolicy.Notify:
                    ApplyNotifyBlockingProcessPolicy(arg, isSystem, isAdmin);
                    break;
                case ScriptRunnerEnums.BlockingProcessMgmtPolicy.None:
                    Logger.Write("No blocking process policy applied.", Logger.Severity.Information);
                    break;
                default:
                    throw new InvalidOperationException($"Invalid blocking process policy: {arg.BlockingProcessPolicy}");
            }
        }

        /// <summary>
        /// Reports the result only for updates run under the Notify policy, so the user sees an
        /// outcome only where they were asked to close processes. Success means an exit code of 0
        /// or 3010.
        /// </summary>
        protected void DisplayPostInstallationNotification(Arguments arg, bool isSystem, bool isAdmin, int exitCode)
        {
            if (WorkMode == ScriptRunnerEnums.EngineMode.UpdateInstallation && arg.BlockingProcessPolicy == ScriptRunnerEnums.BlockingProcessMgmtPolicy.Notify)
            {
                DisplayPostInstallationNotification(arg, IsInstallationSuccessful(exitCode), isSystem);
            }
        }

        /// <summary>
        /// Process and shortcut names are logged on every call. The full list of settings is logged
        /// only when a minified command line was applied.
        /// </summary>
        private static void LogArgumentDetails(Arguments arg, Arguments overridingArguments)
        {
            if (arg.KillProcessList != null && arg.KillProcessList.Count > 0)
            {
                foreach (var proc in arg.KillProcessList)
                {
                    Logger.Write($"ProcessName = {proc}", Logger.Severity.Information);
                }
            }

            if (arg.ShortcutFileName != null && arg.ShortcutFileName.Count > 0)
            {
                foreach (var sc in arg.ShortcutFileName)
                {
                    Logger.Write($"ShortcutName = {sc}", Logger.Severity.Information);
                }
            }

            if (overridingArguments?.IsMinified == true)
            {
                Logger.Write($"InstallPackage = {arg.InstallPackage}", Logger.Severity.Information);
                Logger.Write($"UninstallPackage = {arg.UninstallPackage}", Logger.Severity.Information);
                Logger.Write($"UpdatePackage = {arg.UpdatePackage}", Logger.Severity.Information);
                Logger.Write($"BlockingProcessPolicy = {arg.BlockingProcessPolicy}", Logger.Severity.Information);
                Logger.Write($"DeleteShortcut = {arg.DeleteShortcut}", Logger.Severity.Information);
                Logger.Write($"DisableSelfUpdaters = {arg.DisableSelfUpdaters}", Logger.Severity.Information);
                Logger.Write($"PreventConflictingProcessRestart = {arg.PreventConflictingProcessRestart}", Logger.Severity.Information);
                Logger.Write($"TimeOutUseMaxRuntime = {arg.TimeOutUseMaxRuntime}", Logger.Severity.Information);
                Logger.Write($"UserNotificationTimeOut = {arg.UserNotificationTimeOut}", Logger.Severity.Information);
                Logger.Write($"NotificationPolicy = {arg.NotificationPolicy}", Logger.Severity.Information);
                Logger.Write($"FocusAssistPolicy = {arg.FocusAssistPolicy}", Logger.Severity.Information);
                Logger.Write($"DeferPolicyDefaultAction = {arg.DeferPolicyDefaultAction}", Logger.Severity.Information);
                Logger.Write($"DeferPolicy = {arg.DeferPolicy}", Logger.Severity.Information);
                Logger.Write($"DeferCount = {arg.DeferCount}", Logger.Severity.Information);
                Logger.Write($"DeferUntil = {arg.DeferUntil}", Logger.Severity.Information);
                Logger.Write($"AdditionalArg = {arg.AdditionalArg}", Logger.Severity.Information);
                Logger.Write($"UpdateId = {arg.UpdateId}", Logger.Severity.Information);
                Logger.Write($"SdpTitle = {arg.SdpTitle}", Logger.Severity.Information);
            }
        }

        /// <summary>
        /// Asks the user through a displayer created for this call and disposed at its end. A
        /// refusal ends the whole operation with an exception.
        /// </summary>
        private void DisplayNotification(Dictionary<int, int> blockingSessions, Arguments arg, bool isSystem, bool isAdmin)
        {
            using (var notificationDisplayer = GetNotificationDisplayer(arg))
            {
                if (notificationDisplayer.AskUserToClose(blockingSessions, arg, isSystem, isAdmin, WorkMode))
                {
                    // Asks the listed processes to close first, then kills whatever is left. The
                    // logged count covers only the kill step.
                    ProcessHelper.CloseProcesses(arg.KillProcessList, isSystem);
                    int numOfProcKilled = ProcessHelper.KillProcesses(arg.KillProcessList);
                    Logger.Write($"{numOfProcKilled} process{(numOfProcKilled > 1 ? "es" : string.Empty)} killed", Logger.Severity.Information);
                }
                else
                {
                    Logger.Write($"User has blocked the {WorkModeDescription} process (A conflicting process is still running).", Logger.Severity.Information);
                    // The defer count rises only under the Count policy, and before the exception
                    // ends this attempt.
                    if (arg.DeferPolicy == ScriptRunnerEnums.DeferPolicy.Count)
                    {
                        notificationDisplayer.IncreaseDeferCount(arg.ApplicationID, isSystem);
                    }
                    throw new ConflictingProcessRunningException();
                }
            }
        }
        private void DisplayPostInstallationNotification(Arguments arg, bool isSuccess, bool isSystem)
        {
            using (var notificationDisplayer = GetNotificationDisplayer(arg))
            {
                notificationDisplayer.NotifyUpdateCompleted(arg.VendorName, arg.ProductName, arg.Version, isSuccess, arg.FocusAssistPolicy, isSystem);
            }
        }

        /// <summary>
        /// Exit code 3010 also counts as success. Every other value is a failure, including an
        /// HResult returned by RunFile.
        /// </summary>
        private static bool IsInstallationSuccessful(int exitCode)
        {
            return exitCode == 0 || exitCode == 3010;
        }

        /// <summary>
        /// Logs the result and rethrows any validation exception unchanged, so the caller stops
        /// before acting on invalid settings.
        /// </summary>
        protected void ValidateSettings(Arguments arg, AppSettings appSettings)
        {
            try
            {
                _settingsValidator.ValidateSettings(arg, appSettings);
                Logger.Write("Settings validation passed.", Logger.Severity.Information);
            }
            catch (Exception ex)
            {
                Logger.Write($"Settings validation failed: {ex.Message}", Logger.Severity.Errors);
                throw; // Re-throw the exception to stop execution
            }
        }
        private readonly INotificationDisplayerFactory _notificationDisplayerFactory;
        private readonly IPowerShellScriptRunnerFactory _powerShellScriptRunnerFactory;
        /// <summary>
        /// Created for each instance, not injected like the two factories.
        /// </summary>
        private readonly ISettingsValidator _settingsValidator = new SettingsValidator();
    }
}
