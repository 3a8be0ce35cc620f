/*
 * Drives one uninstallation through a chain of private steps, where each step returns an exit code
 * that either ends the chain or hands control to the next step. Uninstall merges the overriding
 * arguments, runs PerformUninstallation, then copies the log and prunes old logs whatever the
 * result, and cleans up notification state only on success codes. The chain runs in this order:
 * optional early pre-command, killing listed processes, an abort check for blocking processes,
 * optional late pre-command, registry hooks, the uninstaller picked by the factory, shortcut
 * deletion and the post-command. RunBeforeSkipOrKillUninstall decides whether the pre-command runs
 * early or late, so at most one of the two runs.
 */
using System;
using System.IO;
using BeldaVia.Exceptions;
using evlaDex.Shared.Enums;
using evlaDex.Shared.Models;

namespace BeldaVia
{
    /// <summary>
    /// Provides methods for uninstalling a predefined software.
    /// </summary>
    internal class UninstallationDriver : AppModifierBase
    {
        private readonly IFileLauncherFactory _fileLauncherFactory;
        private readonly bool _isAdmin;
        private readonly bool _isIntuneDeployment;
        private readonly bool _isSystem;
        private readonly RegistryHookManager _registryHookManager;
        private readonly IUninstallerFactory _uninstallerFactory;

        public UninstallationDriver(RegistryHookManager registryHookManager, INotificationDisplayerFactory notificationDisplayerFactory, IFileLauncherFactory fileLauncherFactory, IUninstallerFactory uninstallerFactory, IPowerShellScriptRunnerFactory powerShellScriptRunnerFactory, bool isSystem, bool isAdmin, bool isIntuneDeployment)
            : base(notificationDisplayerFactory, powerShellScriptRunnerFactory)
        {
            _registryHookManager = registryHookManager ?? throw new ArgumentNullException(nameof(registryHookManager));
            _fileLauncherFactory = fileLauncherFactory ?? throw new ArgumentNullException(nameof(fileLauncherFactory));
            _uninstallerFactory = uninstallerFactory ?? throw new ArgumentNullException(nameof(uninstallerFactory));
            _isSystem = isSystem;
            _isAdmin = isAdmin;
            _isIntuneDeployment = isIntuneDeployment;
            // Tells the base class it is working in uninstallation mode, which is used by shared
            // members such as WorkModeDescription in the log messages below.
            WorkMode = ScriptRunnerEnums.EngineMode.Uninstallation;
        }

        internal int Uninstall(AppSettings appSettings, Arguments arg, Arguments overridingArguments)
        {
            int uninstallResult;
            try
            {
                Logger.Write("Preparing to uninstall: [" + appSettings.VendorName + "] - [" + appSettings.ProductName + "] using auto-detection.", Logger.Severity.Information);
                // Arguments are merged before the ready message and the uninstall itself, so the
                // logged IDs and every later step see the overridden values.
                OverrideArguments(arg, overridingArguments);
                Logger.Write("Ready to uninstall: [" + appSettings.VendorName + "] - [" + appSettings.ProductName + "] - [Package ID: " + appSettings.PackageID + "] - " + $"[Update ID: {arg.UpdateId}] - [Sdp Title: {arg.SdpTitle}]", Logger.Severity.Information);
                uninstallResult = PerformUninstallation(appSettings, arg);
            }
            catch (Exception ex)
            {
                Logger.Write("An error occurred while preparing the uninstallation of the application: " + ex.Message, Logger.Severity.Errors);
                // Any exception raised here, including one from argument overriding, becomes the
                // result through its HResult, so the log copy and pruning below still run.
                uninstallResult = ex.HResult;
            }

            CopyInstallationLog(uninstallResult, arg);
            LogHelper.PruneLogs(LogHelper.GetFolderPath(arg.LoggingPath), arg.LogRetentionDays);
            // If uninstall was successful, proceed with cleanup
            if (uninstallResult == 0 || uninstallResult == 3010 || uninstallResult == 1641)
            {
                // Cleanup happens only for 0, 3010 or 1641. Every other code leaves the
                // notification key and folder in place, including 1602, 1618 and 32767 from the
                // abort paths.
                UiNotificationHelper.CleanUpUINotificationRegKey(arg, _isSystem);
                UiNotificationHelper.CleanUpUINotificationFolder();
            }
            return uninstallResult;
        }

        private int PerformUninstallation(AppSettings appSettings, Arguments arg)
        {
            int result;
            var fileType = AppModifierBase.GetFileType(arg.MainFile);
            // The flow starts for an EXE main file or an existing uninstall script with no further
            // check. An MSI or MSP main file also needs MsiExec to be free. Any other case,
            // including another file type with no script, returns 1618.
            if (fileType == ScriptRunnerEnums.FileType.Exe ||
                File.Exists(arg.UninstallScriptPath) ||
                (fileType == ScriptRunnerEnums.FileType.Msi || fileType == ScriptRunnerEnums.FileType.Msp) && IsMsiExecAvailable())
            {
                result = StartUninstallFlow(appSettings, arg);
            }
            else
            {
                Logger.Write("MsiExec is already running (1618).", Logger.Severity.Warning);
                result = 1618;
            }

            return result;
        }

