/*
 * Shared steps for subclasses that install, update or uninstall packages: splitting an uninstall
 * command into executable and arguments, waiting for Windows Installer to be free, running a file
 * and reporting its exit code, and copying the log of a failed run. Before the main action,
 * subclasses can call KillRunningProcesses, which applies the blocking-process policy from
 * Arguments and may ask the user through a displayer built by GetNotificationDisplayer. That
 * displayer depends on WorkMode, so subclasses need to set WorkMode before any policy or
 * notification call. A user refusal propagates out of KillRunningProcesses as
 * ConflictingProcessRunningException.
 */
using System;
using System.Collections.Generic;
using System.Globalization;
using System.IO;
using System.Security.AccessControl;
using System.Threading;
using BeldaVia.Exceptions;
using evlaDex.Shared.Enums;
using static evlaDex.Shared.Enums.ScriptRunnerEnums;

namespace BeldaVia
{
    /// <summary>
    /// Base class for application modification.
    /// </summary>
    public abstract class AppModifierBase
    {
        /// <summary>
        /// Both factories are required and the constructor rejects null; GetNotificationDisplayer
        /// is the only member that uses them.
        /// </summary>
        private readonly INotificationDisplayerFactory _notificationDisplayerFactory;
        private readonly IPowerShellScriptRunnerFactory _powerShellScriptRunnerFactory;

        protected AppModifierBase(INotificationDisplayerFactory notificationDisplayerFactory, IPowerShellScriptRunnerFactory powerShellScriptRunnerFactory)
        {
            _notificationDisplayerFactory = notificationDisplayerFactory ?? throw new ArgumentNullException(nameof(notificationDisplayerFactory));
            _powerShellScriptRunnerFactory = powerShellScriptRunnerFactory ?? throw new ArgumentNullException(nameof(powerShellScriptRunnerFactory));
        }

        /// <summary>
        /// Set by subclasses; it selects the PSADT deployment type, is passed to AskUserToClose and
        /// feeds WorkModeDescription for log text.
        /// </summary>
        protected EngineMode WorkMode { get; set; }

        protected string WorkModeDescription => WorkMode.GetDescription().ToLowerInvariant();

        public static void ParseUninstallString(ref string uninstallString, ref string silentUninstallArg)
        {
            int exeIndex = uninstallString.IndexOf(".exe", StringComparison.InvariantCultureIgnoreCase);

            // The + 5 skips ".exe" plus one separator character, and one more after a closing quote,
            // which is taken off with the opening one; a path ending exactly in ".exe" is left unchanged.
            if (exeIndex != -1 && exeIndex + 4 < uninstallString.Length)
            {
                int argIndex = uninstallString[exeIndex + 4] == '"' ? exeIndex + 6 : exeIndex + 5;
                // Math.Min keeps Substring in range: when the string ends right after a closing
                // quote, argIndex exceeds the length by one and the appended remainder is empty.
                silentUninstallArg = silentUninstallArg + (string.IsNullOrEmpty(silentUninstallArg) ? "" : " ") + uninstallString.Substring(Math.Min(argIndex, uninstallString.Length));
                uninstallString = uninstallString.Substring(0, exeIndex + 4).TrimStart('"');
            }
        }

        /// <summary>
        /// Waits up to five minutes for the global mutex Windows Installer holds while it runs,
        /// then releases it at once, so the result only says whether the installer was free at that
        /// moment. A missing mutex or a disposed handle counts as available; a timeout or any other
        /// exception returns false, the latter with a warning.
        /// </summary>
        internal static bool IsMsiExecAvailable()
        {
            bool isMsiExecAvailable = false;
            Mutex mutex = null;
            try
            {
                Logger.Write("Checking if MsiExec is available to perform an installation/uninstallation task", Logger.Severity.Information);
                mutex = Mutex.OpenExisting("Global\\_MSIExecute", MutexRights.Modify | MutexRights.Synchronize);
                isMsiExecAvailable = mutex.WaitOne(TimeSpan.FromMinutes(5), false);
            }
            catch (WaitHandleCannotBeOpenedException)
            {
                isMsiExecAvailable = true;
            }
            catch (ObjectDisposedException)
            {
                isMsiExecAvailable = true;
            }
            catch (Exception ex)
            {
                Logger.Write("Unable to get MsiExec mutex. " + ex.Message, Logger.Severity.Warning);
            }
            finally
            {
                // A timed-out wait skips the release because the mutex was not acquired; after a
                // successful wait it is released so Windows Installer can take it again.
                if (mutex != null && isMsiExecAvailable)
                {
                    mutex.ReleaseMutex();
                }
            }
            Logger.Write($"MsiExec is {(isMsiExecAvailable ? "available." : "still busy.")}", Logger.Severity.Information);
            return isMsiExecAvailable;
        }

