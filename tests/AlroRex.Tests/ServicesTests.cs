using System;
using System.Collections.Generic;
using System.Linq;
using System.Net;
using System.Net.Http;
using System.Text;
using System.Threading;
using System.Threading.Tasks;
using AlroRex.ConfigApi.Client;
using AlroRex.ConfigApi.Client.Interfaces;
using AlroRex.ConfigApi.DTOs;
using AlroRex.Factories;
using AlroRex.Repositories.Interfaces;
using AlroRex.Services;
using AlroRex.Settings;
using evlaDex.Shared.Enums;
using TallaLin.Implementations;
using TordeNia;
using TordeNia.Licensing;
using velveren.Logger;
using Xunit;
using static PelbeFen.Enums;

namespace AlroRex.Tests
{
    public class ServicesTests
    {
        private sealed class TestLoggerFactory : ILoggerFactory
        {
            public VelverenLogger CreateInstance(string param) =>
                new VelverenLogger(param, () => new VelverenLoggerConfiguration());
        }

        private sealed class LicensedFeatures : IFeatureManagerRepository
        {
            private readonly FeatureEnablementInfo[] _features;

            public LicensedFeatures(params FeatureEnablementInfo[] features) => _features = features;

            public Task<IEnumerable<FeatureEnablementInfo>> GetFeatureEnablement() => Task.FromResult<IEnumerable<FeatureEnablementInfo>>(_features);

            public Task<bool> GetFeatureEnablement(FeatureFlags feature) => throw new NotSupportedException();

            public Task PreviewFeatures(bool enablePreviewFeatures) => throw new NotSupportedException();

            public Task<bool> IsArmSupportLicenseEligible() => throw new NotSupportedException();
        }

        private static SyncScheduleEntry Hourly(int hours, bool enabled = true) => new SyncScheduleEntry
        {
            Enabled = enabled,
            Recurrence = new SyncScheduleModel { ScheduleType = SyncScheduleType.Hourly, HourlyInterval = hours }
        };

        /// <summary>Answers every request with the plain error page that a server in trouble sends.</summary>
        private sealed class ErrorPage : HttpMessageHandler
        {
            protected override Task<HttpResponseMessage> SendAsync(HttpRequestMessage request, CancellationToken cancellationToken) =>
                Task.FromResult(new HttpResponseMessage(HttpStatusCode.ServiceUnavailable) { Content = new StringContent("<html><body>Service Unavailable</body></html>", Encoding.UTF8, "text/html") });
        }

        [Fact]
        public async Task A_certificate_export_answered_with_an_error_page_fails_with_its_status_code()
        {
            var client = new CertificateClient(new HttpClient(new ErrorPage()) { BaseAddress = new Uri("http://127.0.0.1:1/") }, null, new TestLoggerFactory());
            var result = await client.ExportCertificateAsync(new CertificateExportRequestDto { Thumbprint = "AB" });

            Assert.Equal((false, "Export failed with status code: ServiceUnavailable"), (result.Success, result.ErrorMessage));
        }

        [Fact]
        public void A_cancelled_job_stays_cancelled_when_its_work_reports_a_late_result()
        {
            using var jobs = new AlroRex.Jobs.JobManager();
            Guid id = jobs.Enqueue(ct => Task.FromResult<object>("done"));
            Assert.True(jobs.TryCancel(id));
            jobs.SetResult(id, "done");

            Assert.True(jobs.TryGetJob(id, out var job));
            Assert.Equal((AlroRex.Jobs.JobStatus.Cancelled, (object)null), (job.Status, job.Result));
        }

        [Fact]
        public void Schedule_occurrences_follow_the_interval_and_skip_inactive_entries()
        {
            var service = new SyncScheduleService(new TestLoggerFactory(), null, null, null);
            var from = new DateTime(2030, 1, 1, 0, 0, 0, DateTimeKind.Local);

            var occurrences = service.GetOccurrences(Hourly(4), from, from.AddHours(12));
            Assert.Equal(new[] { 4, 8, 12 }, occurrences.Select(o => (int)(o - from).TotalHours).ToArray());

            Assert.Empty(service.GetOccurrences(Hourly(4, enabled: false), from, from.AddHours(12)));
            Assert.Empty(service.GetOccurrences(Hourly(4), from, from));
        }

