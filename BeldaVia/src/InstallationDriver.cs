using System;
using System.Linq;
using System.ServiceProcess;
using BeldaVia.Exceptions;
using evlaDex.Shared.Enums;
using evlaDex.Shared.Models;
using Enums = evlaDex.Shared.Enums.ScriptRunnerEnums;

namespace BeldaVia
{
    /// <summary>
    /// Script-Runner installation driver.
    /// </summary>
    internal class InstallationDriver : AppModifierBase
    {
        /// <summary>
        /// Process launcher factory.
        /// </summary>
        private readonly IFileLauncherFactory _fileLauncherFactory;

        /// <summary>
        /// Installer factory.
        /// </summary>
        private readonly IInstallerFactory _installerFactory;

        /// <summary>
        /// Is the script running with elevated rights ?
        /// </summary>
        private readonly bool _isAdmin;

        /// <summary>
        /// Is the script run from Intune ?
        /// </summary>
        private readonly bool _isIntuneDeployment;

        /// <summary>
        /// Is the script running using SYSTEM rights ?
        /// </summary>
        private readonly bool _isSystem;

        /// <summary>
        /// Registry hook manager.
        /// </summary>
        private readonly RegistryHookManager _registryHookManager;


        #region Constructors

        /// <summary>
        /// Initializes a new instance of the <see cref="InstallationDriver"/> class.
        /// </summary>
        /// <param name="workMode">Work mode</param>
        /// <param name="registryHookManager">The registry hook manager.</param>
        /// <param name="notificationDisplayerFactory">Notification displayer factory plugin.</param>
        /// <param name="fileLauncherFactory">File launcher factory plugin.</param>
        /// <param name="installerFactory">Installer factory plugin.</param>
        /// <param name="isSystem">Are we running SYTEM account?</param>
        /// <param name="isAdmin">Are we running as administrator?</param>
        /// <param name="isIntuneDeployment">Should activate intune scenario?</param>
        public InstallationDriver(Enums.EngineMode workMode, RegistryHookManager registryHookManager,
            INotificationDisplayerFactory notificationDisplayerFactory, IFileLauncherFactory fileLauncherFactory,
            IInstallerFactory installerFactory, IPowerShellScriptRunnerFactory powerShellScriptRunnerFactory,
            bool isSystem, bool isAdmin, bool isIntuneDeployment) : base(
            notificationDisplayerFactory, powerShellScriptRunnerFactory)
        {
            // Only install and uninstall are accepted, so WorkMode always holds one of these two
            // after construction.
            if (workMode != Enums.EngineMode.AppInstallation && workMode != Enums.EngineMode.AppUninstallation)
            {
                throw new ArgumentException(
                    string.Format("Invalid work mode: {0}. Expected {1} or {2}.", workMode, Enums.EngineMode.AppInstallation,
                        Enums.EngineMode.AppUninstallation));
            }

            WorkMode = workMode;
            _registryHookManager = registryHookManager ?? throw new ArgumentNullException(nameof(registryHookManager));
            _fileLauncherFactory = fileLauncherFactory ?? throw new ArgumentNullException(nameof(fileLauncherFactory));
            _installerFactory = installerFactory ?? throw new ArgumentNullException(nameof(installerFactory));
            _isSystem = isSystem;
            _isAdmin = isAdmin;
            _isIntuneDeployment = isIntuneDeployment;
        }

        #endregion

        #region Methods

