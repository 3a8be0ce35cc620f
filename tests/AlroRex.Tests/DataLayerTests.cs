using System;
using System.Collections.Generic;
using System.Data.SqlClient;
using System.IO;
using System.Linq;
using System.Reflection;
using System.Threading;
using System.Threading.Tasks;
using AlroRex.ConfigMgr;
using AlroRex.Events;
using AlroRex.Factories;
using AlroRex.Factories.Interfaces;
using AlroRex.Net;
using AlroRex.Reporting;
using AlroRex.Repositories;
using AlroRex.Repositories.Interfaces;
using AlroRex.Resiliency;
using AlroRex.Resiliency.Interfaces;
using AlroRex.Scheduling;
using AlroRex.Services;
using AlroRex.Settings;
using Microsoft.ConfigurationManagement.ManagementProvider.WqlQueryEngine;
using Microsoft.Extensions.DependencyInjection;
using Microsoft.Extensions.Options;
using TordeNia;
using TordeNia.Resiliency;
using velveren.Logger;
using Xunit;
using static PelbeFen.Enums;

namespace AlroRex.Tests
{
    /// <summary>
    /// Settings, LiteDB repositories, the durable inbox and schedule conflicts, each in a
    /// temporary folder.
    /// </summary>
    public class DataLayerTests : IDisposable
    {
        private const string PrivateKey = "test-private-key", Salt = "test-salt-value", Iv = "0123456789abcdef";
        private readonly string _dir = Path.Combine(Path.GetTempPath(), "AlroRexData_" + Guid.NewGuid().ToString("N"));
        private readonly LoggerFactory _loggers;

        public DataLayerTests()
        {
            Directory.CreateDirectory(_dir);
            var logConfig = new VelverenLoggerConfiguration { LogPath = _dir, MinimumSeverity = Microsoft.Extensions.Logging.LogLevel.Warning };
            _loggers = new LoggerFactory(new ServiceCollection()
                .AddSingleton<Func<string, VelverenLogger>>(_ => name => new VelverenLogger(name, () => logConfig))
                .BuildServiceProvider());
        }

        public void Dispose() => Directory.Delete(_dir, true);

        private string PathOf(string name) => Path.Combine(_dir, name);

        [Fact]
        public void Settings_repository_saves_and_reads_back_and_refuses_a_bad_staged_content_root()
        {
            string path = PathOf("Settings.xml");
            var repository = new XmlCoreSettingsRepository(path, PrivateKey, Salt, Iv);
            var settings = new CoreSettings(path, new VelverenCrypto(PrivateKey, Salt, Iv));
            settings.SmtpServer = "mail.example.test";
            settings.SmtpPassword = "smtp-secret";

            Assert.True(repository.SaveCoreSettings(settings).Success);
            Assert.DoesNotContain("smtp-secret", File.ReadAllText(path));
            var loaded = repository.GetCoreSettings();
            Assert.Equal("mail.example.test", loaded.SmtpServer);
            Assert.Equal("smtp-secret", loaded.SmtpPassword);

            // A changed staged-content root must be an absolute local path; the file stays as it was.
            string before = File.ReadAllText(path);
            loaded.LocalContentRepository = "relative\\folder";
            var refused = repository.SaveCoreSettings(loaded);
            Assert.False(refused.Success);
            Assert.Equal(SettingsSaveFailureKind.ValidationFailed, refused.FailureKind);
            Assert.Equal(before, File.ReadAllText(path));

            // A single-product flag needs the product id.
            Assert.Throws<ArgumentException>(() => repository.UpdatePauseFlag(new PauseFlag()));
        }

        [Fact]
        public async Task Staged_content_upload_is_listed_matched_by_digest_and_deleted_only_inside_the_root()
        {
            string path = PathOf("Settings.xml");
            var settingsRepository = new XmlCoreSettingsRepository(path, PrivateKey, Salt, Iv);
            var settings = new CoreSettings(path, new VelverenCrypto(PrivateKey, Salt, Iv)) { LocalContentRepository = PathOf("Staged") };
            Assert.True(settingsRepository.SaveCoreSettings(settings).Success);
            var staged = new LocalContentUploadService(
                new LocalContentRepository(new CoreSettingsService(settingsRepository, new EventAggregator(), _loggers, null), _loggers), _loggers);

            byte[] bytes = { 1, 2, 3, 4 };
            var upload = await staged.UploadFileAsync("setup.msi", new MemoryStream(bytes), "tester", bytes.Length, storeInNewSubfolder: true);
            Assert.True(upload.Success);
            Assert.Single(staged.ListFiles().Files);

            string digest = Convert.ToBase64String(System.Security.Cryptography.SHA1.Create().ComputeHash(bytes));
            Assert.True(staged.MatchFile("setup.msi", digest).ExactMatchExists);
            Assert.False(staged.MatchFile("setup.msi", "other").ExactMatchExists);

            await Assert.ThrowsAsync<InvalidDataException>(() => staged.UploadFileAsync("short.msi", new MemoryStream(bytes), "tester", 99));
            Assert.False(staged.DeleteFile(Path.Combine("..", "Settings.xml"), "tester").Success);
            Assert.True(staged.DeleteFile(upload.File.RelativePath, "tester").Success);
            Assert.Empty(staged.ListFiles().Files);
        }

