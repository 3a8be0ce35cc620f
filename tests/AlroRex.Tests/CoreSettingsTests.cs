using System;
using System.IO;
using System.Linq;
using AlroRex.Settings;
using CylaTra;
using Xunit;
using static PelbeFen.Enums;

namespace AlroRex.Tests
{
    public class CoreSettingsTests : IDisposable
    {
        private const string Sentinel = "••••••••••••••••••••••••••••••••";
        private readonly string _dir = Path.Combine(Path.GetTempPath(), "AlroRexSettings_" + Guid.NewGuid().ToString("N"));
        private readonly VelverenCrypto _crypto = new VelverenCrypto("test-private-key", "test-salt-value", "0123456789abcdef");

        public CoreSettingsTests() => Directory.CreateDirectory(_dir);

        public void Dispose() => Directory.Delete(_dir, true);

        private string PathOf(string name) => Path.Combine(_dir, name);

        [Fact]
        public void Save_and_load_round_trip_keeps_values_and_encrypts_secrets()
        {
            var path = PathOf("Settings.xml");
            var saved = new CoreSettings(path, _crypto);
            saved.SmtpServer = "mail.example.test";
            saved.SmtpPort = 2525;
            saved.SmtpPassword = "smtp-secret";
            saved.ProxyMethod = ProxyMethods.ExpliciteProxyWithAuth;
            saved.ProxyUrl = "proxy.example.test";
            saved.ProxyPort = 3128;
            saved.ProxyPassword = "proxy-secret";
            saved.SmsProviderName = "cm01.example.test";
            saved.PackageUpdateOption = PackageUpdateOptions.CreateNewOne;
            saved.UnknownCVEs.Add("CVE-2020-0001");
            saved.MinimumSeverity = VellaRix.Logger.Severity.Warning;
            saved.Save();

            var text = File.ReadAllText(path);
            Assert.DoesNotContain("proxy-secret", text);
            Assert.DoesNotContain("smtp-secret", text);

            var loaded = new CoreSettings(path, _crypto, throwOnLoadFailure: true);
            Assert.Equal("mail.example.test", loaded.SmtpServer);
            Assert.Equal(2525, loaded.SmtpPort);
            Assert.Equal("smtp-secret", loaded.SmtpPassword);
            Assert.Equal(ProxyMethods.ExpliciteProxyWithAuth, loaded.ProxyMethod);
            Assert.Equal("proxy.example.test", loaded.ProxyUrl);
            Assert.Equal(3128, loaded.ProxyPort);
            Assert.Equal("proxy-secret", loaded.ProxyPassword);
            Assert.Equal(PackageUpdateOptions.CreateNewOne, loaded.PackageUpdateOption);
            Assert.Equal(new[] { "CVE-2020-0001" }, loaded.UnknownCVEs.ToArray());
            Assert.Equal(VellaRix.Logger.Severity.Warning, loaded.MinimumSeverity);
        }

        [Fact]
        public void A_clone_keeps_the_sources_passwords_and_not_their_ciphertext()
        {
            var source = new CoreSettings(PathOf("Settings.xml"), _crypto) { SmtpPassword = "smtp-secret" };

            Assert.Equal("smtp-secret", CoreSettingsMerge.Clone(source).SmtpPassword);
        }

        [Fact]
        public void Missing_file_gets_defaults_written_but_strict_load_throws_and_writes_nothing()
        {
            var strictPath = PathOf("strict.xml");
            Assert.Throws<FileNotFoundException>(() => new CoreSettings(strictPath, _crypto, throwOnLoadFailure: true));
            Assert.False(File.Exists(strictPath));

            var path = PathOf("Settings.xml");
            var defaults = new CoreSettings(path, _crypto);
            Assert.True(File.Exists(path));
            Assert.Single(defaults.IntuneTenants);
            Assert.Equal(MessagingSystem.MSTeams, defaults.MessagingTarget);
        }

