using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Net.Http;
using System.Threading;
using System.Threading.Tasks;
using AlroRex.ConfigApi.Client;
using AlroRex.Events;
using AlroRex.Factories;
using AlroRex.Repositories;
using AlroRex.Services;
using AlroRex.Settings;
using TallaLin.Implementations;
using TordeNia;
using TordeNia.Telemetry;
using velveren.Logger;
using Xunit;
using static PelbeFen.Enums;

namespace AlroRex.Tests
{
    /// <summary>
    /// The catalog job: a local catalog and custom supported products, processed on a readiness wait.
    /// </summary>
    public class PackageServiceTests : IDisposable
    {
        private const string Smc = "http://schemas.microsoft.com/sms/2005/04/CorporatePublishing/SystemsManagementCatalog.xsd";
        private const string Sdp = "http://schemas.microsoft.com/wsus/2005/04/CorporatePublishing/SoftwareDistributionPackage.xsd";
        private static readonly Guid VendorId = Guid.NewGuid(), FooId = Guid.NewGuid(), BarId = Guid.NewGuid();
        private readonly string _dir = Path.Combine(Path.GetTempPath(), "AlroRexPkg_" + Guid.NewGuid().ToString("N"));

        private sealed class Loggers : ILoggerFactory
        {
            public VelverenLogger CreateInstance(string param) => new VelverenLogger(param, () => new VelverenLoggerConfiguration());
        }

        /// <summary>The customer portal publishes no time stamps.</summary>
        private sealed class SilentPortal : ICustomerPortalApiClient
        {
            public Task<List<FileTimestamp>> GetTimestamps(CancellationToken cancellationToken) => Task.FromResult(new List<FileTimestamp>());
            public Task<HttpResponseMessage> SendUsageAsync(PublisherUsage publisherUsage, CancellationToken cancellationToken) => throw new NotSupportedException();
            public Task<HttpResponseMessage> PulseAsync(string licenseId, CancellationToken cancellationToken) => throw new NotSupportedException();
        }

        public PackageServiceTests() => Directory.CreateDirectory(_dir);

        public void Dispose() => Directory.Delete(_dir, true);

        private static string SdpXml(string title, string state, string created) =>
            $"<smc:SoftwareDistributionPackage xmlns:sdp=\"{Sdp}\" PackageId=\"{Guid.NewGuid()}\" CreationDate=\"{created}\" PublicationState=\"{state}\">" +
            $"<sdp:Title>{title}</sdp:Title><sdp:InstallableItem Type=\"CommandLine\" Id=\"{Guid.NewGuid()}\">" +
            "<sdp:OriginFile FileName=\"setup.exe\" Size=\"1000\" Modified=\"2030-01-01T00:00:00Z\" OriginUri=\"http://downloads.invalid/setup.exe\" />" +
            "</sdp:InstallableItem></smc:SoftwareDistributionPackage>";

        private static string ProductXml(Guid id, string name) =>
            $"<Product name=\"{name}\" id=\"{id}\" vendorid=\"{VendorId}\"><Include>{name}%</Include><Capability>Update</Capability></Product>";

        [Fact]
        public async Task Catalog_processing_serves_matched_packages_and_flags_expired_and_missing_content_products()
        {
            var catalog = Path.Combine(_dir, "catalog.xml");
            File.WriteAllText(catalog, $"<smc:SystemsManagementCatalog xmlns:smc=\"{Smc}\">" +
                SdpXml("Foo Reader 1.0", "Expired", "2030-01-01T00:00:00Z") +
                SdpXml("Bar Tool 1.0", "Published", "2030-01-01T00:00:00Z") +
                SdpXml("Bar Tool 2.0", "Published", "2030-02-01T00:00:00Z") +
                "</smc:SystemsManagementCatalog>");
            var supported = Path.Combine(_dir, "supported.xml");
            File.WriteAllText(supported, $"<SupportedProducts><Vendor name=\"Contoso\" id=\"{VendorId}\">" +
                ProductXml(FooId, "Foo Reader") + ProductXml(BarId, "Bar Tool") + "</Vendor></SupportedProducts>");

            var loggers = new Loggers();
            var settingsPath = Path.Combine(_dir, "Settings.xml");
            var settingsRepository = new XmlCoreSettingsRepository(settingsPath, "test-private-key", "test-salt-value", "0123456789abcdef");
            Assert.True(settingsRepository.SaveCoreSettings(new CoreSettings(settingsPath, new VelverenCrypto("test-private-key", "test-salt-value", "0123456789abcdef"))).Success);
            var registry = new Registry(@"SOFTWARE\AlroRexTests");
            var settings = new CoreSettingsService(settingsRepository, new EventAggregator(), loggers, registry);
            settings.GetCoreSettings().LocalSdp = catalog;
            settings.GetCoreSettings().CustomSupportedProducts = supported;
            settings.GetCoreSettings().UpdatableApplications.AddRange(new[]
            {
                new SearchPattern(FooId, VendorId) { Product = "Foo Reader", Include = "Foo Reader%" },
                new SearchPattern(BarId, VendorId) { Product = "Bar Tool", Include = "Bar Tool%" },
            });

            var service = new PackageService(new SilentPortal(),
                new SupportedProductsService(new HttpClient(), settings, null, loggers),
                new VelverenCatalogService(_dir, null, null, catalog, true),
                null, registry, null, new EventAggregator(), settings, loggers, null);

            await service.WaitForPackagesToBeReady(CancellationToken.None);

            // Every catalog package that a selected product's rules match is served, expired ones too.
            Assert.Equal(new[] { "Bar Tool 1.0", "Bar Tool 2.0", "Foo Reader 1.0" },
                service.GetPackages(ProductType.WsusUpdate).Select(p => p.Sdp.Title).OrderBy(t => t).ToArray());
            // One DTO a product: its newest published package, else its newest one.
            Assert.Equal(new[] { "Bar Tool 2.0", "Foo Reader 1.0" },
                service.GetPackageDtos(ProductType.WsusUpdate).Select(d => d.Title).OrderBy(t => t).ToArray());
            var products = service.GetSupportedProducts(ProductType.WsusUpdate).SelectMany(v => v.Products).ToList();
            Assert.True(products.Single(p => p.ProductId == FooId).IsExpired);
            Assert.False(products.Single(p => p.ProductId == BarId).IsExpired);

            service.MarkProductsWithMissingCloudContent(new[] { BarId });
            Assert.Equal(new[] { BarId }, service.GetProductIdsWithMissingCloudContent());
            Assert.True(service.GetSupportedProducts(ProductType.WsusUpdate).SelectMany(v => v.Products).Single(p => p.ProductId == BarId).HasMissingCloudContent);
        }
    }
}
