using System;
using System.IO;
using System.Xml.XPath;
using BeldaVia.Exceptions;
using evlaDex.Shared.Models;
using evlaDex.Shared.Enums;

namespace BeldaVia
{
    /// <summary>
    /// Runs one uninstall in a fixed order: pre-command, kill and skip checks on processes,
    /// registry hooks, the uninstaller, shortcut removal, then the post-command.
    /// </summary>
    class UninstallationDriver:AppModifierBase
    {
        private readonly RegistryHookManager _registryHookManager; 
        private readonly IFileLauncherFactory _fileLauncherFactory;
        private readonly bool _isIntuneDeployment;
        private readonly IUninstallerFactory _uninstallerFactory;
        private readonly bool _isSystem;
        private readonly bool _isAdmin;

        public UninstallationDriver(RegistryHookManager registryHookManager,
            INotificationDisplayerFactory notificationDisplayerFactory,
            IFileLauncherFactory fileLauncherFactory, 
            IUninstallerFactory uninstallerFactory,
            IPowerShellScriptRunnerFactory powerShellScriptRunnerFactory,
            bool isSystem, 
            bool isAdmin,
            bool isIntuneDeployment)
            :base(notificationDisplayerFactory,powerShellScriptRunnerFactory)
        {
            _registryHookManager = registryHookManager ?? throw new ArgumentNullException(nameof(registryHookManager));
            _fileLauncherFactory = fileLauncherFactory ?? throw new ArgumentNullException(nameof(fileLauncherFactory));
            _uninstallerFactory = uninstallerFactory ?? throw new ArgumentNullException(nameof(uninstallerFactory));
            _isSystem = isSystem;
            _isAdmin = isAdmin;
            _isIntuneDeployment = isIntuneDeployment;
            WorkMode = ScriptRunnerEnums.EngineMode.AppUninstallation;
        }

        /// <summary>
        /// Any exception thrown while preparing or uninstalling becomes the exit code through its
        /// HResult. Logs are copied and pruned whatever the result.
        /// </summary>
        internal int Uninstall(AppSettings appSettings, Arguments arg, Arguments overridingArguments)
        {
            int returnCode;
            try
            {
                Logger.Write($"Preparing to uninstall: [{appSettings.VendorName}] - [{appSettings.ProductName}] using auto-detection.",
                    Logger.Severity.Information);
                // Overrides are applied before validation, so the values that get validated are
                // the ones that are used.
                OverrideArguments(arg,overridingArguments);
                ValidateSettings(arg, appSettings);

                Logger.Write($"Ready to uninstall: [{appSettings.VendorName}] - [{appSettings.ProductName}] - [Package ID: {appSettings.PackageID}] - " +
                             $"[Update ID: {arg.UpdateId}] - [Sdp Title: {arg.SdpTitle}]", Logger.Severity.Information);
                returnCode = PerformUninstallation(appSettings, arg);
            }
            catch (Exception ex)
            {

                Logger.Write($"An error occurred while preparing the uninstallation of the application: {ex.Message}", Logger.Severity.Errors);
                returnCode = ex.HResult;
            }

            CopyInstallationLog(returnCode, arg);
            LogHelper.PruneLogs(LogHelper.GetFolderPath(arg.LoggingPath),arg.LogRetentionDays);
            // Notification state is cleaned only for 0, 3010 or 1641. Any other code returns here
            // and leaves the registry key and the notification folder in place.
            if (returnCode != 0 && returnCode != 3010 && returnCode != 1641) return returnCode;
            //Clean Up UINotification 
            UiNotificationHelper.CleanUpUINotificationRegKey(arg, _isSystem);
            UiNotificationHelper.CleanUpUINotificationFolder();

            return returnCode;
        }

        private int PerformUninstallation(AppSettings appSettings, Arguments arg)
        {
            int returnCode;
            var mainFileType = GetFileType(arg.MainFile);
            // 1618 is returned only when the main file is not an executable and no uninstall
            // script file exists. It also needs the main file to be neither MSI nor MSP, or
            // IsMsiExecAvailable to return false.
            if (mainFileType != ScriptRunnerEnums.FileType.EXE && 
                !File.Exists(arg.UninstallScriptPath) && 
                (mainFileType!=ScriptRunnerEnums.FileType.MSI && mainFileType!=ScriptRunnerEnums.FileType.MSP
                 || !IsMsiExecAvailable()))
            {
                Logger.Write("MsiExec is already running (1618).", Logger.Severity.Warning);
                returnCode = (int)ScriptRunnerExitCode.ERROR_INSTALL_ALREADY_RUNNING;
            }
            else
            {
                returnCode = StartUninstallFlow(appSettings, arg);
            }

            return returnCode;
        }