        /// <summary>
        /// Perform application install.
        /// </summary>
        /// <param name="appSettings">Application settings to use for install.</param>
        /// <param name="arg">The effective arguments passed to the script runner.</param>
        /// <param name="overridingArguments">The arguments to apply to override the current arguments (if not null).</param>
        /// <returns>Process exit code.</returns>
        internal int Install(AppSettings appSettings, Arguments arg, Arguments overridingArguments = null)
        {
            int exitCode;

            try
            {
                Logger.Write("Command-Line arguments for Script-Runner are: " + appSettings.CommandLine,
                    Logger.Severity.Debug);
                Logger.Write(
                    "Product Name: App - " + appSettings.ProductName + " : Args - " + arg.ProductName +
                    ", Vendor Name: App - " + appSettings.VendorName + " : Args - " + arg.VendorName + ", Version: App - " +
                    appSettings.ApplicationVersionFilter + " : Args - " + arg.Version, Logger.Severity.Debug);
                // Overrides are merged into arg before validation, so the merged values are what
                // ValidateSettings checks.
                OverrideArguments(arg, overridingArguments);
                ValidateSettings(arg, appSettings);
                Logger.Write(
                    "Ready to install: [" + appSettings.VendorName + "] - [" + appSettings.ProductName + "] - [" +
                    appSettings.ApplicationVersionFilter + "] - [Package ID: " + appSettings.PackageID + "] - " +
                    string.Format("[Update ID: {0}] - [Sdp Title: {1}]", arg.UpdateId, arg.SdpTitle),
                    Logger.Severity.Information);

                // Everything up to and including the installer run is inside this try, so an
                // exception here never leaves Install and becomes the exit code instead.
                exitCode = PerformInstallation(appSettings, arg);
            }
            catch (Exception e)
            {
                Logger.Write("An error occurred while preparing the installation of the application: " + e.Message,
                    Logger.Severity.Errors);
                // Exception HResults are normally negative, so they never match the success codes
                // handled below.
                exitCode = e.HResult;
            }

            // Log copy and pruning run after both success and failure, but they are outside the
            // try, so an exception from them escapes Install.
            CopyInstallationLog(exitCode, arg);

            LogHelper.PruneLogs(LogHelper.GetFolderPath(arg.LoggingPath), arg.LogRetentionDays);

            // 0, 3010 (success, reboot required) and 1641 (success, reboot started) are the
            // Windows Installer success codes. Notification state is cleared only for these, so it
            // is kept after a failure or an abort.
            switch (exitCode)
            {
                case 0:
                case 3010:
                case 1641:
                    UiNotificationHelper.CleanUpUINotificationRegKey(arg, _isSystem);
                    UiNotificationHelper.CleanUpUINotificationFolder();
                    break;
            }

            Logger.Write(string.Format("End of installation. Exit code is: {0}", exitCode), Logger.Severity.Information);
            return exitCode;
        }

        /// <summary>
        /// If Arguments.AdditionalArg is not empty, add it to the main argument.
        /// </summary>
        /// <param name="arg">The arguments.</param>
        private static void AddAdditionalArgument(Arguments arg)
        {
            if (!string.IsNullOrEmpty(arg.AdditionalArg))
            {
                // The space goes in only when MainArg already has text, so an empty MainArg gets
                // no leading space.
                arg.MainArg = arg.MainArg + (!string.IsNullOrEmpty(arg.MainArg) ? " " : string.Empty) + arg.AdditionalArg;
                Logger.Write("New main argument: " + arg.MainArg, Logger.Severity.Information);
            }
        }

        /// <summary>
        /// Add transform to main argument.
        /// </summary>
        /// <param name="arg">Arguments.</param>
        private static void AddTransformFile(Arguments arg)
        {
            if (!string.IsNullOrEmpty(arg.TransformFile))
            {
                // Example: an empty MainArg with TransformFile "a.mst" becomes "TRANSFORMS=a.mst".
                arg.MainArg = arg.MainArg + (!string.IsNullOrEmpty(arg.MainArg) ? " " : string.Empty) + "TRANSFORMS=" +
                              arg.TransformFile;
                Logger.Write("New main argument: " + arg.MainArg, Logger.Severity.Information);
            }
        }

        /// <summary>
        /// Force self-updater to be disabled if the option was given.
        /// </summary>
        private static void DisableSelfUpdaters(Arguments arg)
        {
            // Actions run in list order, and only when the option is set.
            if (arg.DisableSelfUpdaters && arg.SelfUpdaterActions.Count != 0)
            {
                foreach (var action in arg.SelfUpdaterActions)
                {
                    action.Run();
                }
            }
        }