        /// <summary>
        /// Runs the file through the launcher the factory picks for that path and returns the exit
        /// code. Any exception is logged and its HResult returned instead, so callers receive a
        /// number rather than an exception and judge it like an exit code.
        /// </summary>
        internal static int RunFile(IFileLauncherFactory fileLauncherFactory, string filePath, string arg)
        {
            try
            {
                Logger.Write("Running file: " + filePath, Logger.Severity.Information);

                var exitCode = fileLauncherFactory.CreateInstance(filePath).Run(filePath, arg);

                Logger.Write($"File {filePath} exited with return code: {exitCode}", Logger.Severity.Information);
                return exitCode;
            }
            catch (Exception ex)
            {
                Logger.Write("An error occurred while running the file: " + ex.Message, Logger.Severity.Errors);
                return ex.HResult;
            }
        }

        /// <summary>
        /// For a failing exit code, and only when FailedInstallLogFolder is set, copies the file at
        /// args.LoggingPath into that folder under the name from GetPrefixedInstallationFilename,
        /// overwriting any file already there. 0 and 3010, the Windows success-with-reboot-required
        /// code, copy nothing. Copy errors are logged and swallowed.
        /// </summary>
        protected static void CopyInstallationLog(int exitCode, Arguments args)
        {
            try
            {
                switch (exitCode)
                {
                    case 0:
                    case 3010:
                        break;
                    default:
                        if (!string.IsNullOrEmpty(args.FailedInstallLogFolder))
                        {
                            Logger.Write(value: "Copying installation log to " + args.FailedInstallLogFolder + "…", Logger.Severity.Information);
                            string failedInstallLogFileName = Path.Combine(args.FailedInstallLogFolder, args.GetPrefixedInstallationFilename());
                            FileInfo failedInstallLogFileInfo = new FileInfo(args.LoggingPath);
                            failedInstallLogFileInfo.CopyTo(failedInstallLogFileName, true);
                            Logger.Write(failedInstallLogFileName + " copied", Logger.Severity.Information);
                        }
                        break;
                }

            }
            catch (Exception ex)
            {
                Logger.Write("Failed to copy installation log to " + args.FailedInstallLogFolder + ". " + ex.Message, Logger.Severity.Errors);
                // Dont break execution for this
            }
        }

        /// <summary>
        /// A null KillProcessList makes the null-conditional Count comparison false, so no hooks
        /// are created.
        /// </summary>
        protected static void CreateRegistryHooks(Arguments arg, RegistryHookManager registryHookMgr)
        {
            if (arg.PreventConflictingProcessRestart && arg.KillProcessList?.Count > 0)
            {
                Logger.Write($"Creating registry hooks for {arg.KillProcessList.Count} process", Logger.Severity.Information);
                registryHookMgr.CreateRegistryHooks(arg.KillProcessList);
            }
        }

        /// <summary>
        /// Requires a non-empty list in which every name has non-whitespace text; with a minified
        /// command line DeleteShortcut must also be set, otherwise the shortcuts are always
        /// deleted.
        /// </summary>
        protected static void DeleteShortcuts(Arguments arg, InstallationBehavior InstallationBehavior)
        {
            if (arg.ShortcutFileName.Count != 0 && arg.ShortcutFileName.TrueForAll(s => !string.IsNullOrWhiteSpace(s)))
            {
                if (!arg.IsMinified || arg.DeleteShortcut)
                {
                    DesktopShortcutRemover.DeleteShortcuts(arg.ShortcutFileName, InstallationBehavior);
                }
            }
        }

