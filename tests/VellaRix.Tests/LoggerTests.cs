using System;
using System.IO;
using System.Linq;
using VellaRix;
using Xunit;

namespace VellaRix.Tests
{
    // Logger is static, so every test that writes through it stays in this one class.
    public class LoggerTests : IDisposable
    {
        private readonly string _folder = Path.Combine(Path.GetTempPath(), "vellarix-" + Guid.NewGuid().ToString("N"));

        // SetLogPath also writes the service's registry LogPath; Dispose puts the machine's value back.
        private readonly object _registryLogPath = Microsoft.Win32.Registry.GetValue(ServiceKey, "LogPath", null);
        private const string ServiceKey = @"HKEY_LOCAL_MACHINE\SOFTWARE\RallaTix Publishing Service";

        public LoggerTests()
        {
            Logger.SetLogPath(_folder);
            Logger.MinimumSeverity = Logger.Severity.Debug;
        }

        public void Dispose()
        {
            using (var key = Microsoft.Win32.Registry.LocalMachine.OpenSubKey(@"SOFTWARE\RallaTix Publishing Service", true))
            {
                if (_registryLogPath == null) key?.DeleteValue("LogPath", false);
                else key?.SetValue("LogPath", _registryLogPath);
            }
            Directory.Delete(_folder, true);
        }

        private static string[] LogLines() => File.ReadAllLines(Logger.FullPath);

        [Fact]
        public void Write_AppendsCmTraceLineAtOrAboveMinimumSeverity()
        {
            Logger.MinimumSeverity = Logger.Severity.Warning;
            Logger.Write("dropped", Logger.Severity.Information);
            Logger.Write("kept", Logger.Severity.Errors);

            string line = Assert.Single(LogLines());
            Assert.StartsWith("<![LOG[kept]LOG]!><time=\"", line);
            Assert.Contains("component=\"LoggerTests", line);
            Assert.Contains("type=\"3\"", line);
        }

        [Fact]
        public void WriteException_LogsInnermostErrorOrEachAggregatedOne()
        {
            var outer = new InvalidOperationException("outer", new IOException("disk full"));
            Logger.WriteException("while saving", outer);
            Logger.WriteException("while syncing", new AggregateException(new TimeoutException("slow"), new IOException("gone")));

            string log = File.ReadAllText(Logger.FullPath);
            Assert.Contains($"An error occurred while saving: disk full [System.IO.IOException] HResult: {outer.HResult}", log);
            Assert.Contains("---> slow [System.TimeoutException]", log);
            Assert.Contains("---> gone [System.IO.IOException]", log);
        }

        [Fact]
        public void Write_RollsOverLargeLogAndKeepsOneSlotFree()
        {
            Logger.MaximumFileSize = 1;
            Logger.MaximumLogCount = 2;
            File.WriteAllText(Path.Combine(_folder, "RallaTix-20200101-000000.log"), "old");
            File.WriteAllText(Path.Combine(_folder, "RallaTix-20200102-000000.log"), "old");
            File.WriteAllText(Logger.FullPath, new string('x', 1048577));

            Logger.Write("fresh");

            string rolled = Assert.Single(Directory.GetFiles(_folder, "RallaTix-*.log"));
            Assert.Equal(1048577, new FileInfo(rolled).Length);
            Assert.Contains("[fresh]", Assert.Single(LogLines()));
        }

        [Fact]
        public void PerfTimerLogger_LogsStartProgressAndFinish()
        {
            using (var timer = new PerfTimerLogger("Catalog import", progressLoggingInterval: 1))
            {
                System.Threading.Thread.Sleep(300);
            }

            string[] lines = LogLines();
            Assert.Equal(3, lines.Length);
            Assert.Contains("[Catalog import started]", lines[0]);
            Assert.Contains("[Catalog import in progress... [Elapsed Time: 00:00:00]]", lines[1]);
            Assert.Contains("[Catalog import finished with Elapsed Time: 0 minutes", lines[2]);
        }
    }
}
