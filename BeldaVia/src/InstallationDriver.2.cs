/*
 * Runs one install or uninstall of a package and turns every outcome into an integer exit code.
 * Install logs and applies argument overrides; PerformInstallation then builds the final main
 * arguments and starts a chain of steps, each of which returns an abort code or calls the next.
 * The steps run in this order: the early pre-command, the process kill and skip checks, the late
 * pre-command, registry hooks, the required and recommended pre-scripts, the installer, and the
 * post steps. The same Arguments object is changed along the way, so later steps see what earlier
 * steps wrote into it.
 */
using System;
using System.Diagnostics;
using BeldaVia.Exceptions;
using BeldaVia.Extensions;
using BeldaVia.Helpers.FileAssociation;
using evlaDex.Shared.Classes;
using evlaDex.Shared.Enums;
using evlaDex.Shared.Models;

namespace BeldaVia
{
	internal class InstallationDriver : AppModifierBase
	{
		private readonly IFileLauncherFactory _fileLauncherFactory;
		private readonly IInstallerFactory _installerFactory;
		/// <summary>
		/// _isSystem and _isAdmin steer process killing and post-install notifications; _isSystem
		/// also drives notification cleanup and the logging path.
		/// </summary>
		private readonly bool _isAdmin;
		/// <summary>
		/// Passed only to the logging path setup and to the installer.
		/// </summary>
		private readonly bool _isIntuneDeployment;
		private readonly bool _isSystem;
		private readonly RegistryHookManager _registryHookManager;

		public InstallationDriver(ScriptRunnerEnums.EngineMode workMode, RegistryHookManager registryHookManager,
			INotificationDisplayerFactory notificationDisplayerFactory, IFileLauncherFactory fileLauncherFactory,
			IInstallerFactory installerFactory, IPowerShellScriptRunnerFactory powerShellScriptRunnerFactory, bool isSystem,
			bool isAdmin, bool isIntuneDeployment)
			: base(notificationDisplayerFactory, powerShellScriptRunnerFactory)
		{
			// A mode other than Install or Uninstall throws before any dependency is checked, so a
			// bad mode is reported even when dependencies are null.
			switch (workMode)
			{
				case ScriptRunnerEnums.EngineMode.Install:
				case ScriptRunnerEnums.EngineMode.Uninstall:
					WorkMode = workMode;
					_registryHookManager = registryHookManager ?? throw new ArgumentNullException(nameof(registryHookManager));
					_fileLauncherFactory = fileLauncherFactory ?? throw new ArgumentNullException(nameof(fileLauncherFactory));
					_installerFactory = installerFactory ?? throw new ArgumentNullException(nameof(installerFactory));
					_isSystem = isSystem;
					_isAdmin = isAdmin;
					_isIntuneDeployment = isIntuneDeployment;
					break;
				default:
					throw new ArgumentException(
						$"Invalid work mode: {workMode}. Expected {ScriptRunnerEnums.EngineMode.Install} or {ScriptRunnerEnums.EngineMode.Uninstall}.");
			}
		}

		/// <summary>
		/// Errors raised inside the try block are logged and returned as the exception's HResult
		/// rather than rethrown, so callers get an exit code instead of an exception.
		/// </summary>
		internal int Install(AppSettings appSettings, Arguments arg, Arguments overridingArguments = null)
		{
			var installResult = 0;
			try
			{
				Logger.Write("Command-Line arguments for Script-Runner are: " + appSettings.CommandLine, Logger.Severity.Debug);
				Logger.Write("Product Name: App - " + appSettings.ProductName +
				             " : Args - " + arg.ProductName + ", Vendor Name: App - " + appSettings.VendorName +
				             " : Args - " + arg.VendorName + ", Version: App - " + appSettings.ApplicationVersionFilter +
				             " : Args - " + arg.Version, Logger.Severity.Debug);

				// Runs before the Ready to install line, so that line logs the argument values as
				// they stand after the override.
				OverrideArguments(arg, overridingArguments);

				Logger.Write(@"Ready to install: [" + appSettings.VendorName + "] - [" + appSettings.ProductName + "] - [" +
				             appSettings.ApplicationVersionFilter +
				             "] - [Package ID: " +
				             appSettings.PackageID +
				             "] - " +
				             $"[Update ID: {arg.UpdateId}] - [Sdp Title: {arg.SdpTitle}]", Logger.Severity.Information);

				installResult = PerformInstallation(appSettings, arg);
			}
			catch (Exception e)
			{
				var message = $"An error occurred while preparing the installation of the application: {e.Message}";
				Logger.Write(message, Logger.Severity.Errors);

				installResult = e.HResult;
			}

			// Log copy and pruning run after both success and failure, using the final exit code.
			CopyInstallationLog(installResult, arg);
			LogHelper.PruneLogs(LogHelper.GetFolderPath(arg.LoggingPath), arg.LogRetentionDays);

			// Codes 0, 3010 and 1641 are treated as success and clear the UI notification registry
			// key and folder; PerformInstallation already did the same for these codes.
			switch (installResult)
			{
				case 0:
				case 3010:
				case 1641:
					UiNotificationHelper.CleanUpUINotificationRegKey(arg, _isSystem);
					UiNotificationHelper.CleanUpUINotificationFolder();
					break;
			}

			Logger.Write($"End of installation. Exit code is: {installResult}", Logger.Severity.Information);
			return installResult;
		}