        /// <summary>
        /// The extension is compared after invariant lower-casing, so .EXE and .exe both give exe;
        /// no extension or an unknown one gives invalid.
        /// </summary>
        protected static FileType GetFileType(string filename)
        {
            FileInfo file = new FileInfo(filename);

            switch (file.Extension.ToLower(CultureInfo.InvariantCulture))
            {
                case ".exe":
                    return FileType.exe;
                case ".msi":
                    return FileType.msi;
                case ".msp":
                    return FileType.msp;
                case ".ps1":
                    return FileType.ps1;
                case ".vbs":
                    return FileType.vbs;
                case ".cmd":
                    return FileType.cmd;
                case ".bat":
                    return FileType.bat;
                default:
                    return FileType.invalid;
            }
        }

        /// <summary>
        /// arg is changed in place only for a non-null, minified override; the details are logged
        /// either way.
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
        /// The PSADT path needs both the request and the module; its session gets arg, the
        /// deployment type for the current WorkMode and the pre-installation phase. Otherwise a
        /// legacy displayer is returned. Callers in this class dispose the result.
        /// </summary>
        protected INotificationDisplayer GetNotificationDisplayer(Arguments arg)
        {
            if (PsadtHelper.IsPsadtNotificationRequested() && PsadtHelper.IsPsadtModulePresent())
            {
                Logger.Write("Creating a PSADT notification displayer.", Logger.Severity.Information);
                var sessionSettings = new AdtSessionSettings(
                    arg: arg,
                    deploymentType: PsadtHelper.GetDeploymentType(WorkMode),
                    installPhase: PsadtInstallPhase.PreInstallation);
                var powerShellScriptRunner = _powerShellScriptRunnerFactory.GetPsadtInstance(PsadtContentVersion.Default, sessionSettings);
                return _notificationDisplayerFactory.GetInstance(powerShellScriptRunner);
            }
            Logger.Write("Creating a legacy notification displayer.", Logger.Severity.Information);
            return _notificationDisplayerFactory.GetInstance();
        }

        /// <summary>
        /// An undefined policy value throws InvalidOperationException; isSystem and isAdmin matter
        /// only to the skip and notify policies.
        /// </summary>
        protected void KillRunningProcesses(Arguments arg, bool isSystem, bool isAdmin)
        {
            switch (arg.BlockingProcessPolicy)
            {
                case BlockingProcessMgmtPolicy.KillBlockingProcess:
                    ApplyKillBlockingProcessPolicy(arg);
                    break;
                case BlockingProcessMgmtPolicy.SkipInstallation:
                    ApplySkipBlockingProcessPolicy(arg, isSystem, isAdmin);
                    break;
                case BlockingProcessMgmtPolicy.NotifyUser:
                    ApplyNotifyBlockingProcessPolicy(arg, isSystem, isAdmin);
                    break;
                case BlockingProcessMgmtPolicy.DoNotTerminate:
                    Logger.Write("No blocking process policy applied.", Logger.Severity.Information);
                    break;
                default:
                    throw new InvalidOperationException($"Invalid blocking process policy: {arg.BlockingProcessPolicy}");
            }
        }

        private static void ApplyKillBlockingProcessPolicy(Arguments arg)
        {
            Logger.Write("Applying Kill blocking process policy.", Logger.Severity.Information);
            var killCount = ProcessHelper.KillProcesses(arg.KillProcessList);
            // The plural suffix is added only above one: 2 gives "2 processes killed", while 0 and
            // 1 give "process".
            Logger.Write($"{killCount} process{(killCount > 1 ? "es" : string.Empty)} killed", Logger.Severity.Information);
        }

