using System;
using System.IO;
using System.Linq;
using System.Security.Principal;
using evlaDex.Shared.Enums;
using evlaDex.Shared.Models;

namespace BeldaVia
{
    /// <summary>
    /// RallaTix-ScriptRunner.exe: the install and uninstall command lines of a published package run it
    /// ("/InstallPackage", "/UpdatePackage", "/UninstallPackage"); the rest of its arguments come from the
    /// package's Package.xml beside it. The exit code is the one the driver gives.
    /// </summary>
    public static class Program
    {
        [STAThread]
        public static int Main(string[] args)
        {
            var isSystem = WindowsIdentity.GetCurrent().IsSystem;
            var isAdmin = new WindowsPrincipal(WindowsIdentity.GetCurrent()).IsInRole(WindowsBuiltInRole.Administrator);
            try
            {
                // Arguments given on the command line override the package's; a minified one ("-mcl=") stands
                // for the whole set.
                var overridingArguments = new Arguments(args);
                var isIntuneDeployment = overridingArguments.IsMinified;
                if (isIntuneDeployment)
                {
                    MinifiedCommandLineExpander.Expand(overridingArguments);
                }
                LogHelper.ResolveLogPath(isIntuneDeployment, isSystem);
                Logger.MinimumSeverity = TestingHelper.GetMinimumLogSeverity();
                Logger.Write($"RallaTix-ScriptRunner started on {ScriptRunnerHelper.GetOSFriendlyName()} [System: {isSystem}] [Admin: {isAdmin}]", Logger.Severity.Information);

                var appSettings = new AppSettings(FileSystemHelper.GetCurrentFolder(), false);
                var arg = new Arguments(AppSettings.ParseCommandLine(appSettings.CommandLine).Concat(args).ToArray(),
                    appSettings.ProductName, appSettings.VendorName, appSettings.ApplicationVersionFilter);

                var uninstall = overridingArguments.IsMinified ? overridingArguments.UninstallPackage : arg.UninstallPackage;
                var install = overridingArguments.IsMinified
                    ? overridingArguments.InstallPackage || overridingArguments.UpdatePackage
                    : arg.InstallPackage || arg.UpdatePackage;
                if (!install && !uninstall)
                {
                    Logger.Write("No /InstallPackage, /UpdatePackage or /UninstallPackage argument given.", Logger.Severity.Errors);
                    return 87; // ERROR_INVALID_PARAMETER
                }

                var psRunnerFactory = new PowerShellScriptRunnerFactory();
                psRunnerFactory.InitializeFactory(arg.PsadtVersion, new AdtSessionSettings(arg,
                    uninstall ? PsadtDeploymentType.Uninstall : PsadtDeploymentType.Install, PsadtInstallPhase.Installation));
                using (var fileLauncherFactory = new FileLauncherFactory())
                {
                    fileLauncherFactory.InitializeFactory(psRunnerFactory, arg.MsiInstallationTimeout);
                    var registryHookManager = new RegistryHookManager(arg.ApplicationName);
                    if (uninstall)
                    {
                        return new UninstallationDriver(registryHookManager, new NotificationDisplayerFactory(), fileLauncherFactory,
                                new UninstallerFactory(), psRunnerFactory, isSystem, isAdmin, isIntuneDeployment)
                            .Uninstall(appSettings, arg, overridingArguments);
                    }

                    return new InstallationDriver(ScriptRunnerEnums.EngineMode.AppInstallation, registryHookManager,
                            new NotificationDisplayerFactory(), fileLauncherFactory, new InstallerFactory(), psRunnerFactory,
                            isSystem, isAdmin, isIntuneDeployment)
                        .Install(appSettings, arg, overridingArguments);
                }
            }
            catch (Exception ex)
            {
                // A malformed argument value (a number, GUID or policy name) ends the run here.
                Logger.WriteException("while starting the script runner.", ex, Logger.Severity.Errors);
                Console.Error.WriteLine(ex.Message);
                return ex.HResult;
            }
        }
    }
}