		private static void AddAdditionalArgument(Arguments arg)
		{
			if (!string.IsNullOrEmpty(arg.AdditionalArg))
			{
				arg.MainArg +=
					(string.IsNullOrEmpty(arg.MainArg)
						? string.Empty
						: @" ")
					+ arg.AdditionalArg;
				Logger.Write("New main argument: " + arg.MainArg, Logger.Severity.Information);
			}
		}

		/// <summary>
		/// Appends TRANSFORMS=&lt;TransformFile&gt; to MainArg, with a separating space only when
		/// MainArg already has text; an empty TransformFile leaves MainArg unchanged.
		/// </summary>
		private static void AddTransformFile(Arguments arg)
		{
			if (!string.IsNullOrEmpty(arg.TransformFile))
			{
				arg.MainArg +=
					(string.IsNullOrEmpty(arg.MainArg)
						? string.Empty
						: @" ")
					+ "TRANSFORMS=" + arg.TransformFile;
				Logger.Write("New main argument: " + arg.MainArg, Logger.Severity.Information);
			}
		}

		private static void DisableSelfUpdaters(Arguments arg)
		{
			// Runs nothing unless DisableSelfUpdaters is set; otherwise each action runs in list
			// order after the installer has returned.
			if (!arg.DisableSelfUpdaters || arg.SelfUpdaterActions.Count == 0) return;
			foreach (var selfUpdaterAction in arg.SelfUpdaterActions) selfUpdaterAction.Run();
		}

		/// <summary>
		/// Second stage of the chain. It stops configured processes, then returns 1618 when the
		/// policy is Abort and a process in SkipProcessList is still running; otherwise it
		/// continues.
		/// </summary>
		private int InstallAfterEarlyPreCommand(AppSettings appSettings, Arguments arg)
		{
			if (arg.KillProcessList.Count > 0)
				try
				{
					KillRunningProcesses(arg, _isSystem, _isAdmin);
				}
				catch (ConflictingProcessRunningException)
				{
					// There are process shutdowns still running. Force abort
					return 1602;
				}

			Logger.Write(@"Looking if " + WorkModeDescription + " process need to be aborted due to running process",
				Logger.Severity.Information);
			// All three conditions are needed; under any other policy, running skip-list processes
			// do not stop the flow here.
			if (arg.BlockingProcessPolicy == ScriptRunnerEnums.BlockingProcessMgmtPolicy.Abort
			    && arg.SkipProcessList.Count > 0 && ProcessHelper.IsProcessPresent(arg.SkipProcessList))
			{
				Logger.Write(
					@"Aborting " + WorkModeDescription + " process due to running process", Logger.Severity.Information);
				return 1618;
			}


			return InstallAfterKillingBlockingProcesses(appSettings, arg);
		}

		private int InstallAfterKillingBlockingProcesses(AppSettings appSettings, Arguments arg)
		{
			Logger.Write(@"No need to abort due to the running processes",
				Logger.Severity.Information);
			// Runs PreCommand here only when RunBeforeSkipOrKill is false, so the pre-command runs
			// once, either early in StartInstallFlow or late here.
			var installResult = RunLatePreCommandInstall(arg);
			// An abort happens only when AbortOnPreScriptFail is set and the result is neither 0
			// nor 3010; the early pre-command path uses the same code, 32767.
			if (!arg.AbortOnPreScriptFail || installResult == 0 || installResult == 3010)
			{
				return InstallAfterLatePreCommandInstall(appSettings, arg);
			}

			Logger.Write(
				@"Aborting " + WorkModeDescription + " process because the prescript has failed.",
				Logger.Severity.Information);
			return 32767;
		}