        /// <summary>
        /// Exactly one of the early and late pre-commands runs, chosen by
        /// RunBeforeSkipOrKillUninstall. An empty command counts as exit code 0.
        /// </summary>
        private int RunEarlyPreCommandUninstall(Arguments arg)
        {
            if (arg.RunBeforeSkipOrKillUninstall && !string.IsNullOrEmpty(arg.PreCommandUninstall))
            {
                return RunFile(_fileLauncherFactory,arg.PreCommandUninstall, arg.PreCommandArgUninstall);
            }
            return 0;
        }
        private int RunLatePreCommandUninstall(Arguments arg)
        {
            if (!arg.RunBeforeSkipOrKillUninstall && !string.IsNullOrEmpty(arg.PreCommandUninstall))
            {
                return RunFile(_fileLauncherFactory,arg.PreCommandUninstall, arg.PreCommandArgUninstall);
            }
            return 0;
        }

        private void RunPostCommandUninstall(Arguments arg, int exitCode)
        {
            if (!string.IsNullOrEmpty(arg.PostCommandUninstall))
            {
                // The %ReturnCode% token is overwritten in the argument in place. After the first
                // call the token is gone, so a second call would keep the first code.
                arg.PostCommandArgUninstall = TokenTranslator.ReplaceToken(arg.PostCommandArgUninstall, TokenTranslator.TOKEN_RETURN_CODE, exitCode.ToString());
                // The post-command's exit code is discarded and never changes the returned result.
                RunFile(_fileLauncherFactory,arg.PostCommandUninstall, arg.PostCommandArgUninstall);
            }
        }

        /// <summary>
        /// Processes on the kill list are killed before the skip list is checked. A conflicting
        /// process that blocks the kill ends the flow with 1602.
        /// </summary>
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
                    return 1602;
                }
            }
            
            Logger.Write($"Looking if {WorkModeDescription} process need to be aborted due to running process", Logger.Severity.Information);
            // The skip list only aborts under the KillBlockingProcesses policy, and then with
            // 1618.
            if (arg.BlockingProcessPolicy == ScriptRunnerEnums.BlockingProcessMgmtPolicy.Skip && 
                arg.SkipProcessList.Count>0 && ProcessHelper.IsProcessPresent(arg.SkipProcessList))
            {
                Logger.Write($"Aborting {WorkModeDescription} process due to running process", Logger.Severity.Information);
                return (int)ScriptRunnerExitCode.ERROR_INSTALL_ALREADY_RUNNING;
            }

            return UninstallAfterKillingBlockingProcesses(appSettings, arg);
        }

        private int UninstallAfterKillingBlockingProcesses(AppSettings appSettings, Arguments arg)
        {
            Logger.Write("No need to abort due to the running processes", Logger.Severity.Information);
            var savedExitCode = RunLatePreCommandUninstall(arg);
            // 3010 counts as success. Any other non-zero pre-command result aborts with 32767, but
            // only when AbortOnPreScriptFailUninstall is set.
            if (arg.AbortOnPreScriptFailUninstall && savedExitCode != 0 && savedExitCode != 3010)
            {
                Logger.Write($"Aborting {WorkModeDescription} process because the prescript has failed.", Logger.Severity.Information);
                return 32767;
            }

            return UninstallAfterLatePreCommand(appSettings,arg);
        }

        private int UninstallAfterLatePreCommand(AppSettings appSettings,Arguments arg)
        {
            // Registry hooks are created before the uninstaller is chosen and run.
            CreateRegistryHooks(arg, _registryHookManager);
            var uninstaller = _uninstallerFactory.CreateInstance(arg, _fileLauncherFactory);
          
            var returnCode = uninstaller.Uninstall(appSettings, arg, _isSystem, _isIntuneDeployment);
            // Shortcuts are deleted and the post-command runs whatever code the uninstaller
            // returned.
            DeleteShortcuts(arg, appSettings.InstallationBehavior);
            RunPostCommandUninstall(arg, returnCode);

            return returnCode;
        }

        private int StartUninstallFlow(AppSettings installableApp, Arguments arg)
        {
            var savedExitCode = RunEarlyPreCommandUninstall(arg);
            // The RunBeforeSkipOrKillUninstall check matters here: when it is false, the early
            // pre-command never ran, and its 0 must not be read as a result.
            if (arg.RunBeforeSkipOrKillUninstall && arg.AbortOnPreScriptFailUninstall && savedExitCode != 0 && savedExitCode != 3010)
            {
                Logger.Write($"Aborting {WorkModeDescription} process because the pre-command script has failed.", Logger.Severity.Information);
                return 32767;
            }

            return UninstallAfterEarlyPreCommand(installableApp, arg);
        }

   }
}