        /// <summary>
        /// The user is asked only when GetBlockingSessions returns at least one entry; the finally
        /// block cleans the UI settings folder even when DisplayNotification throws after a
        /// refusal.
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
                UiNotificationHelper.CleanUpUiSettingsFolder();
            }
        }

        /// <summary>
        /// Skip becomes Notify once the snooze delay, in days from the stored creation date, has
        /// run out; a delay of zero or less only logs. Example: created at noon on a Monday with
        /// SnoozingNotificationDelay 3 expires at noon Thursday, and from then on DateTime.Now
        /// reaches it and the user is asked.
        /// </summary>
        private void ApplySkipBlockingProcessPolicy(Arguments arg, bool isSystem, bool isAdmin)
        {
            if (arg.SnoozingNotificationDelay > 0)
            {
                Logger.Write("Applying Skip blocking process policy with snoozing delay.", Logger.Severity.Information);
                var snoozingNotificationCreated = UiNotificationHelper.GetSnoozingNotificationCreationDate(arg.ApplicationID, isSystem);
                var snoozingNotificationExpiry = snoozingNotificationCreated.AddDays(arg.SnoozingNotificationDelay);
                if (snoozingNotificationExpiry <= DateTime.Now)
                {
                    Logger.Write("Snoozing delay has passed. Treating Skip policy as Notify policy.", Logger.Severity.Information);
                    ApplyNotifyBlockingProcessPolicy(arg, isSystem, isAdmin);
                }
                else
                {
                    Logger.Write($"Snoozing delay has not passed. Skipping notification until {snoozingNotificationExpiry}.", Logger.Severity.Information);
                }
            }
            else
            {
                Logger.Write("Applying Skip blocking process policy without snoozing delay.", Logger.Severity.Information);
            }
        }

        /// <summary>
        /// Process and shortcut names are logged whenever present; the policy values are written
        /// only after a minified override, so the expanded result shows in the log.
        /// </summary>
        private static void LogArgumentDetails(Arguments arg, Arguments overridingArguments)
        {
            if (arg.KillProcessList != null && arg.KillProcessList.Count > 0)
            {
                foreach (string processFileName in arg.KillProcessList)
                {
                    Logger.Write("ProcessName = " + processFileName, Logger.Severity.Information);
                }
            }

            if (arg.ShortcutFileName != null && arg.ShortcutFileName.Count > 0)
            {
                foreach (string shortcutFileName in arg.ShortcutFileName)
                {
                    Logger.Write("ShortcutName = " + shortcutFileName, Logger.Severity.Information);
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
                Logger.Write("AdditionalArg = " + arg.AdditionalArg, Logger.Severity.Information);
                Logger.Write($"UpdateId = {arg.UpdateId}", Logger.Severity.Information);
                Logger.Write("SdpTitle = " + arg.SdpTitle, Logger.Severity.Information);
            }
        }

        /// <summary>
        /// On agreement, CloseProcesses runs first and KillProcesses is then called on the same
        /// list. On refusal, the defer count rises only under LimitedDeferral, and the thrown
        /// exception still leaves the using block, so the displayer is disposed.
        /// </summary>
        private void DisplayNotification(Dictionary<int, int> blockingSessions, Arguments arg, bool isSystem, bool isAdmin)
        {
            using (var notificationDisplayer = GetNotificationDisplayer(arg))
            {
                if (notificationDisplayer.AskUserToClose(blockingSessions, arg, isSystem, isAdmin, WorkMode))
                {
                    ProcessHelper.CloseProcesses(arg.KillProcessList, isSystem);
                    var killCount = ProcessHelper.KillProcesses(arg.KillProcessList);
                    Logger.Write($"{killCount} process{(killCount > 1 ? "es" : string.Empty)} killed", Logger.Severity.Information);
                }
                else
                {
                    Logger.Write($"User has blocked the {WorkModeDescription} process (A conflicting process is still running).", Logger.Severity.Information);
                    if (arg.DeferPolicy == DeferPolicy.LimitedDeferral)
                    {
                        notificationDisplayer.IncreaseDeferCount(arg.ApplicationID, isSystem);
                    }
                    throw new ConflictingProcessRunningException();
                }
            }
        }
        protected void DisplayPostInstallationNotification(Arguments arg, bool isSystem, bool isAdmin, int exitCode) 
        { 
        }

        /// <summary>
        /// Opens a fresh displayer for the completion message and disposes it afterwards.
        /// </summary>
        private void DisplayPostInstallationNotification(Arguments arg, bool isSuccess, bool isSystem)
        {
            using (var notificationDisplayer = GetNotificationDisplayer(arg))
            {
                notificationDisplayer.NotifyUpdateCompleted(arg.VendorName, arg.ProductName, arg.Version,
                    isSuccess, arg.FocusAssistPolicy, isSystem);
            }
        }

        /// <summary>
        /// Same success set as CopyInstallationLog: 0, or 3010 for success that needs a reboot.
        /// </summary>
        private static bool IsInstallationSuccessful(int exitCode) => exitCode == 0 || exitCode == 3010;
    }
}
