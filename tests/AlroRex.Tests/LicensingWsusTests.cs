using System;
using System.IO;
using System.Linq;
using System.Net;
using System.Threading;
using System.Threading.Tasks;
using AlroRex.Events;
using AlroRex.Factories;
using AlroRex.Factories.Interfaces;
using AlroRex.Licensing;
using AlroRex.Net;
using AlroRex.Repositories;
using AlroRex.Services;
using AlroRex.Settings;
using Microsoft.Extensions.DependencyInjection;
using Microsoft.UpdateServices.Administration;
using TallaLin.Implementations;
using TordeNia.Licensing;
using velveren.Logger;
using Xunit;
using static PelbeFen.Enums;

// LicenseRepository keeps the licence key it is checking in a static field, and most classes here read a licence
// (directly or through the service's host): run them one at a time, so that no test reads another's key.
[assembly: CollectionBehavior(DisableTestParallelization = true)]

namespace AlroRex.Tests
{
    /// <summary>
    /// The licence gate (server reply, failure flags, feature switches) and the direct WSUS
    /// repository over the update server's folder.
    /// </summary>
    public class LicensingWsusTests : IDisposable
    {
        private const string PrivateKey = "test-private-key", Salt = "test-salt-value", Iv = "0123456789abcdef";
        private readonly string _dir = Path.Combine(Path.GetTempPath(), "AlroRexLic_" + Guid.NewGuid().ToString("N"));
        private readonly LoggerFactory _loggers;

        public LicensingWsusTests()
        {
            Directory.CreateDirectory(_dir);
            var logConfig = new VelverenLoggerConfiguration { LogPath = _dir, MinimumSeverity = Microsoft.Extensions.Logging.LogLevel.Warning };
            _loggers = new LoggerFactory(new ServiceCollection()
                .AddSingleton<Func<string, VelverenLogger>>(_ => name => new VelverenLogger(name, () => logConfig))
                .BuildServiceProvider());
        }

        public void Dispose() => Directory.Delete(_dir, true);