        /// <summary>
        /// Run install phase after early precommand.
        /// </summary>
        /// <param name="appSettings">Settings of the application to install.</param>
        /// <param name="arg">Arguments to use.</param>
        /// <returns>Exit code.</returns>
        private int InstallAfterEarlyPreCommand(AppSettings appSettings, Arguments arg)
        {
            // Killing is handled before the skip check below.
            if (arg.KillProcessList.Count > 0)
            {
                try
                {
                    KillRunningProcesses(arg, _isSystem, _isAdmin);
                }
                catch (ConflictingProcessRunningException)
                {
                    // A conflicting process ends the run here, before the late pre-command,
                    // registry hooks or installer.
                    return 1602; // 1602: User cancelled installation
                }
            }

            Logger.Write("Looking if " + WorkModeDescription + " process need to be aborted due to running process",
                Logger.Severity.Information);
            // The run is skipped only under the SkipOrKill policy and only if a listed process is
            // running.
            if (arg.BlockingProcessPolicy == Enums.BlockingProcessMgmtPolicy.Skip && arg.SkipProcessList.Count > 0 &&
                ProcessHelper.IsProcessPresent(arg.SkipProcessList))
            {
                Logger.Write("Aborting " + WorkModeDescription + " process due to running process",
                    Logger.Severity.Information);
                return (int)ScriptRunnerExitCode.ERROR_INSTALL_ALREADY_RUNNING; // 1618: Another installation is already in progress
            }

            return InstallAfterKillingBlockingProcesses(appSettings, arg);
        }

        /// <summary>
        /// Run install phase after killing blocking processes.
        /// </summary>
        /// <param name="appSettings">Settings of the application to install.</param>
        /// <param name="arg">Arguments to use.</param>
        /// <returns>Exit code.</returns>
        private int InstallAfterKillingBlockingProcesses(AppSettings appSettings, Arguments arg)
        {
            Logger.Write("No need to abort due to the running processes", Logger.Severity.Information);

            // The pre-command runs here only if it did not run early. Otherwise this returns 0,
            // and the abort check below cannot fire.
            var exitCode = RunLatePreCommandInstall(arg);
            // 3010 counts as success, like 0. Each abort has its own code: 32767 for the
            // pre-command, 32769 for the required prescript and 32768 for the recommended
            // prescript.
            if (arg.AbortOnPreScriptFail && exitCode != 0 && exitCode != 3010)
            {
                Logger.Write("Aborting " + WorkModeDescription + " process because the prescript has failed.",
                    Logger.Severity.Information);
                return 32767;
            }

            return InstallAfterLatePreCommandInstall(appSettings, arg);
        }

        /// <summary>
        /// Run install phase after late pre-command install.
        /// </summary>
        /// <param name="appSettings">Settings of the application to install.</param>
        /// <param name="arg">Arguments to use.</param>
        /// <returns>Exit code.</returns>
        private int InstallAfterLatePreCommandInstall(AppSettings appSettings, Arguments arg)
        {
            // Registry hooks are created before either prescript runs.
            CreateRegistryHooks(arg, _registryHookManager);
            var exitCode = RunRequiredPreScriptInstall(arg);
            if (arg.RequiredPreScriptAbortOnFail && exitCode != 0 && exitCode != 3010)
            {
                Logger.Write("Aborting " + WorkModeDescription + " process because the required prescript script has failed.",
                    Logger.Severity.Information);
                return 32769;
            }

            var recommendedPreScriptExitCode = RunRecommendedPreScriptInstall(arg);
            if (arg.RecommendedPreScriptAbortOnFail && recommendedPreScriptExitCode != 0 && recommendedPreScriptExitCode != 3010)
            {
                Logger.Write("Aborting " + WorkModeDescription + " process because the recommended prescript script has failed.",
                    Logger.Severity.Information);
                return 32768;
            }

            // A new installer is created for each run. It uses the same file launcher factory as
            // the scripts.
            var installerExitCode = _installerFactory.CreateInstance(_fileLauncherFactory).Install(WorkMode, appSettings, arg, _isSystem, _isIntuneDeployment);

            // The steps from here on run whatever the installer returned, failure codes included.
            DeleteShortcuts(arg, appSettings.InstallationBehavior);
            DisableSelfUpdaters(arg);
            // Post steps run in a fixed order: required, recommended, then the post-command. Their
            // own results are ignored, and the installer's code is returned.
            RunRequiredPostScriptInstall(arg, installerExitCode);
            RunRecommendedPostScriptInstall(arg, installerExitCode);
            RunPostScriptInstall(arg, installerExitCode);

            return installerExitCode;
        }

