using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Net;
using System.Security.Cryptography.X509Certificates;
using System.Threading;
using System.Threading.Tasks;
using AlroRex;
using AlroRex.Events;
using AlroRex.Factories;
using AlroRex.Factories.Interfaces;
using AlroRex.Net;
using AlroRex.Repositories;
using AlroRex.Repositories.Interfaces;
using AlroRex.Services.Interfaces;
using AlroRex.Settings;
using Microsoft.Extensions.DependencyInjection;
using Microsoft.UpdateServices.Administration;
using NorviNor.Publishing;
using NSubstitute;
using TordeNia;
using TordeNia.Licensing;
using Xunit;
using static PelbeFen.Enums;

namespace NorviNor.Tests
{
    /// <summary>A run publishes a catalog update to the WSUS stand-in (its folder under WsusStandInFolder).</summary>
    public class WsusPublishTests : IDisposable
    {
        private readonly string _root = Directory.CreateDirectory(Path.Combine(Path.GetTempPath(), "wsus-publish-" + Guid.NewGuid().ToString("N"))).FullName;
        private readonly ICoreSettingsService _settingsService = Substitute.For<ICoreSettingsService>();

        public WsusPublishTests()
        {
            Environment.SetEnvironmentVariable(AdminProxy.FolderSetting, Path.Combine(_root, "wsus"));
            _settingsService.GetProductFlags(default, default, default).ReturnsForAnyArgs(new ProductFlags());
        }

        public void Dispose()
        {
            Environment.SetEnvironmentVariable(AdminProxy.FolderSetting, null);
            string signing = Path.Combine(_root, "wsus", "SigningCertificate.cer");
            if (File.Exists(signing))
            {
                // The update server's signing certificate also stands in the machine's WSUS store.
                using (var store = new X509Store("WSUS", StoreLocation.LocalMachine))
                {
                    store.Open(OpenFlags.ReadWrite);
                    store.Remove(new X509Certificate2(signing));
                }
            }

            Directory.Delete(_root, true);
        }

        private Package StageUpdate()
        {
            string payload = Path.Combine(Directory.CreateDirectory(Path.Combine(_root, "local")).FullName, "setup.exe");
            File.WriteAllText(payload, "installer");
            var sdp = new SoftwareDistributionPackage { PackageId = Guid.NewGuid(), Title = "Tool 1.0", VendorName = "Vendor" };
            sdp.ProductNames.Add("Tool");
            var item = new CommandLineItem
            {
                Id = Guid.NewGuid(),
                CommandLineExecutableName = "setup.exe",
                OriginalSourceFile = new FileForInstallableItem { FileName = "setup.exe", OriginUri = new Uri("http://downloads.invalid/setup.exe"), Digest = PayloadVerifier.ComputeDigest(payload, 0, DigestAlgorithm.Sha1) },
            };
            sdp.InstallableItems.Add(item);
            var pattern = new SearchPattern { Vendor = "Vendor", Product = "Tool", ProductId = Guid.NewGuid() };
            pattern.DisplayInfoCollection.Add(new DisplayInfo());
            return new Package(sdp, pattern, PackageSource.VELVEREN);
        }

        private Worker BuildWorker(IEnumerable<Package> catalog, EventAggregator events, ISyncScheduleService schedule)
        {
            var settings = new CoreSettings
            {
                LocalContentRepository = Path.Combine(_root, "local"),
                UseLocalContentRepositoryAsPrimarySource = true,
                TemporaryFolderLocation = Directory.CreateDirectory(Path.Combine(_root, "temp")).FullName,
            };
            var settingsService = _settingsService;
            settingsService.GetCoreSettings().Returns(settings);
            var license = Substitute.For<ILicenseService>();
            license.GetLicense().Returns(Task.FromResult(new License { IsActive = true }));
            var features = Substitute.For<IFeatureManagerService>();
            features.GetFeatureEnablement(Arg.Any<FeatureFlags>()).Returns(call => Task.FromResult((FeatureFlags)call[0] == FeatureFlags.AllowWsusPublishing));
            var packages = Substitute.For<IPackageService>();
            packages.GetPackages(ProductType.WsusUpdate).Returns(catalog.ToList());
            var loggerFactory = Substitute.For<ILoggerFactory>();

            var services = new ServiceCollection()
                .AddSingleton(settingsService)
                .AddSingleton(loggerFactory)
                .AddSingleton(packages)
                .AddSingleton(Substitute.For<IFactory<IWebProxy>>())
                .AddSingleton(Substitute.For<IFileCacheManager>())
                .AddSingleton<ILocalContentManager>(new LocalContentManager(settingsService))
                .AddSingleton<IFactory<IDownloader>>(sp => new DownloaderFactory(sp))
                .AddSingleton<IWsusRepository>(new SdkWsusRepository(null, events, settingsService))
                .AddTransient(sp => (IWsusCabPublisher)sp.GetRequiredService<IWsusRepository>())
                .AddSingleton(Substitute.For<ICertificateValidationManager>())
                .AddSingleton<ICabPreparationService, CabPreparationService>()
                .BuildServiceProvider();
            var strategy = new SeverityCvePriorityStrategy(settingsService, null);
            var dispatcher = new PublishingDispatcher(
                new WsusPublisher(strategy, () => new PriorityPublishingQueue(), null, null),
                new ConfigMgrPublisher(strategy, () => new PriorityPublishingQueue(), null),
                new IntunePublisher(strategy, () => new PriorityPublishingQueue(), null),
                null);
            return new Worker(settingsService, schedule, license, Substitute.For<IFactory<IWebProxy>>(), features, dispatcher, events, loggerFactory, services);
        }