        private async Task<FeatureManagerRepository> FeaturesFor(string serverReply)
        {
            string path = Path.Combine(_dir, Guid.NewGuid().ToString("N") + ".xml");
            var settingsRepository = new XmlCoreSettingsRepository(path, PrivateKey, Salt, Iv);
            var settings = new CoreSettings(path, new VelverenCrypto(PrivateKey, Salt, Iv)) { LicenseKey = "0123456789ABCDEF0123" };
            Assert.True(settingsRepository.SaveCoreSettings(settings).Success);
            var coreSettings = new CoreSettingsService(settingsRepository, new EventAggregator(), _loggers, null);
            var licences = new LicenseService(new LicenseRepository(new Server(serverReply), coreSettings, _loggers), new EventAggregator());
            var registry = new Registry(@"SOFTWARE\AlroRexTests\" + Guid.NewGuid().ToString("N"));
            var features = new FeatureManagerRepository(licences, coreSettings, registry, _loggers);
            await features.GetFeatureEnablement();
            return features;
        }

        [Fact]
        public async Task Feature_switches_follow_the_licence_level_the_server_names_and_stay_shut_without_a_server()
        {
            var premium = await FeaturesFor("subscription=Premium<br>isactive=1<br>isvalid=1<br>company=Acme");
            Assert.True(await premium.GetFeatureEnablement(FeatureFlags.AllowWsusPublishing));
            Assert.True(await premium.GetFeatureEnablement(FeatureFlags.AllowCustomProducts));
            // Premium is not among the patch-insight levels; multitenancy also needs its registry value.
            Assert.False(await premium.GetFeatureEnablement(FeatureFlags.AllowPatchInsights));
            Assert.False(await premium.GetFeatureEnablement(FeatureFlags.AllowIntuneMultitenancy));

            var expired = await FeaturesFor("subscription=Premium<br>isactive=0<br>isvalid=1");
            Assert.False(await expired.GetFeatureEnablement(FeatureFlags.AllowWsusPublishing));

            var unreachable = await FeaturesFor(null);
            Assert.False(await unreachable.GetFeatureEnablement(FeatureFlags.AllowWsusPublishing));
            Assert.False(await unreachable.GetFeatureEnablement(FeatureFlags.AllowCloudConnection));
        }

        [Fact]
        public void License_factory_flags_an_unreachable_server_as_invalid_and_a_good_reply_as_licensed()
        {
            var unreachable = new LicenseFactory((IDownloader)new Server(null), new EventAggregator());
            License none = unreachable.GetLicense("0123456789ABCDEF0123");
            Assert.Equal(FeatureLevel.Unlicensed, none.SubscriptionLevel);
            Assert.Equal(LicenseValidationFailureTypes.Invalid_ID | LicenseValidationFailureTypes.Not_Subscribed | LicenseValidationFailureTypes.Expired, none.FailedReason);
            Assert.Equal("Invalid license ID", unreachable.GetStatusDescription(none));

            // A bad field is skipped and the others still apply; suspension by the catalog service is "at risk".
            var factory = new LicenseFactory((IDownloader)new Server(null), new EventAggregator());
            License good = factory.CreateNewLicense("0123456789ABCDEF0123", "subscription=Flex<br>devices=many<br>isactive=1<br>company=Acme<br>issuspended=2");
            Assert.Equal(FeatureLevel.Flex, good.SubscriptionLevel);
            Assert.Equal("Acme", good.CompanyName);
            Assert.Equal(LicenseValidationFailureTypes.At_Risk, good.FailedReason);
            Assert.Equal("0123456789ABCDEF0123", good.ID);
            Assert.False(factory.IsLicenseKeyWellformed("0123456789ABCDEF012G"));
        }

        [Fact]
        public async Task Wsus_repository_lists_published_updates_and_cleans_up_superseded_ones()
        {
            string old = Environment.GetEnvironmentVariable(AdminProxy.FolderSetting);
            string server = Path.Combine(_dir, "wsus");
            Environment.SetEnvironmentVariable(AdminProxy.FolderSetting, server);
            try
            {
                Guid first = Guid.NewGuid(), second = Guid.NewGuid();
                Directory.CreateDirectory(Path.Combine(server, "Updates"));
                Publish(server, first, "Tool 1.0");
                Publish(server, second, "Tool 2.0", first);
                string orphan = Directory.CreateDirectory(Path.Combine(server, "WsusContent", "UpdateServicesPackages", Guid.NewGuid().ToString("D"))).FullName;
                File.WriteAllBytes(Path.Combine(orphan, "setup.exe"), new byte[10]);

                var wsus = new SdkWsusRepository(null, new EventAggregator(), null);
                var updates = await wsus.GetAllLocallyPublishedUpdates("RallaTix");
                Assert.Equal(2, updates.Count);
                Assert.True(updates.Single(u => u.ID == first).IsSuperseded);
                Assert.Empty(await wsus.GetAllLocallyPublishedUpdates("Other"));

                Assert.True(await wsus.TestVELVERENCategoryExists());
                Guid product = (await wsus.GetVELVERENCategorySelectionState()).Single(p => !p.Value).Key;
                await wsus.EnableCategory(product);
                Assert.True((await wsus.GetVELVERENCategorySelectionState())[product]);

                var cleanup = await wsus.RunUpdateCleanup(true);
                Assert.Equal(Tuple.Create(1, 1, 10L), cleanup);
                Assert.Equal(second, (await wsus.GetAllLocallyPublishedUpdates()).Single().ID);
                Assert.False(Directory.Exists(orphan));
                await Assert.ThrowsAsync<WsusObjectNotFoundException>(() => wsus.GetSdpFromUpdate(first, 1));
            }
            finally
            {
                Environment.SetEnvironmentVariable(AdminProxy.FolderSetting, old);
            }
        }

        private static void Publish(string server, Guid id, string title, params Guid[] supersedes)
        {
            var sdp = new SoftwareDistributionPackage { PackageId = id, Title = title, VendorName = "RallaTix" };
            sdp.ProductNames.Add("Tool");
            sdp.SupersededPackages.AddRange(supersedes);
            sdp.Save(Path.Combine(server, "Updates", id.ToString("D") + ".xml"));
        }

        /// <summary>The licence server: answers every query with the given text, or is unreachable (null).</summary>
        private sealed class Server : IFactory<IDownloader>, IDownloader
        {
            private readonly string _reply;

            public Server(string reply) => _reply = reply;

            public IDownloader CreateInstance() => this;

            public string DownloadString(Uri url) => _reply ?? throw new WebException("The remote name could not be resolved");

            public Task<string> DownloadStringAsync(Uri url, IProgress<int> progress = null, CancellationToken cancellationToken = default)
                => Task.FromResult(url.Query.Contains("getfeatureflags") ? string.Empty : DownloadString(url));

            public void DownloadFile(Uri url, string path) => throw new NotSupportedException();

            public Task DownloadFileAsync(Uri catalogUrl, string fullName, IProgress<int> progress = null, CancellationToken cancellationToken = default) => throw new NotSupportedException();

            public void DownloadFile(PayloadFile payload) => throw new NotSupportedException();

            public DownloadJob RetrieveFile(PayloadFile payloadFile) => throw new NotSupportedException();

            public void Dispose()
            {
            }
        }
    }
}