        [Fact]
        public void Second_remote_ui_session_is_read_write_only_with_the_multi_session_licence_feature()
        {
            foreach (var licensed in new[] { false, true })
            {
                var loggers = new TestLoggerFactory();
                var features = new FeatureManagerService(new LicensedFeatures(new FeatureEnablementInfo("remote_ui_multi_session", licensed)));
                using (var sessions = new UiSessionService(loggers, new UiSessionHubClient(loggers), features, new Registry(@"SOFTWARE\AlroRexTests")))
                {
                    Assert.True(sessions.TryAcquire(new UiSessionInfo { SessionId = "a", UserName = "u1", MachineName = "m1" }).IsActiveSession);
                    var second = sessions.TryAcquire(new UiSessionInfo { SessionId = "b", UserName = "u2", MachineName = "m2" });
                    Assert.Equal(licensed, second.IsActiveSession);
                }
            }
        }

        [Fact]
        public async Task A_refused_icon_upload_keeps_the_stored_icon_of_the_same_name()
        {
            var icons = new TenantIconService();
            var png = new byte[] { 0x89, 0x50, 0x4E, 0x47, 0x0D, 0x0A, 0x1A, 0x0A, 1, 2, 3 };
            string tenant = Guid.NewGuid().ToString("N");
            var stored = await icons.UploadIconAsync(tenant, "logo.png", new System.IO.MemoryStream(png));
            try
            {
                Assert.True(stored.Success);
                Assert.False((await icons.UploadIconAsync(tenant, "logo.png", new System.IO.MemoryStream(new byte[] { 1, 2, 3 }))).Success);
                Assert.Equal(png, System.IO.File.ReadAllBytes(stored.FullPath));
            }
            finally
            {
                System.IO.Directory.Delete(System.IO.Path.GetDirectoryName(stored.FullPath), true);
            }
        }

        [Fact]
        public async Task Usage_telemetry_needs_the_licence_feature_and_yields_to_the_kill_flag()
        {
            var on = new FeatureEnablementInfo(UsageTelemetryRegistration.EnableUsageFeatureName, true);
            var kill = new FeatureEnablementInfo(UsageTelemetryRegistration.KillUsageFeatureName, true);

            var licensed = new FeatureManagerService(new LicensedFeatures(on));
            Assert.False(await UsageTelemetryRegistration.IsUsageEnabledAsync(licensed));
            await licensed.GetFeatureEnablement();
            Assert.True(await UsageTelemetryRegistration.IsUsageEnabledAsync(licensed));

            var killed = new FeatureManagerService(new LicensedFeatures(on, kill));
            await killed.GetFeatureEnablement();
            Assert.False(await UsageTelemetryRegistration.IsUsageEnabledAsync(killed));
        }

        /// <summary>Deletes every selected item of the impact it is handed.</summary>
        private sealed class DeletingClient : IProductConfigurationClient
        {
            public Task<ConfigurationDeletionImpact> GetDeletionImpact(Guid configId, string configurationName) => throw new NotSupportedException();

            public Task<ConfigurationDeletionResult> DeleteTrackedArtifacts(ConfigurationDeletionImpact impact)
            {
                var result = new ConfigurationDeletionResult(impact.ConfigId);
                result.ItemResults.AddRange(impact.Items.Where(i => i.IsSelected).Select(i => new ConfigurationDeletionItemResult(i.Kind, i.Identifier, true)));
                return Task.FromResult(result);
            }
        }

        [Fact]
        public async Task Deleting_the_tracked_artifacts_of_some_kinds_keeps_the_other_kinds()
        {
            var impact = new ConfigurationDeletionImpact(Guid.NewGuid(), "config");
            impact.Items.Add(new ConfigurationDeletionImpactItem(ConfigurationDeletionArtifactKind.WsusUpdate, "WSUS update", "wsus"));
            impact.Items.Add(new ConfigurationDeletionImpactItem(ConfigurationDeletionArtifactKind.ConfigMgrApplication, "ConfigMgr application", "cm"));
            var service = new ApiConfigurationDeletionService(new DeletingClient(), new ProductConfigurationService(), null);

            var result = await service.DeleteTrackedArtifactsAsync(impact, new[] { ConfigurationDeletionArtifactKind.WsusUpdate });

            Assert.Equal(new[] { ("wsus", true), ("cm", false) }, result.ItemResults.Select(r => (r.Identifier, r.Success)).ToArray());
        }

