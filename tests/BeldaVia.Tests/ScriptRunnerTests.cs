using System;
using System.CodeDom.Compiler;
using System.Diagnostics;
using System.IO;
using System.Linq;
using System.Threading;
using BeldaVia;
using Microsoft.CSharp;
using Microsoft.Win32;
using Xunit;

namespace BeldaVia.Tests
{
    /// <summary>
    /// Runs the script runner through its own Main, with a Package.xml beside it as a published package has.
    /// The tests share that file, so they run one after another.
    /// </summary>
    public class ScriptRunnerTests : IDisposable
    {
        private const string CcmLogKey = @"SOFTWARE\Microsoft\CCM\Logging\@Global";
        private const string UninstallKey = @"SOFTWARE\Microsoft\Windows\CurrentVersion\Uninstall\";

        private readonly string _folder = Path.Combine(Path.GetTempPath(), "beldavia-" + Guid.NewGuid().ToString("N"));
        private readonly string _logFolder;
        private readonly string _recorder;
        private readonly string _packageFile = Path.Combine(Path.GetDirectoryName(typeof(Arguments).Assembly.Location), "Package.xml");

        // A managed program that records its arguments beside itself and exits with the given code.
        private static void CompileRecorder(string path, int exitCode)
        {
            var result = new CSharpCodeProvider().CompileAssemblyFromSource(
                new CompilerParameters { GenerateExecutable = true, OutputAssembly = path },
                "class Setup { static int Main(string[] a) { System.IO.File.WriteAllLines(System.Reflection.Assembly.GetExecutingAssembly().Location + \".args\", a); return " + exitCode + "; } }");
            Assert.Empty(result.Errors);
        }

        public ScriptRunnerTests()
        {
            Directory.CreateDirectory(_folder);
            _logFolder = Path.Combine(_folder, "logs");
            _recorder = Path.Combine(_folder, "setup.exe");
            // The installer records its arguments and exits with 3.
            CompileRecorder(_recorder, 3);
            using (var key = Registry.LocalMachine.CreateSubKey(CcmLogKey))
                key.SetValue("LogDirectory", _logFolder);
        }

        public void Dispose()
        {
            using (var key = Registry.LocalMachine.CreateSubKey(CcmLogKey))
                key.DeleteValue("LogDirectory", false);
            File.Delete(_packageFile);
            Directory.Delete(_folder, true);
        }

        private void WritePackage(string commandLine, string extra = "")
        {
            File.WriteAllText(_packageFile,
                "<?xml version=\"1.0\" encoding=\"utf-8\"?><Package><VendorName>Acme</VendorName><ProductName>Widget</ProductName>" +
                "<AppVersionFilter>1.2.3</AppVersionFilter>" + extra + "<CommandLine>" + commandLine + "</CommandLine>" +
                "<InstallationBehavior>System</InstallationBehavior><PackageID>P1</PackageID></Package>");
        }

        private string[] RecordedArguments => File.Exists(_recorder + ".args") ? File.ReadAllLines(_recorder + ".args") : null;

        private string Log => File.ReadAllText(Path.Combine(_logFolder, "RallaTix.log"));

        // A native program (a copy of sleep) that stands for a conflicting application; its process name is the
        // file name.
        private Process StartConflictingProcess(string name)
        {
            var path = Path.Combine(_folder, name);
            File.Copy("/bin/sleep", path);
            Process.Start("chmod", "+x " + path).WaitForExit();
            var process = Process.Start(new ProcessStartInfo(path, "120") { UseShellExecute = false });
            Thread.Sleep(500);
            return process;
        }

        [Fact]
        public void InstallPackageRunsMainFileWithRewrittenArgumentsAndReturnsItsExitCode()
        {
            WritePackage($"-MainFile={_recorder}ÿ-MainArg=/S /v=%VERSION%ÿ-AdditionalArg=/norestart");

            var exitCode = Program.Main(["/InstallPackage"]);

            Assert.Equal(3, exitCode);
            Assert.Equal(["/S", "/v=1.2.3", "/norestart"], RecordedArguments);
            Assert.Contains("End of installation. Exit code is: 3", Log);
        }

        [Fact]
        public void ACommandLineValueOverridesPackageXml()
        {
            WritePackage($"-MainFile={_recorder}ÿ-MainArg=/S");

            Assert.Equal(3, Program.Main(["/InstallPackage", "-MainArg=/quiet"]));
            Assert.Equal(["/quiet"], RecordedArguments);
        }