        [Fact]
        public async Task Licence_without_a_key_stays_closed_and_the_trial_marker_gives_only_a_limited_trial()
        {
            string path = PathOf("Settings.xml");
            var settingsRepository = new XmlCoreSettingsRepository(path, PrivateKey, Salt, Iv);
            Assert.True(settingsRepository.SaveCoreSettings(new CoreSettings(path, new VelverenCrypto(PrivateKey, Salt, Iv))).Success);
            var coreSettings = new CoreSettingsService(settingsRepository, new EventAggregator(), _loggers, null);
            var licences = new LicenseRepository(new NoDownloads(), coreSettings, _loggers);

            var none = await licences.GetLicense();
            Assert.False(none.IsActive);
            Assert.False(none.HasValidID);
            Assert.Equal(FeatureLevel.None, none.SubscriptionLevel);
            Assert.Equal(LicenseValidationFailureTypes.NoUrl, none.FailedReason);

            coreSettings.GetCoreSettings().LicenseKey = "Limited Trial Mode Activated";
            var trial = await licences.GetLicense();
            Assert.True(trial.IsLimitedTrial);
            Assert.False(trial.IsActive);
            Assert.Equal(FeatureLevel.Trial, trial.SubscriptionLevel);
            Assert.Empty(await licences.GetFeatureFlags());
        }

        [Fact]
        public async Task ConfigMgr_database_scan_connects_to_the_database_saved_since_its_last_query()
        {
            string path = PathOf("Settings.xml");
            var settingsRepository = new XmlCoreSettingsRepository(path, PrivateKey, Salt, Iv);
            Assert.True(settingsRepository.SaveCoreSettings(new CoreSettings(path, new VelverenCrypto(PrivateKey, Salt, Iv)) { ScanSccmServerName = "localhost;Connect Timeout=1", ScanSccmDatabaseName = "CM_ONE" }).Success);
            var coreSettings = new CoreSettingsService(settingsRepository, new EventAggregator(), _loggers, null);
            using var repository = new ConfigMgrSqlDbRepository(coreSettings, null);
            // No SQL Server here: the helper's connection fails within the second that the server name allows and is
            // only logged, keeping the connection string that the helper built.
            async Task<(object Helper, string Connection)> Query()
            {
                await repository.GetDeviceCollections();
                object helper = typeof(ConfigMgrSqlDbRepository).GetField("_dbHelper", BindingFlags.Instance | BindingFlags.NonPublic).GetValue(repository);
                var connection = (SqlConnection)typeof(ConfigMgrDbHelper).GetField("_sqlConnection", BindingFlags.Instance | BindingFlags.NonPublic).GetValue(helper);
                return (helper, connection.ConnectionString);
            }

            var first = await Query();
            Assert.Contains("Database=CM_ONE;", first.Connection);
            // The scan window saves a changed database on the settings it reads (ConfigMgrManagedAppViewModel.UserSavedIfNeeded).
            var settings = coreSettings.GetCoreSettings();
            settings.ScanSccmDatabaseName = "CM_TWO";
            coreSettings.SaveCoreSettings(settings);
            var second = await Query();
            Assert.Contains("Database=CM_TWO;", second.Connection);
            // An unchanged one keeps its helper and connection.
            Assert.Same(second.Helper, (await Query()).Helper);
        }