        private int RunEarlyPreCommandUninstall(Arguments arg)
        {
            // This runs only when the flag puts the pre-command before process killing. When
            // skipped it returns 0, so the failure check in StartUninstallFlow passes.
            if (arg.RunBeforeSkipOrKillUninstall && !string.IsNullOrEmpty(arg.PreCommandUninstall))
            {
                return RunFile(_fileLauncherFactory, arg.PreCommandUninstall, arg.PreCommandArgUninstall);
            }

            return 0;
        }

        private int RunLatePreCommandUninstall(Arguments arg)
        {
            // This is the mirror of the early variant and runs only when the flag is false. It
            // returns 0 when skipped, so the abort check in UninstallAfterKillingBlockingProcesses
            // passes.
            if (!arg.RunBeforeSkipOrKillUninstall && !string.IsNullOrEmpty(arg.PreCommandUninstall))
            {
                return RunFile(_fileLauncherFactory, arg.PreCommandUninstall, arg.PreCommandArgUninstall);
            }

            return 0;
        }

        private void RunPostCommandUninstall(Arguments arg, int exitCode)
        {
            if (!string.IsNullOrEmpty(arg.PostCommandUninstall))
            {
                // The token is replaced with the uninstaller's code and written back into arg, so
                // "rc=%ReturnCode%" with exit 3010 becomes "rc=3010". The post-command's own exit
                // code is ignored.
                arg.PostCommandArgUninstall = TokenTranslator.ReplaceToken(arg.PostCommandArgUninstall, TokenTranslator.TOKEN_RETURN_CODE, exitCode.ToString());
                RunFile(_fileLauncherFactory, arg.PostCommandUninstall, arg.PostCommandArgUninstall);
            }
        }

        private int UninstallAfterEarlyPreCommand(AppSettings appSettings, Arguments arg)
        {
            if (arg.KillProcessList.Count > 0)
            {
                try
                {
                    KillRunningProcesses(arg, _isSystem, _isAdmin);
                }
                catch (ConflictingProcessRunningException)
                {
                    // Only a conflicting-process exception maps to 1602. Other exceptions
                    // propagate to the catch in Uninstall.
                    return 1602;
                }
            }

            Logger.Write("Looking if " + WorkModeDescription + " process need to be aborted due to running process", Logger.Severity.Information);
            // Under the Abort policy, if any listed skip process is running, the method returns
            // 1618 before the late pre-command or any uninstall work.
            if (arg.BlockingProcessPolicy == ScriptRunnerEnums.BlockingProcessMgmtPolicy.Abort &&
                arg.SkipProcessList.Count > 0 &&
                ProcessHelper.IsProcessPresent(arg.SkipProcessList))
            {
                Logger.Write("Aborting " + WorkModeDescription + " process due to running process", Logger.Severity.Information);
                return 1618;
            }

            return UninstallAfterKillingBlockingProcesses(appSettings, arg);
        }

        private int UninstallAfterKillingBlockingProcesses(AppSettings appSettings, Arguments arg)
        {
            Logger.Write("No need to abort due to the running processes", Logger.Severity.Information);
            var exitCode = RunLatePreCommandUninstall(arg);

            // A failed late pre-command stops the flow with 32767 only when
            // AbortOnPreScriptFailUninstall is set. Exit codes 0 and 3010 count as success.
            if (arg.AbortOnPreScriptFailUninstall && exitCode != 0 && exitCode != 3010)
            {
                Logger.Write("Aborting " + WorkModeDescription + " process because the prescript has failed.", Logger.Severity.Information);
                return 32767;
            }

            return UninstallAfterLatePreCommand(appSettings, arg);
        }

        private int UninstallAfterLatePreCommand(AppSettings appSettings, Arguments arg)
        {
            // Registry hooks are created before the uninstaller runs.
            CreateRegistryHooks(arg, _registryHookManager);
            var exitCode = _uninstallerFactory.CreateInstance(arg, _fileLauncherFactory).Uninstall(appSettings, arg, _isSystem, _isIntuneDeployment);
            // Shortcut deletion and the post-command run whatever exit code the uninstaller
            // returned.
            DeleteShortcuts(arg, appSettings.InstallationBehavior);

            RunPostCommandUninstall(arg, exitCode);
            return exitCode;
        }

        private int StartUninstallFlow(AppSettings installableApp, Arguments arg)
        {
            var exitCode = RunEarlyPreCommandUninstall(arg);
            // The early pre-command can block the flow only when it actually ran,
            // AbortOnPreScriptFailUninstall is set, and its code is neither 0 nor 3010.
            if (arg.RunBeforeSkipOrKillUninstall && arg.AbortOnPreScriptFailUninstall && exitCode != 0 && exitCode != 3010)
            {
                Logger.Write("Aborting " + WorkModeDescription + " process because the pre-command script has failed.", Logger.Severity.Information);
                return 32767;
            }

            return UninstallAfterEarlyPreCommand(installableApp, arg);
        }
    }
}