        [Fact]
        public void UninstallPackageRunsUninstallStringOfMatchingUninstallKey()
        {
            var keyName = UninstallKey + "BeldaVia-" + Guid.NewGuid().ToString("N");
            using (var key = Registry.LocalMachine.CreateSubKey(keyName))
            {
                key.SetValue("DisplayName", "Widget Tool");
                key.SetValue("DisplayVersion", "1.2.3");
                key.SetValue("UninstallString", _recorder + " /uninstall");
            }
            try
            {
                WritePackage($"-MainFile={_recorder}", "<AppNameFilter>Widget%</AppNameFilter><SilentUninstallArg>/quiet</SilentUninstallArg>");

                var exitCode = Program.Main(["/UninstallPackage"]);

                Assert.Equal(3, exitCode);
                Assert.Equal(["/quiet", "/uninstall"], RecordedArguments);
            }
            finally
            {
                Registry.LocalMachine.DeleteSubKeyTree(keyName, false);
            }
        }

        [Fact]
        public void ConflictingProcessIsClosedWhenTheNotificationAnswersCloseAndUpdate()
        {
            var name = "cfl" + new Random().Next(100000, 999999) + ".exe";
            var conflicting = StartConflictingProcess(name);
            try
            {
                // Without deferral, the notification closes and updates when its time-out passes.
                WritePackage($"-MainFile={_recorder}ÿ-KillProcessList={name}ÿ-BlockingProcessPolicy=Notifyÿ" +
                             "-NotificationPolicy=AutoCloseÿ-UserNotificationTimeOut=2ÿ-ApplicationName=Widget");

                var exitCode = Program.Main(["/InstallPackage"]);

                Assert.Contains("returns 0: Close and Update", Log);
                Assert.True(conflicting.WaitForExit(5000));
                Assert.Equal(3, exitCode);
                Assert.NotNull(RecordedArguments);
            }
            finally
            {
                if (!conflicting.HasExited) conflicting.Kill();
            }
        }

        [Fact]
        public void ConflictingProcessStaysAndNothingIsInstalledWhenTheNotificationSnoozes()
        {
            var name = "cfl" + new Random().Next(100000, 999999) + ".exe";
            var conflicting = StartConflictingProcess(name);
            try
            {
                WritePackage($"-MainFile={_recorder}ÿ-KillProcessList={name}ÿ-BlockingProcessPolicy=Notifyÿ" +
                             "-NotificationPolicy=AllowDeferÿ-DeferPolicy=Indefinitelyÿ-DeferPolicyDefaultAction=Snoozeÿ" +
                             "-UserNotificationTimeOut=2ÿ-ApplicationName=Widget");

                var exitCode = Program.Main(["/InstallPackage"]);

                Assert.Equal(1602, exitCode);
                Assert.Contains("returns 1: Ignore", Log);
                Assert.False(conflicting.HasExited);
                Assert.Null(RecordedArguments);
            }
            finally
            {
                if (!conflicting.HasExited) conflicting.Kill();
            }
        }

        [Fact]
        public void FailingRequiredPreScriptAbortsBeforeTheInstaller()
        {
            var preScript = Path.Combine(_folder, "prescript.exe");
            CompileRecorder(preScript, 1);
            WritePackage($"-MainFile={_recorder}ÿ-RequiredPreScriptPath={preScript}ÿ-RequiredPreScriptArgument=/checkÿ-RequiredPreScriptAbortOnFail");

            var exitCode = Program.Main(["/InstallPackage"]);

            Assert.Equal(32769, exitCode);
            Assert.Equal(["/check"], File.ReadAllLines(preScript + ".args"));
            Assert.Null(RecordedArguments);
        }

        [Fact]
        public void SkipPolicyAbortsWhileAListedProcessRuns()
        {
            var name = "skp" + new Random().Next(100000, 999999) + ".exe";
            var running = StartConflictingProcess(name);
            try
            {
                WritePackage($"-MainFile={_recorder}ÿ-SkipProcessList={name}ÿ-BlockingProcessPolicy=Skip");

                var exitCode = Program.Main(["/InstallPackage"]);

                Assert.Equal(1618, exitCode);
                Assert.False(running.HasExited);
                Assert.Null(RecordedArguments);
            }
            finally
            {
                if (!running.HasExited) running.Kill();
            }
        }

        [Fact]
        public void MalformedArgumentValueIsRefusedBeforeAnythingRuns()
        {
            WritePackage($"-MainFile={_recorder}");

            var exitCode = Program.Main(["/InstallPackage", "-DeferCount=many"]);

            Assert.Equal(new FormatException().HResult, exitCode);
            Assert.Null(RecordedArguments);
        }
    }
}