        /// <summary>
        /// Install an application from parameter in command line.
        /// </summary>
        /// <param name="appSettings">Application settings.</param>
        /// <param name="arg">Script runner command line arguments.</param>
        /// <returns>Installation exit code.</returns>
        /// <remarks>This method is synchronous.</remarks>
        private int PerformInstallation(AppSettings appSettings, Arguments arg)
        {
            var exitCode = 0;
            // Order matters: transform first, then the additional argument, then /qn in front for
            // MSI/MSP. Example: an empty MainArg with "a.mst" and "REBOOT=0" ends as "/qn
            // TRANSFORMS=a.mst REBOOT=0".
            AddTransformFile(arg);
            AddAdditionalArgument(arg);
            // The logging path is set after validation and before any file is started.
            LogHelper.InitializeLoggingPath(arg, _isSystem, _isIntuneDeployment);

            var fileType = GetFileType(arg.MainFile);

            if (fileType == Enums.FileType.MSI || fileType == Enums.FileType.MSP) // MSI or MSP
            {
                // /qn is the msiexec quiet, no-UI switch. It is placed in front of everything
                // already in MainArg.
                arg.MainArg = "/qn" + (!string.IsNullOrEmpty(arg.MainArg) ? " " + arg.MainArg : string.Empty);
                Logger.Write("New main argument: " + arg.MainArg, Logger.Severity.Information);
            }

            // Executables and scripts start directly. MSI and MSP start only if IsMsiExecAvailable
            // returns true. Any other file type also reaches the else branch and returns 1618.
            if (fileType == Enums.FileType.EXE || fileType == Enums.FileType.BAT ||
                fileType == Enums.FileType.VBS || fileType == Enums.FileType.PS1 ||
                fileType == Enums.FileType.CMD ||
                (fileType == Enums.FileType.MSI || fileType == Enums.FileType.MSP) && IsMsiExecAvailable())
            {
                exitCode = StartInstallFlow(appSettings, arg);
            }
            else
            {
                Logger.Write("MsiExec is already running (1618).", Logger.Severity.Warning);
                exitCode = (int)ScriptRunnerExitCode.ERROR_INSTALL_ALREADY_RUNNING;
            }

            // On success, cleanup runs here before Install copies and prunes logs. Install repeats
            // it for the same codes.
            switch (exitCode)
            {
                case 0:
                case 3010:
                case 1641:
                    UiNotificationHelper.CleanUpUINotificationRegKey(arg, _isSystem);
                    UiNotificationHelper.CleanUpUINotificationFolder();
                    break;
            }

            return exitCode;
        }

        /// <summary>
        /// Run pre-command install.
        /// </summary>
        /// <param name="arg">Script runner command line arguments.</param>
        /// <remarks>This method is synchronous.</remarks>
        private int RunEarlyCommandInstall(Arguments arg)
        {
            int exitCode = 0;
            // RunBeforeSkipOrKill gives PreCommand exactly one slot: here, before process
            // handling, or in RunLatePreCommandInstall after it. With no PreCommand, this returns
            // 0.
            if (arg.RunBeforeSkipOrKill && !string.IsNullOrEmpty(arg.PreCommand))
            {
                exitCode = RunFile(_fileLauncherFactory, arg.PreCommand, arg.PreCommandArg);
            }

            return exitCode;
        }

        /// <summary>
        /// Run pre-command install.
        /// </summary>
        /// <param name="arg">Script runner command line arguments.</param>
        /// <remarks>This method is synchronous.</remarks>
        private int RunLatePreCommandInstall(Arguments arg)
        {
            if (!arg.RunBeforeSkipOrKill && !string.IsNullOrEmpty(arg.PreCommand))
            {
                return RunFile(_fileLauncherFactory, arg.PreCommand, arg.PreCommandArg);
            }

            return 0; // Simulate successful result
        }