        /// <summary>
        /// Restarting a ConfigMgr component on the site server that the SMS Provider setting names (this machine) stops it,
        /// starts it again once it reports Stopped, and leaves it running.
        /// </summary>
        [Fact]
        public void ConfigMgr_component_restart_starts_the_stopped_component_again()
        {
            string path = PathOf("Settings.xml");
            var settingsRepository = new XmlCoreSettingsRepository(path, PrivateKey, Salt, Iv);
            Assert.True(settingsRepository.SaveCoreSettings(new CoreSettings(path, new VelverenCrypto(PrivateKey, Salt, Iv)) { SmsProviderName = Environment.MachineName }).Success);
            var manager = new ConfigMgrComponentManager(new CoreSettingsService(settingsRepository, new EventAggregator(), _loggers, null));
            var component = manager.GetComponents().Single(c => c.ComponentName == "SMS_WSUS_SYNC_MANAGER");

            Assert.Equal(0, manager.RestartComponent(component));
            Assert.Equal(SmsComponentState.Running, manager.QueryComponent(component));
        }

        /// <summary>
        /// A query through the SMS Provider repository runs on the site that the settings name, hands back every row
        /// mapped, and ends.
        /// </summary>
        [Fact]
        public async Task ConfigMgr_query_returns_its_mapped_rows_and_ends()
        {
            string path = PathOf("Settings.xml");
            string site = "cm-" + Guid.NewGuid().ToString("N").Substring(0, 8);
            var settingsRepository = new XmlCoreSettingsRepository(path, PrivateKey, Salt, Iv);
            Assert.True(settingsRepository.SaveCoreSettings(new CoreSettings(path, new VelverenCrypto(PrivateKey, Salt, Iv)) { SmsProviderName = site }).Success);
            var stored = new WqlConnectionManager();
            stored.Connect(site);
            foreach (var name in new[] { "App", "Tool" })
            {
                var instance = stored.CreateInstance("SMS_Package");
                instance["Name"].StringValue = name;
                instance.Put();
            }
            var events = new EventAggregator();
            var repository = new SmsProviderConfigMgrRepository(new CoreSettingsService(settingsRepository, events, _loggers, null), events, _loggers);

            var query = repository.QueryAsync("SELECT * FROM SMS_Package", r => r["Name"].StringValue, timeout: TimeSpan.FromSeconds(30));

            Assert.Same(query, await Task.WhenAny(query, Task.Delay(TimeSpan.FromSeconds(30))));
            Assert.Equal(new[] { "App", "Tool" }, (await query).OrderBy(n => n));
        }

        [Fact]
        public void Sync_results_are_stored_and_bounded_by_oldest_and_newest_run()
        {
            var repository = new SyncResultRepository(_loggers, PathOf("SyncResults.db"));
            Assert.Equal(0, repository.GetHistoryBounds().Count);

            DateTime now = DateTime.UtcNow;
            var older = new SyncResult { StartUtc = now.AddHours(-5), EndUtc = now.AddHours(-4), Items = { new SyncResultItem() } };
            var newer = new SyncResult { StartUtc = now.AddHours(-1), EndUtc = now };
            Assert.True(repository.Write(older));
            Assert.True(repository.Write(newer));

            var bounds = repository.GetHistoryBounds();
            Assert.Equal(2, bounds.Count);
            Assert.Equal(older.StartUtc, bounds.OldestStartUtc.Value, TimeSpan.FromSeconds(1));
            Assert.Equal(newer.StartUtc, bounds.NewestStartUtc.Value, TimeSpan.FromSeconds(1));
            Assert.Single(repository.GetItems(older.Id));
            Assert.Equal(newer.Id, repository.GetLatestSyncResults(1).Single().Id);
        }

        [Fact]
        public void Inbox_accepts_once_ignores_a_resend_and_resurrects_a_dead_letter()
        {
            var repository = new InboxRepository(_loggers, PathOf("Inbox.db"));
            InboxRecord Record() => new InboxRecord { Topic = "migration", EventType = "Upload", BusinessKey = "app-1", PayloadJson = "{}" };

            Assert.Equal(InboxAcceptResult.Accepted, repository.Accept(Record()));
            Assert.Equal(InboxAcceptResult.Duplicate, repository.Accept(Record()));

            string id = InboxRecord.BuildRecordId("migration", "Upload", "app-1");
            Assert.True(repository.MarkDeadLettered(id, "boom"));
            Assert.Equal(InboxAcceptResult.Resurrected, repository.Accept(Record()));
            Assert.Equal(InboxRecordStatus.Pending, repository.GetById(id).Status);
            Assert.Throws<ArgumentException>(() => repository.Accept(new InboxRecord { Topic = "migration" }));
        }