        [Fact]
        public void A_catalog_requirement_architecture_of_unspecified_leaves_every_architecture_allowed()
        {
            var pattern = new SearchPattern { Product = "Foo", ApplicableArchitectures = new ApplicableArchitectures { RequirementArchitecture = ApplicationRequirementArchitecture.Unspecified } };
            var architectures = new ApplicableArchitectureService(new TestLoggerFactory()).CreateFromPackage(new Package(null, pattern));

            Assert.Equal(ApplicationRequirementArchitecture.x86 | ApplicationRequirementArchitecture.x64 | ApplicationRequirementArchitecture.ARM64, architectures.SupportedArchitectures);
            Assert.Empty(pattern.ApplicableArchitectures.GetApplicableArchitectures());
        }

        [Fact]
        public async Task A_per_user_pattern_on_a_per_system_product_forces_user_interaction_at_the_root()
        {
            var vendor = new Vendor(Guid.NewGuid(), "Contoso");
            var product = new Product(Guid.NewGuid(), vendor.VendorId, "Foo", "Foo%", null);
            vendor.Products.Add(product);
            var pattern = new SearchPattern(product.ProductId, vendor.VendorId) { AppInstallBehavior = ScriptRunnerEnums.InstallationBehavior.User };

            await new ProductMatchingService(new TestLoggerFactory()).ApplySearchPatternsToProductsAsync(new List<Vendor> { vendor }, new List<SearchPattern> { pattern });

            Assert.Equal((true, LogonRequirement.OnlyLoggedOn), (product.RightClickOptions.ConfigMgrAllowUserInteraction, product.RightClickOptions.ConfigMgrAppLogonRequirement));
        }

        [Fact]
        public void A_monthly_schedule_keeps_this_months_run_after_an_earlier_sync_in_the_month()
        {
            string dir = System.IO.Path.Combine(System.IO.Path.GetTempPath(), "AlroRexSchedule_" + Guid.NewGuid().ToString("N"));
            System.IO.Directory.CreateDirectory(dir);
            try
            {
                string path = System.IO.Path.Combine(dir, "Settings.xml");
                var repository = new AlroRex.Repositories.XmlCoreSettingsRepository(path, "test-private-key", "test-salt-value", "0123456789abcdef");
                var settings = new CoreSettings(path, new VelverenCrypto("test-private-key", "test-salt-value", "0123456789abcdef"))
                {
                    ScheduleMethod = SyncScheduleType.Monthly, ScheduleDate = 20, ScheduleTime = new DateTime(2025, 1, 1, 8, 0, 0)
                };
                Assert.True(repository.SaveCoreSettings(settings).Success);
                var registry = new Registry(@"SOFTWARE\AlroRexTests\MonthlySchedule");
                registry.SetRegistryValue("LastSyncDateISO", "2025-03-05T10:00:00");
                var loggers = new TestLoggerFactory();
                var events = new AlroRex.Events.EventAggregator();
                var service = new SyncScheduleService(loggers, registry, events, new CoreSettingsService(repository, events, loggers, registry));

                Assert.Equal(new DateTime(2025, 3, 20, 8, 0, 0), service.GetNextSyncDate());
                var entry = new SyncScheduleEntry { Enabled = true, Recurrence = new SyncScheduleModel { ScheduleType = SyncScheduleType.Monthly, ScheduleDate = 20, ScheduleTime = settings.ScheduleTime } };
                Assert.Equal(new DateTime(2025, 3, 20, 8, 0, 0), service.GetNextSyncDate(entry));
            }
            finally
            {
                System.IO.Directory.Delete(dir, true);
            }
        }
    }
}