		private int InstallAfterLatePreCommandInstall(AppSettings appSettings, Arguments arg)
		{
			// Hooks are created before the required pre-script, so they are in place for the
			// pre-scripts and the installer; an abort below leaves them created.
			CreateRegistryHooks(arg, _registryHookManager);
			var installResult = RunRequiredPreScriptInstall(arg);
			// Each pre-script follows the same abort rule under its own flag and has its own code:
			// 32769 when the required one fails, 32768 when the recommended one fails.
			if (!arg.RequiredPreScriptAbortOnFail || installResult == 0 || installResult == 3010)
			{
				installResult = RunRecommendedPreScriptInstall(arg);
				if (!arg.RecommendedPreScriptAbortOnFail || installResult == 0 ||
				    installResult == 3010)
				{
					// A new installer is built on each run; its return value becomes the exit code
					// of the whole flow.
					installResult = _installerFactory.CreateInstance(_fileLauncherFactory)
						.Install(WorkMode, appSettings, arg, _isSystem, _isIntuneDeployment);
					DeleteShortcuts(arg, appSettings.InstallationBehavior);

					DisableSelfUpdaters(arg);
					// Post steps run whatever the installer returned, and each receives that code;
					// their own results are ignored, so installResult is returned unchanged.
					RunRequiredPostScriptInstall(arg, installResult);
					RunRecommendedPostScriptInstall(arg, installResult);
					RunPostScriptInstall(arg, installResult);
					DisplayPostInstallationNotification(arg, _isSystem, _isAdmin, installResult);
					return installResult;
				}

				Logger.Write(
					@"Aborting " + WorkModeDescription + " process because the recommended prescript script has failed.",
					Logger.Severity.Information);
				return 32768;

			}

			Logger.Write(@"Aborting " + WorkModeDescription + " process because the required prescript script has failed.",
				Logger.Severity.Information);
			return 32769;
		}

		private int PerformInstallation(AppSettings appSettings, Arguments arg)
		{
			// Transform first, then the additional argument, then the /qn prefix for Msi/Msp: an
			// Msi with MainArg "ALLUSERS=1", TransformFile "a.mst" and AdditionalArg "REBOOT=0"
			// ends up with "/qn ALLUSERS=1 TRANSFORMS=a.mst REBOOT=0".
			AddTransformFile(arg);
			AddAdditionalArgument(arg);

			// Sets the logging path before anything is launched; Install later uses
			// arg.LoggingPath to prune logs.
			LogHelper.InitializeLoggingPath(arg, _isSystem, _isIntuneDeployment);

			int installResult;
			var fileType = GetFileType(arg.MainFile);
			if (fileType == ScriptRunnerEnums.FileType.Msi || fileType == ScriptRunnerEnums.FileType.Msp)
			{
				arg.MainArg = @"/qn" + (!string.IsNullOrEmpty(arg.MainArg) ? @" " + arg.MainArg : string.Empty);
				Logger.Write("New main argument: " + arg.MainArg, Logger.Severity.Information);
			}

			switch (fileType)
			{
				case ScriptRunnerEnums.FileType.Exe:
				case ScriptRunnerEnums.FileType.Msix:
				case ScriptRunnerEnums.FileType.AppX:
				case ScriptRunnerEnums.FileType.AppxBundle:
				case ScriptRunnerEnums.FileType.MsixBundle:
					installResult = StartInstallFlow(appSettings, arg);
					break;
				default:
					// Msi and Msp files proceed only when IsMsiExecAvailable returns true;
					// otherwise 1618 is returned without running any pre-command or the installer.
					if ((fileType == ScriptRunnerEnums.FileType.Msi || fileType == ScriptRunnerEnums.FileType.Msp) &&
					    IsMsiExecAvailable())
						installResult = StartInstallFlow(appSettings, arg);
					else
					{
						Logger.Write("MsiExec is already running (1618).", Logger.Severity.Warning);
						installResult = 1618;
					}

					break;
			}

			switch (installResult)
			{
				case 0:
				case 3010:
				case 1641:
					UiNotificationHelper.CleanUpUINotificationRegKey(arg, _isSystem);
					UiNotificationHelper.CleanUpUINotificationFolder();
					break;
			}

			return installResult;
		}

