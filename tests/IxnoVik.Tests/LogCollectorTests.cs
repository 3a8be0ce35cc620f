using System;
using System.IO;
using System.IO.Compression;
using System.Linq;
using Microsoft.Win32;
using Xunit;

namespace IxnoVik.Tests
{
    public class LogCollectorTests
    {
        private const string BaseKey = @"SOFTWARE\RallaTix Publishing Service";
        private const string Settings = "<CoreSettings ApiKey=\"k-1\"><Password>p@ss</Password><ClientSecret>s3</ClientSecret><SiteCode>ABC</SiteCode></CoreSettings>";

        // Mono keeps HKLM in files; this points it at a private folder before the first registry access.
        static LogCollectorTests()
        {
            Environment.SetEnvironmentVariable("MONO_REGISTRY_PATH", NewDir("reg"));
        }

        private static string NewDir(string name)
        {
            string dir = Path.Combine(Path.GetTempPath(), "IxnoVikTests-" + Guid.NewGuid().ToString("N"), name);
            Directory.CreateDirectory(dir);
            return dir;
        }

        private static string Write(string dir, string relative, string text = "x")
        {
            string path = Path.Combine(dir, relative);
            Directory.CreateDirectory(Path.GetDirectoryName(path));
            File.WriteAllText(path, text);
            return path;
        }

        private static string NewInstallDir()
        {
            string install = NewDir("install");
            Write(install, "RallaTix-PublishingHistory.csv");
            Write(install, "CoreSettings.xml", Settings);
            Write(install, "Settings.cab");
            Write(install, "readme.txt");
            Write(install, Path.Combine("Backup", "CoreSettings-1.xml"), Settings);
            Write(install, Path.Combine("Backup", "Settings-1.cab"));
            return install;
        }

        private static ZipArchive Open(string zip) => ZipFile.OpenRead(zip);

        private static string Read(ZipArchive zip, string entry)
        {
            using (var reader = new StreamReader(zip.GetEntry(entry).Open()))
            {
                return reader.ReadToEnd();
            }
        }

        [Fact]
        public void Collect_ParsesSwitchesAndArchivesTheFilesItFinds()
        {
            string install = NewInstallDir();
            string logPath = NewDir("svc");
            Write(logPath, Path.Combine("Logs", "svc.log"));
            Write(logPath, Path.Combine("Logs", "notes.txt"));
            Registry.LocalMachine.DeleteSubKeyTree(BaseKey, false);
            using (var key = Registry.LocalMachine.CreateSubKey(BaseKey))
            {
                key.SetValue("Path", install);
                key.SetValue("LogPath", logPath);
            }
            string output = NewDir("out");

            string zipPath = LogCollector.Collect(new[] { "/ArchivePath=\"" + output + "\"", "/CompanyName=A Co" });

            Assert.Equal(output, Path.GetDirectoryName(zipPath));
            Assert.StartsWith("ACo-VELVERENPublisherDiagFiles-", Path.GetFileName(zipPath));
            using (var zip = Open(zipPath))
            {
                var names = zip.Entries.Select(e => e.FullName).OrderBy(n => n).ToArray();
                Assert.Equal(new[]
                {
                    @"Backups\CoreSettings-1.xml", @"Backups\Settings-1.cab", @"RallaTix\CoreSettings.xml",
                    @"RallaTix\RallaTix-PublishingHistory.csv", @"RallaTix\Settings.cab", @"Service Logs\svc.log"
                }, names);
                Assert.Equal(Settings, Read(zip, @"RallaTix\CoreSettings.xml"));
            }
        }

        [Fact]
        public void Collect_WithRedaction_DropsSettingsCabsAndMasksSecrets_ReadingTheClientMirror()
        {
            string install = NewInstallDir();
            // No Logs folder below the configured path: the path itself holds the service logs.
            string logPath = NewDir("svc");
            Write(logPath, "svc.log");
            Registry.LocalMachine.DeleteSubKeyTree(BaseKey, false);
            using (var key = Registry.LocalMachine.CreateSubKey(BaseKey + @"\Client"))
            {
                key.SetValue("Path", install);
                key.SetValue("LogPath", logPath);
            }

            string zipPath = LogCollector.Collect(new[] { "/ArchivePath=" + NewDir("out"), "/RedactSettings=true" });

            const string redacted = "<CoreSettings ApiKey=\"[REDACTED]\"><Password>[REDACTED]</Password><ClientSecret>[REDACTED]</ClientSecret><SiteCode>ABC</SiteCode></CoreSettings>";
            Assert.StartsWith("VELVERENPublisherDiagFiles-", Path.GetFileName(zipPath));
            using (var zip = Open(zipPath))
            {
                Assert.DoesNotContain(zip.Entries, e => e.FullName.EndsWith(".cab"));
                Assert.Equal(redacted, Read(zip, @"RallaTix\CoreSettings.xml"));
                Assert.Equal(redacted, Read(zip, @"Backups\CoreSettings-1.xml"));
                Assert.NotNull(zip.GetEntry(@"Service Logs\svc.log"));
            }
        }

        [Fact]
        public void DiagArgs_KeepsLoneQuotes_LastValueWins_AndIgnoresOtherRedactValues()
        {
            var args = new DiagArgs(new[] { "/archivepath=\"C:\\a", "/SiteCode=X", "/sitecode=ABC", "/CompanyName=\"A/B Co\"", "/RedactSettings=yes" });

            Assert.Equal("\"C:\\a", args.ArchivePath);
            Assert.Equal("ABC", args.SiteCode);
            Assert.Equal("A_BCo", args.CompanyName);
            Assert.False(args.RedactSettings);
        }

        [Fact]
        public void EffectiveLogDirectory_AppendsLogsUnlessThePathEndsInLogs()
        {
            Assert.Equal(Path.Combine("app", "Logs"), PublisherUiLogPaths.GetEffectiveLogDirectory("app"));
            Assert.Equal("app/logs/", PublisherUiLogPaths.GetEffectiveLogDirectory("app/logs/"));
            Assert.Equal(" ", PublisherUiLogPaths.GetEffectiveLogDirectory(" "));
        }

        [Fact]
        public void LegacyCleanup_DeletesOnlyWholeNameMatchesInTheTopLogFolder()
        {
            string root = NewDir("app");
            string logs = Path.Combine(root, "Logs");
            string formatA = Write(logs, "RallaTix-2024-01-02T03_04_05.lo_");
            string formatB = Write(logs, "RallaTix-host-1-20240102-030405.log");
            string[] kept =
            {
                Write(logs, "RallaTix.log"),
                Write(logs, "RallaTix-20240102-030405.log.bak"),
                Write(logs, "MyRallaTix-20240102-030405.log"),
                Write(logs, Path.Combine("sub", "RallaTix-20240102-030405.log"))
            };
            string message = null;

            Assert.Equal(2, LegacyLogCleanup.DeleteLegacyRolledLogs(root, m => message = m));

            Assert.False(File.Exists(formatA) || File.Exists(formatB));
            Assert.All(kept, path => Assert.True(File.Exists(path)));
            Assert.Contains(logs, message);
            Assert.Equal(0, LegacyLogCleanup.DeleteLegacyRolledLogs(Path.Combine(root, "missing")));
            Assert.Equal(0, LegacyLogCleanup.DeleteLegacyRolledLogs(""));
        }
    }
}
