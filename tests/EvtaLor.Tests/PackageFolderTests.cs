using Microsoft.CSharp;
using NorviNor;
using System;
using System.CodeDom.Compiler;
using System.Diagnostics;
using System.IO;
using Xunit;

namespace EvtaLor.Tests
{
    public class PackageFolderTests
    {
        [Fact]
        public void APackageFolderThatTheServiceFillsRunsTheNotificationAndTheInstall()
        {
            // The test's folder holds the service's build output.
            string serviceFolder = AppDomain.CurrentDomain.BaseDirectory;
            string package = Directory.CreateDirectory(Path.Combine(Path.GetTempPath(), "evtalor-package-" + Guid.NewGuid().ToString("N"))).FullName;
            string previousFolder = Environment.CurrentDirectory;
            // A native program (a copy of sleep) stands for a conflicting application, named by its file.
            string conflictingName = "cfl" + Guid.NewGuid().ToString("N").Substring(0, 8) + ".exe";
            File.Copy("/bin/sleep", Path.Combine(package, conflictingName));
            Process.Start("chmod", "+x " + Path.Combine(package, conflictingName)).WaitForExit();
            var conflicting = Process.Start(new ProcessStartInfo(Path.Combine(package, conflictingName), "120") { UseShellExecute = false });
            try
            {
                // The service runs in its own folder (mono-service -d), from which it copies the script runner.
                Environment.CurrentDirectory = serviceFolder;
                SynchronizationHelper.CopyScriptRunner(package);
                Environment.CurrentDirectory = previousFolder;
                // Windows holds these in the GAC; here the framework stand-ins of stubs/ sit beside the runner.
                foreach (var standIn in new[] { "System.Management.dll", "System.Management.Automation.dll" })
                {
                    File.Copy(Path.Combine(serviceFolder, standIn), Path.Combine(package, standIn));
                }
                // An installer that records its arguments and exits with 3.
                string installer = Path.Combine(package, "setup.exe");
                var compiled = new CSharpCodeProvider().CompileAssemblyFromSource(new CompilerParameters { GenerateExecutable = true, OutputAssembly = installer },
                    "class Setup { static int Main(string[] a) { System.IO.File.WriteAllLines(System.Reflection.Assembly.GetExecutingAssembly().Location + \".args\", a); return 3; } }");
                Assert.Empty(compiled.Errors);
                File.WriteAllText(Path.Combine(package, "Package.xml"),
                    "<?xml version=\"1.0\" encoding=\"utf-8\"?><Package><VendorName>Acme</VendorName><ProductName>Widget</ProductName>" +
                    "<CommandLine>-MainFile=" + installer + "ÿ-MainArg=/Sÿ-KillProcessList=" + conflictingName +
                    "ÿ-BlockingProcessPolicy=Notifyÿ-NotificationPolicy=AutoCloseÿ-UserNotificationTimeOut=2ÿ-ApplicationName=Widget</CommandLine><InstallationBehavior>System</InstallationBehavior></Package>");

                var runner = Process.Start(new ProcessStartInfo("mono", "RallaTix-ScriptRunner.exe /InstallPackage") { WorkingDirectory = package, UseShellExecute = false });
                Assert.True(runner.WaitForExit(60000));
                // The notification closes at its time-out with "Close and Update", so the runner ends the conflicting
                // process before it installs.
                Assert.Equal(3, runner.ExitCode);
                Assert.True(conflicting.HasExited);
                Assert.Equal(new[] { "/S" }, File.ReadAllLines(installer + ".args"));
            }
            finally
            {
                if (!conflicting.HasExited) conflicting.Kill();
                Environment.CurrentDirectory = previousFolder;
                Directory.Delete(package, true);
            }
        }
    }
}