		/// <summary>
		/// Returns 0 when the pre-command is set to run late or is empty, so StartInstallFlow
		/// treats those cases as success.
		/// </summary>
		private int RunEarlyCommandInstall(Arguments arg)
		{
			var installResult = 0;
			if (arg.RunBeforeSkipOrKill)
			{
				if (!string.IsNullOrEmpty(arg.PreCommand))
				{
					installResult = RunFile(_fileLauncherFactory, arg.PreCommand, arg.PreCommandArg);
				}
			}

			return installResult;
		}

		private int RunLatePreCommandInstall(Arguments arg)
		{
			if (!arg.RunBeforeSkipOrKill)
			{
				if (!string.IsNullOrEmpty(arg.PreCommand))
				{
					return RunFile(_fileLauncherFactory, arg.PreCommand, arg.PreCommandArg);
				}
			}

			return 0;
		}

		/// <summary>
		/// Replaces %ReturnCode% in PostCommandArg with the exit code and stores the result back in
		/// arg; for example, "-code %ReturnCode%" with exit code 5 becomes "-code 5".
		/// </summary>
		private void RunPostScriptInstall(Arguments arg, int exitCode)
		{
			if (!string.IsNullOrEmpty(arg.PostCommand))
			{
				arg.PostCommandArg = TokenTranslator.ReplaceToken(arg.PostCommandArg, "%ReturnCode%", exitCode.ToString());
				RunFile(_fileLauncherFactory, arg.PostCommand, arg.PostCommandArg);
			}
		}

		private void RunRecommendedPostScriptInstall(Arguments arg, int exitCode)
		{
			if (!string.IsNullOrEmpty(arg.RecommendedPostScriptPath))
			{
				arg.RecommendedPostScriptArgument =
					TokenTranslator.ReplaceToken(arg.RecommendedPostScriptArgument, "%ReturnCode%", exitCode.ToString());
				RunFile(_fileLauncherFactory, arg.RecommendedPostScriptPath, arg.RecommendedPostScriptArgument);
			}
		}

		/// <summary>
		/// Returns 0 when no path is set, which the caller treats as success;
		/// RunRequiredPreScriptInstall works the same way.
		/// </summary>
		private int RunRecommendedPreScriptInstall(Arguments arg)
		{
			if (!string.IsNullOrEmpty(arg.RecommendedPreScriptPath))
			{
				return RunFile(_fileLauncherFactory, arg.RecommendedPreScriptPath, arg.RecommendedPreScriptArgument);
			}

			return 0;
		}

		private void RunRequiredPostScriptInstall(Arguments arg, int exitCode)
		{
			if (!string.IsNullOrEmpty(arg.RequiredPostScriptPath))
			{
				arg.RequiredPostScriptArgument =
					TokenTranslator.ReplaceToken(arg.RequiredPostScriptArgument, "%ReturnCode%", exitCode.ToString());
				RunFile(_fileLauncherFactory, arg.RequiredPostScriptPath, arg.RequiredPostScriptArgument);
			}
		}

		private int RunRequiredPreScriptInstall(Arguments arg)
		{
			if (!string.IsNullOrEmpty(arg.RequiredPreScriptPath))
			{
				return RunFile(_fileLauncherFactory, arg.RequiredPreScriptPath, arg.RequiredPreScriptArgument);
			}

			return 0;
		}

		/// <summary>
		/// Entry of the chain. The early result matters only when the pre-command ran early and
		/// AbortOnPreScriptFail is set; then any code other than 0 or 3010 aborts with 32767.
		/// </summary>
		private int StartInstallFlow(AppSettings appSettings, Arguments arg)
		{
			var installResult = RunEarlyCommandInstall(arg);
			if (!arg.RunBeforeSkipOrKill || !arg.AbortOnPreScriptFail || installResult == 0 ||
			    installResult == 3010)
			{
				return InstallAfterEarlyPreCommand(appSettings, arg);
			}
            Logger.Write(
                @"Aborting " + WorkModeDescription + " process because the pre-command script has failed.",
                Logger.Severity.Information);
            return 32767;
		}
	}
}
