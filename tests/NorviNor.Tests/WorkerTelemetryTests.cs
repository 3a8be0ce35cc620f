using System;
using System.Linq;
using System.Net;
using System.Threading;
using System.Threading.Tasks;
using AlroRex.ConfigApi.Client.Interfaces;
using AlroRex.Events;
using AlroRex.Factories;
using AlroRex.Factories.Interfaces;
using AlroRex.Services.Interfaces;
using AlroRex.Settings;
using NorviNor.Publishing;
using NSubstitute;
using TordeNia;
using TordeNia.Licensing;
using TordeNia.Telemetry;
using Xunit;

namespace NorviNor.Tests
{
    public class WorkerTelemetryTests
    {
        [Theory]
        [InlineData(false, true)]
        [InlineData(true, false)]
        public async Task LicensedRunEndsWithTheUsageReportExceptOnTheTrialCatalog(bool useTrialCatalog, bool reported)
        {
            var settings = Substitute.For<ICoreSettingsService>();
            settings.GetCoreSettings().Returns(new CoreSettings { UseTrialCatalog = useTrialCatalog });
            var schedule = Substitute.For<ISyncScheduleService>();
            schedule.GetNextDueSchedule(Arg.Any<DateTime>()).Returns(new ScheduledSyncOccurrence { NextSyncDate = DateTime.Now.AddMinutes(-1) });
            schedule.GetDueSchedules(Arg.Any<DateTime>()).Returns(Array.Empty<SyncScheduleEntry>());
            var licence = Substitute.For<ILicenseService>();
            licence.GetLicense().Returns(Task.FromResult(new License { IsActive = true, HasValidID = true, ID = "customer" }));
            var usage = Substitute.For<IUsageService>();
            var services = Substitute.For<IServiceProvider>();
            services.GetService(typeof(IUsageService)).Returns(usage);
            services.GetService(typeof(IHeartbeatClient)).Returns(Substitute.For<IHeartbeatClient>());
            var strategy = new SeverityCvePriorityStrategy(settings, null);
            var dispatcher = new PublishingDispatcher(
                new WsusPublisher(strategy, () => new PriorityPublishingQueue(), null, null),
                new ConfigMgrPublisher(strategy, () => new PriorityPublishingQueue(), null),
                new IntunePublisher(strategy, () => new PriorityPublishingQueue(), null),
                null);
            var worker = new Worker(settings, schedule, licence, Substitute.For<IFactory<IWebProxy>>(),
                Substitute.For<IFeatureManagerService>(), dispatcher, new EventAggregator(), Substitute.For<ILoggerFactory>(), services);

            await worker.StartAsync(CancellationToken.None);
            for (int i = 0; i < 100 && !schedule.ReceivedCalls().Any(call => call.GetMethodInfo().Name == nameof(ISyncScheduleService.GetNextDueScheduleAfterRun)); i++)
            {
                await Task.Delay(100);
            }

            await worker.StopAsync(CancellationToken.None);
            schedule.Received().SetLastSyncDate(null);
            await usage.Received(reported ? 1 : 0).SendUsageAsync(Arg.Any<PublisherUsage>());
        }
    }
}