        /// <summary>Runs the worker once on the command over the catalog, against a signing update server.</summary>
        private async Task<Worker> RunAsync(RunNowCommand command, params Package[] catalog)
        {
            var configuration = AdminProxy.GetUpdateServer().GetConfiguration();
            configuration.SetSigningCertificate();
            configuration.Save();
            var events = new EventAggregator();
            var schedule = Substitute.For<ISyncScheduleService>();
            schedule.GetDueSchedules(Arg.Any<DateTime>()).Returns(Array.Empty<SyncScheduleEntry>());
            var worker = BuildWorker(catalog, events, schedule);

            await worker.StartAsync(CancellationToken.None);
            events.Publish(command);
            for (int i = 0; i < 300 && !schedule.ReceivedCalls().Any(call => call.GetMethodInfo().Name == nameof(ISyncScheduleService.GetNextDueScheduleAfterRun)); i++)
            {
                await Task.Delay(100);
            }

            await worker.StopAsync(CancellationToken.None);
            return worker;
        }

        [Fact]
        public async Task RequestedRunPublishesTheCatalogUpdateToWsus()
        {
            Package update = StageUpdate();
            var worker = await RunAsync(new RunNowCommand(), update);

            Assert.True(update.SuccessfullyPublished, worker.LastWsusErrorMessage);
            IUpdate published = AdminProxy.GetUpdateServer().GetUpdate(new UpdateRevisionId(update.Sdp.PackageId));
            Assert.Equal("Tool 1.0", published.Title);
            Assert.Equal(1, published.Id.RevisionNumber);
            Assert.True(File.Exists(Path.Combine(_root, "wsus", "WsusContent", "UpdateServicesPackages", update.Sdp.PackageId.ToString(), update.Sdp.PackageId + ".cab")));
        }

        [Fact]
        public async Task SelectiveRunPublishesOnlyTheFlaggedUnpausedProductAndClearsTheFlags()
        {
            Package flagged = StageUpdate(), paused = StageUpdate(), other = StageUpdate();
            _settingsService.GetAllProductsFlags().Returns(new[] { flagged, paused }
                .Select(package => new ProductFlags(package.MatchingSearchPattern.ProductId.Value, ProductType.WsusUpdate, PackageSource.VELVEREN, null) { PublishNow = true }).ToList());
            _settingsService.GetSelectiveSyncProducts().Returns(new List<SelectiveSyncDisplay>());
            _settingsService.GetProductFlags(ProductType.WsusUpdate, PackageSource.VELVEREN, paused.MatchingSearchPattern.ProductId, null, null)
                .Returns(new ProductFlags { PauseFlag = new PauseFlag { PauseTimestamp = DateTime.Today.AddDays(2) } });

            var worker = await RunAsync(new RunNowCommand(selectiveSync: true), flagged, paused, other);

            Assert.True(flagged.SuccessfullyPublished, worker.LastWsusErrorMessage);
            Assert.False(paused.SuccessfullyPublished);
            Assert.False(other.SuccessfullyPublished);
            _settingsService.Received().ResetAllProductFlags(Arg.Is<ResetFlag>(flag => flag.ProductType == ProductType.WsusUpdate && flag.PackageSource == PackageSource.VELVEREN));
        }
    }
}
