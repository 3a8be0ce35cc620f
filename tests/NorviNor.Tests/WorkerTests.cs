using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Net;
using System.Threading;
using System.Threading.Tasks;
using System.Web.Http.Results;
using AlroRex.ConfigApi.Controllers;
using AlroRex.ConfigApi.DTOs;
using AlroRex.Events;
using AlroRex.Factories;
using AlroRex.Factories.Interfaces;
using AlroRex.Reporting;
using AlroRex.Repositories;
using AlroRex.Repositories.Interfaces;
using AlroRex.Services;
using AlroRex.Services.Interfaces;
using AlroRex.Settings;
using NorviNor;
using NorviNor.Publishing;
using NSubstitute;
using TordeNia;
using TordeNia.Licensing;
using velveren.Logger;
using Xunit;
using static PelbeFen.Enums;

namespace NorviNor.Tests
{
    public class WorkerTests
    {
        private readonly EventAggregator _events = new EventAggregator();
        private readonly ICoreSettingsService _settings = Substitute.For<ICoreSettingsService>();
        private readonly ISyncScheduleService _schedule = Substitute.For<ISyncScheduleService>();
        private readonly ILicenseService _license = Substitute.For<ILicenseService>();
        private readonly IServiceProvider _services = Substitute.For<IServiceProvider>();
        private readonly IFeatureManagerService _features = Substitute.For<IFeatureManagerService>();

        private Worker Build(bool licensed, CoreSettings settings = null)
        {
            _settings.GetCoreSettings().Returns(settings ?? new CoreSettings());
            _schedule.GetDueSchedules(Arg.Any<DateTime>()).Returns(Array.Empty<SyncScheduleEntry>());
            var license = new License { IsActive = licensed, FailedReason = LicenseValidationFailureTypes.Expired };
            _license.GetLicense().Returns(Task.FromResult(license));
            _license.ForceRefreshLicense().Returns(Task.FromResult(license));
            var strategy = new SeverityCvePriorityStrategy(_settings, null);
            var dispatcher = new PublishingDispatcher(
                new WsusPublisher(strategy, () => new PriorityPublishingQueue(), null, null),
                new ConfigMgrPublisher(strategy, () => new PriorityPublishingQueue(), null),
                new IntunePublisher(strategy, () => new PriorityPublishingQueue(), null),
                null);
            return new Worker(_settings, _schedule, _license, Substitute.For<IFactory<IWebProxy>>(),
                _features, dispatcher, _events, Substitute.For<ILoggerFactory>(), _services);
        }

        private static async Task RunUntil(Worker worker, Func<bool> done, Action trigger = null)
        {
            await worker.StartAsync(CancellationToken.None);
            trigger?.Invoke();
            for (int i = 0; i < 100 && !done(); i++)
            {
                await Task.Delay(100);
            }

            await worker.StopAsync(CancellationToken.None);
            Assert.True(done());
        }

        private bool RunEnded() => _schedule.ReceivedCalls().Any(call => call.GetMethodInfo().Name == nameof(ISyncScheduleService.GetNextDueScheduleAfterRun));

        [Fact]
        public async Task RunRequestedThroughTheConfigApiIsRefusedWithoutAnActiveLicence()
        {
            var worker = Build(licensed: false);

            await RunUntil(worker, RunEnded, () => _events.Publish(new RunNowCommand()));

            Assert.False(worker.RunNow);
            _schedule.DidNotReceive().SetLastSyncDate(Arg.Any<IEnumerable<Guid>>());
        }

        [Fact]
        public async Task DueScheduleRunsAndMovesTheScheduleOn()
        {
            _schedule.GetNextDueSchedule(Arg.Any<DateTime>()).Returns(new ScheduledSyncOccurrence { NextSyncDate = DateTime.Now.AddMinutes(-1) });
            var worker = Build(licensed: true);

            await RunUntil(worker, RunEnded);

            _schedule.Received().SetLastSyncDate(null);
        }

        [Fact]
        public async Task ScheduledRunLeavesItsResultForTheDigestAndStatusRoutes()
        {
            string dir = Directory.CreateDirectory(Path.Combine(Path.GetTempPath(), Guid.NewGuid().ToString("N"))).FullName;
            var loggers = Substitute.For<ILoggerFactory>();
            loggers.CreateInstance(Arg.Any<string>()).Returns(new VelverenLogger("test", () => new VelverenLoggerConfiguration { LogPath = dir }));
            var results = new SyncResultRepository(loggers, Path.Combine(dir, "SyncResults.db"));
            _services.GetService(typeof(ISyncResultRepository)).Returns(results);
            _schedule.GetNextDueSchedule(Arg.Any<DateTime>()).Returns(new ScheduledSyncOccurrence { NextSyncDate = DateTime.Now.AddMinutes(-1) });
            var worker = Build(licensed: true);

            await RunUntil(worker, () => results.GetLatestSyncResults(1).Count == 1);

            SyncResult result = results.GetLatestSyncResults(1).Single();
            Directory.Delete(dir, true);
            Assert.Equal("Scheduled", result.TriggerType);
            Assert.True(result.Succeeded);
        }