        /// <summary>
        /// Run post-command install.
        /// </summary>
        /// <param name="arg">Script runner command line arguments.</param>
        /// <param name="exitCode">Application install exit code.</param>
        /// <remarks>This method is synchronous.</remarks>
        private void RunPostScriptInstall(Arguments arg, int exitCode)
        {
            if (!string.IsNullOrEmpty(arg.PostCommand))
            {
                // The replaced text is stored back into arg, so a later call no longer finds
                // %ReturnCode% in PostCommandArg.
                arg.PostCommandArg = TokenTranslator.ReplaceToken(arg.PostCommandArg, "%ReturnCode%",
                    exitCode.ToString());
                RunFile(_fileLauncherFactory, arg.PostCommand, arg.PostCommandArg);
            }
        }

        /// <summary>
        /// Run the recommended post-install script.
        /// </summary>
        /// <param name="arg">Script runner command line arguments.</param>
        /// <param name="exitCode">Application install exit code.</param>
        /// <remarks>This method is synchronous.</remarks>
        private void RunRecommendedPostScriptInstall(Arguments arg, int exitCode)
        {
            if (!string.IsNullOrEmpty(arg.RecommendedPostScriptPath))
            {
                // The argument is written back into arg, as for the post-command.
                arg.RecommendedPostScriptArgument = TokenTranslator.ReplaceToken(
                    arg.RecommendedPostScriptArgument, "%ReturnCode%", exitCode.ToString());

                RunFile(_fileLauncherFactory, arg.RecommendedPostScriptPath, arg.RecommendedPostScriptArgument);
            }
        }

        /// <summary>
        /// Run the recommended pre-install script.
        /// </summary>
        /// <param name="arg">Script runner command line arguments.</param>
        /// <remarks>This method is synchronous.</remarks>
        private int RunRecommendedPreScriptInstall(Arguments arg)
        {
            // Returning 0 when no path is given means RecommendedPreScriptAbortOnFail has no
            // effect without a script.
            return !string.IsNullOrEmpty(arg.RecommendedPreScriptPath)
                ? RunFile(_fileLauncherFactory, arg.RecommendedPreScriptPath, arg.RecommendedPreScriptArgument)
                : 0; // simulate success if no script specified
        }

        /// <summary>
        /// Run the required post-install script.
        /// </summary>
        /// <param name="arg">Script runner command line arguments.</param>
        /// <param name="exitCode">Application install exit code.</param>
        /// <remarks>This method is synchronous.</remarks>
        private void RunRequiredPostScriptInstall(Arguments arg, int exitCode)
        {
            if (!string.IsNullOrEmpty(arg.RequiredPostScriptPath))
            {
                // The argument is written back into arg, as for the post-command.
                arg.RequiredPostScriptArgument = TokenTranslator.ReplaceToken(
                    arg.RequiredPostScriptArgument, "%ReturnCode%", exitCode.ToString());

                RunFile(_fileLauncherFactory, arg.RequiredPostScriptPath, arg.RequiredPostScriptArgument);
            }
        }

        /// <summary>
        /// Run the required pre-install script.
        /// </summary>
        /// <param name="arg">Script runner command line arguments.</param>
        /// <remarks>This method is synchronous.</remarks>
        private int RunRequiredPreScriptInstall(Arguments arg)
        {
            // Returning 0 when no path is given means RequiredPreScriptAbortOnFail has no effect
            // without a script.
            return !string.IsNullOrEmpty(arg.RequiredPreScriptPath)
                ? RunFile(_fileLauncherFactory, arg.RequiredPreScriptPath, arg.RequiredPreScriptArgument)
                : 0; // simulate success if no script specified
        }

        /// <summary>
        /// Start install flow for an application.
        /// </summary>
        /// <param name="appSettings">Application settings.</param>
        /// <param name="arg">Script runner command line arguments.</param>
        /// <returns>Application exit code.</returns>
        /// <remarks>This method is synchronous.</remarks>
        private int StartInstallFlow(AppSettings appSettings, Arguments arg)
        {
            int exitCode = RunEarlyCommandInstall(arg);
            // Only a failed early pre-command aborts here. 3010 is treated as success.
            if (arg.RunBeforeSkipOrKill && arg.AbortOnPreScriptFail && exitCode != 0 && exitCode != 3010)
            {
                Logger.Write("Aborting " + WorkModeDescription + " process because the pre-command script has failed.", Logger.Severity.Information);
                return 32767;
            }
            return InstallAfterEarlyPreCommand(appSettings, arg);
        }

        #endregion
    }
}