        [Fact]
        public void Inbox_ignores_a_late_failure_from_a_recovered_processor_once_the_record_has_completed()
        {
            var repository = new InboxRepository(_loggers, PathOf("Inbox.db"));
            var topics = new HashSet<string> { "migration" };
            repository.Accept(new InboxRecord { Topic = "migration", EventType = "Upload", BusinessKey = "app-1", PayloadJson = "{}" });
            string id = Assert.Single(repository.ClaimDueRecords(topics, "first", 1)).RecordId;
            Assert.Equal(1, repository.RecoverAbandonedRecords(DateTime.UtcNow.AddMinutes(1)));
            Assert.Single(repository.ClaimDueRecords(topics, "second", 1));
            Assert.True(repository.MarkCompleted(id));

            Assert.False(repository.MarkFailed(id, "late", DateTime.UtcNow));
            Assert.Equal(InboxRecordStatus.Completed, repository.GetById(id).Status);
        }

        [Fact]
        public async Task Inbox_processor_completes_good_records_and_dead_letters_permanent_failures()
        {
            var repository = new InboxRepository(_loggers, PathOf("Inbox.db"));
            var telemetry = new InboxTelemetryService(repository, _loggers);
            var receiver = new InboxReceiver(repository, telemetry, _loggers);
            var consumer = new Consumer();
            var options = Options.Create(new InboxOptions { PollInterval = TimeSpan.FromMilliseconds(50), RecoverOrphanedRecordsOnStartup = false });
            var processor = new InboxProcessorService(repository, telemetry, new IInboxConsumer[] { consumer }, _loggers, options);

            Assert.True(receiver.Receive("test", "good", new { Value = 1 }, "Work"));
            Assert.True(receiver.Receive("test", "bad", new { Value = 2 }, "Work"));

            InboxRecordStatus Status(string key) => repository.GetById(InboxRecord.BuildRecordId("test", "Work", key)).Status;
            await processor.StartAsync(CancellationToken.None);
            for (int i = 0; i < 100 && (Status("good") != InboxRecordStatus.Completed || Status("bad") != InboxRecordStatus.DeadLettered); i++)
                await Task.Delay(50);
            await processor.StopAsync(CancellationToken.None);

            Assert.Equal(InboxRecordStatus.Completed, Status("good"));
            Assert.Equal(InboxRecordStatus.DeadLettered, Status("bad"));
        }

        [Fact]
        public void Schedules_conflict_only_when_windows_overlap_on_a_shared_target()
        {
            var schedules = new SyncScheduleService(_loggers, null, new EventAggregator(), null);
            SyncScheduleEntry Daily(string name, PublishTargets targets, int hour) => new SyncScheduleEntry
            {
                Name = name,
                Scope = new SyncScope { Targets = targets },
                Recurrence = new SyncScheduleModel { ScheduleType = SyncScheduleType.Daily, ScheduleTime = DateTime.Today.AddHours(hour) }
            };

            var wsusAtTwo = Daily("wsus", PublishTargets.Wsus, 2);
            var wsusAtTwoAgain = Daily("wsus again", PublishTargets.Wsus, 2);
            var configMgrAtTwo = Daily("cm", PublishTargets.ConfigMgr, 2);
            var wsusAtNine = Daily("wsus later", PublishTargets.Wsus, 9);

            var conflicts = SyncScheduleConflictDetector.Detect(
                new[] { wsusAtTwo, wsusAtTwoAgain, configMgrAtTwo, wsusAtNine }, schedules, null, DateTime.Now, TimeSpan.FromDays(3));

            Assert.Single(conflicts);
            Assert.Contains(SyncScheduleConflictDetector.WsusKey, SyncScheduleConflictDetector.SharedKeys(
                SyncScheduleConflictDetector.BuildResourceKeys(wsusAtTwo), SyncScheduleConflictDetector.BuildResourceKeys(wsusAtTwoAgain)));
            Assert.Empty(SyncScheduleConflictDetector.SharedKeys(
                SyncScheduleConflictDetector.BuildResourceKeys(wsusAtTwo), SyncScheduleConflictDetector.BuildResourceKeys(configMgrAtTwo)));
        }

        private sealed class NoDownloads : IFactory<IDownloader>
        {
            public IDownloader CreateInstance() => null;
        }

        private sealed class Consumer : IInboxConsumer
        {
            public string Topic => "test";
            public string EventType => "Work";

            public Task<InboxProcessResult> ProcessAsync(InboxRecord record, CancellationToken cancellationToken)
                => Task.FromResult(record.BusinessKey == "good" ? InboxProcessResult.Success() : InboxProcessResult.Fail("permanent"));
        }
    }
}