        [Fact]
        public async Task MissedScheduleIsCaughtUpAtStart()
        {
            var missed = DateTime.Now.AddHours(-2);
            _schedule.GetMissedScheduledSync().Returns(missed);
            var worker = Build(licensed: true);

            await RunUntil(worker, RunEnded);

            _schedule.Received().GetDueSchedules(missed);
            _schedule.Received().SetLastSyncDate(null);
        }

        [Fact]
        public async Task ReloadRequestRereadsSettingsAndLicence()
        {
            var worker = Build(licensed: true);

            await RunUntil(worker, () => _license.ReceivedCalls().Any(call => call.GetMethodInfo().Name == nameof(ILicenseService.ForceRefreshLicense)) && !worker.ReloadSettings,
                () => _events.Publish(new ReloadSettingsCommand()));

            _settings.Received(2).GetCoreSettings();
            Assert.False(RunEnded());
        }

        [Fact]
        public async Task RunShowsInTheSyncStatusRouteAndItsCancelRouteStopsIt()
        {
            var monitor = new SyncRunMonitor();
            _services.GetService(typeof(ISyncRunMonitor)).Returns(monitor);
            _features.GetFeatureEnablement(FeatureFlags.AllowIntunePublishing).Returns(Task.FromResult(true));
            var worker = Build(licensed: true);
            var licence = new TaskCompletionSource<License>();
            _license.GetLicense().Returns(licence.Task);
            var routes = new SyncStatusController(null, _schedule, _events, Substitute.For<ILoggerFactory>(), new CancellationTokenSource(), runMonitor: monitor);
            SyncRunInfoDto run = null;

            await worker.StartAsync(CancellationToken.None);
            _events.Publish(new RunNowCommand());
            for (int i = 0; i < 50 && run == null; i++)
            {
                await Task.Delay(100);
                run = ((OkNegotiatedContentResult<SyncStatusDto>)await routes.GetStatus()).Content.ActiveRuns.SingleOrDefault();
            }

            Assert.IsType<OkResult>(await routes.CancelRun(run.RunId));
            licence.SetResult(new License { IsActive = true });
            for (int i = 0; i < 50 && monitor.Snapshot().Count > 0; i++)
            {
                await Task.Delay(100);
            }

            Assert.False(worker.CancellationMgr.IsCancellationRequested);
            await worker.StopAsync(CancellationToken.None);
            Assert.Empty(monitor.Snapshot());
            Assert.True(run.RunNow);
            _schedule.DidNotReceive().SetLastSyncDate(Arg.Any<IEnumerable<Guid>>());
        }

        [Fact]
        public async Task RunAutoEnablesTheUpdatesThatConfigMgrDetectsAsTheThresholdSays()
        {
            var widespread = new Product(Guid.NewGuid(), null, "Reader", "Reader%", "") { VendorName = "Contoso" };
            var rare = new Product(Guid.NewGuid(), null, "Viewer", "Viewer%", "") { VendorName = "Contoso" };
            var vendor = new Vendor("Contoso");
            vendor.Products.AddRange(new[] { widespread, rare });
            var packages = Substitute.For<IPackageService>();
            packages.GetSupportedProducts(ProductType.WsusUpdate).Returns(new List<Vendor> { vendor });
            var configMgr = Substitute.For<IConfigMgrService>();
            configMgr.SearchManagedApplicationsInConfigMgr(Arg.Any<IEnumerable<ManagedApp>>()).Returns(call =>
                call.Arg<IEnumerable<ManagedApp>>().Select(app => new ManagedApp { ProductId = app.ProductId, Count = app.ProductId == widespread.ProductId ? 5 : 1 }).ToList());
            _services.GetService(typeof(IPackageService)).Returns(packages);
            _services.GetService(typeof(IConfigMgrService)).Returns(configMgr);
            _services.GetService(typeof(TallaLin.Implementations.ReaderWriterLockSlimProvider<CoreSettings>)).Returns(new TallaLin.Implementations.ReaderWriterLockSlimProvider<CoreSettings>());
            _schedule.GetNextDueSchedule(Arg.Any<DateTime>()).Returns(new ScheduledSyncOccurrence { NextSyncDate = DateTime.Now.AddMinutes(-1) });
            var settings = new CoreSettings { AutoEnrollUpdatesBasedOnSCCM = true, AutoEnrollUpdatesThreshold = 3, AutoEnrollUnderThresholdAsMetadataOnly = true };
            var worker = Build(licensed: true, settings);

            await RunUntil(worker, RunEnded);

            Assert.False(settings.UpdatableApplications.Single(pattern => pattern.ProductId == widespread.ProductId).MetaData);
            Assert.True(settings.UpdatableApplications.Single(pattern => pattern.ProductId == rare.ProductId).MetaData);
            _settings.Received().SaveCoreSettings(settings);
        }
    }
}