        [Fact]
        public void Foreign_or_newer_documents_are_rejected_or_ignored()
        {
            var foreign = PathOf("foreign.xml");
            File.WriteAllText(foreign, "<Other version=\"1.0\" />");
            Assert.Throws<InvalidDataException>(() => new CoreSettings(foreign, _crypto, throwOnLoadFailure: true));

            var newer = PathOf("newer.xml");
            File.WriteAllText(newer, "<RallaTix-Settings version=\"2.0\"><LogMaxCount>2</LogMaxCount></RallaTix-Settings>");
            Assert.Equal(new CoreSettings().LogMaxCount, new CoreSettings(newer, _crypto, throwOnLoadFailure: true).LogMaxCount);
        }

        [Fact]
        public void Legacy_values_are_migrated_on_load()
        {
            var path = PathOf("legacy.xml");
            File.WriteAllText(path,
                "<RallaTix-Settings version=\"1.0\">" +
                "<Schedule runmissedsynconstartup=\"False\" method=\"Daily\">7:30 PM</Schedule>" +
                "<PackageUpdateOption>UpdateOnly</PackageUpdateOption>" +
                "<Proxy method=\"ExpliciteProxyWithoutAuth\"><Server name=\"http://proxy.example.test\" port=\"8080\" /></Proxy>" +
                "</RallaTix-Settings>");

            var loaded = new CoreSettings(path, _crypto, throwOnLoadFailure: true);

            var schedule = Assert.Single(loaded.SyncSchedules);
            Assert.Equal(SyncScheduleType.Daily, schedule.Recurrence.ScheduleType);
            Assert.Equal(PackageUpdateOptions.UpdateAndDistribute, loaded.PackageUpdateOption);
            Assert.Equal("proxy.example.test", loaded.ProxyUrl);
        }

        [Fact]
        public void Masked_secret_is_restored_only_while_its_target_is_unchanged()
        {
            var current = new CoreSettings { SqlLogin = "sa", SqlPassword = "sql-secret", SmsProviderName = "cm01", SmsLogin = "cm", SmsPassword = "sms-secret" };

            var sameTarget = new CoreSettings { SqlLogin = "sa", SqlPassword = Sentinel, SmsProviderName = "CM01", SmsLogin = "cm", SmsPassword = Sentinel };
            Assert.True(sameTarget.MergeSecretsFrom(current));
            Assert.Equal("sql-secret", sameTarget.SqlPassword);
            Assert.Equal("sms-secret", sameTarget.SmsPassword);

            var otherLogin = new CoreSettings { SqlLogin = "other", SqlPassword = Sentinel };
            Assert.False(otherLogin.MergeSecretsFrom(current, out var unresolved));
            Assert.Contains("WSUS SQL password", unresolved);
            Assert.Equal(Sentinel, otherLogin.SqlPassword);
        }

        [Fact]
        public void Settings_are_imported_from_a_cabinet_and_other_cabinets_are_rejected()
        {
            var source = Directory.CreateDirectory(PathOf("source")).FullName;
            var exported = new CoreSettings(Path.Combine(source, "Settings.xml"), _crypto) { LogMaxCount = 4 };
            exported.Save();
            File.WriteAllText(Path.Combine(source, "other.txt"), "x");
            var cab = PathOf("export.cab");
            FileSystem.CompressFiles(source, new[] { "Settings.xml" }, cab);
            var otherCab = PathOf("other.cab");
            FileSystem.CompressFiles(source, new[] { "other.txt" }, otherCab);

            var imported = CoreSettings.LoadFromCabinet(cab, PathOf("extract"), _crypto, throwOnLoadFailure: true);
            Assert.Equal(4, imported.LogMaxCount);
            Assert.Throws<InvalidDataException>(() => CoreSettings.LoadFromCabinet(otherCab, PathOf("extract2"), _crypto));
            Assert.False(Directory.Exists(PathOf("extract2")));
        }
    }
}
