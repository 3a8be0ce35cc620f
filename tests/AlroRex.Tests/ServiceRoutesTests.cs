using System;
using System.IO;
using System.Net;
using System.Net.Http;
using System.Threading;
using System.Threading.Tasks;
using System.Web.Http.Results;
using AlroRex.ConfigApi.Controllers;
using AlroRex.Dtos;
using AlroRex.Events;
using AlroRex.Factories;
using AlroRex.Repositories;
using AlroRex.Services;
using AlroRex.Services.ProductTree;
using AlroRex.Settings;
using TallaLin.Implementations;
using TordeNia;
using Newtonsoft.Json;
using velveren.Logger;
using Xunit;
using static PelbeFen.Enums;

namespace AlroRex.Tests
{
    /// <summary>Runs with the loopback tests: the export reads the machine-wide registry value Path.</summary>
    [Collection(nameof(ConfigApiLoopbackTests))]
    public class ServiceRoutesTests : IDisposable
    {
        private sealed class Loggers : ILoggerFactory
        {
            public VelverenLogger CreateInstance(string param) => new VelverenLogger(param, () => new VelverenLoggerConfiguration());
        }

        private static readonly ILoggerFactory Logs = new Loggers();
        private readonly string _dir = Path.Combine(Path.GetTempPath(), "AlroRexRoutes_" + Guid.NewGuid().ToString("N"));

        public ServiceRoutesTests() => Directory.CreateDirectory(_dir);

        public void Dispose() => Directory.Delete(_dir, true);

        /// <summary>A settings file saved in the test folder, served by the core's settings service.</summary>
        private CoreSettingsService NewSettingsService()
        {
            var settingsPath = Path.Combine(_dir, "Settings.xml");
            var repository = new XmlCoreSettingsRepository(settingsPath, "test-private-key", "test-salt-value", "0123456789abcdef");
            Assert.True(repository.SaveCoreSettings(new CoreSettings(settingsPath, new VelverenCrypto("test-private-key", "test-salt-value", "0123456789abcdef"))).Success);
            return new CoreSettingsService(repository, new EventAggregator(), Logs, new Registry(@"SOFTWARE\AlroRex.Tests"));
        }

        [Fact]
        public async Task ExportSettings_SendsACabinetThatImportAccepts_NotFoundWithoutSettingsFiles()
        {
            var serviceRegistry = new VelverenServiceRegistry();
            var previousPath = serviceRegistry.GetRegistryValue("Path");
            try
            {
                serviceRegistry.SetRegistryValue("Path", _dir);
                var controller = new ServiceActionController(serviceRegistry, null, null, null, new EventAggregator(), Logs, new CancellationTokenSource(), NewSettingsService());

                var cabinet = Path.Combine(_dir, "export.cab");
                using (var response = await (await controller.ExportSettingsAsync()).ExecuteAsync(CancellationToken.None))
                using (var file = File.Create(cabinet))
                {
                    await (await response.Content.ReadAsStreamAsync()).CopyToAsync(file);
                }

                // The same check a settings import makes before it reads a cabinet.
                Assert.True(CylaTra.FileSystem.CabinetContainsFile(cabinet, "Settings.xml"));

                Directory.CreateDirectory(Path.Combine(_dir, "empty"));
                serviceRegistry.SetRegistryValue("Path", Path.Combine(_dir, "empty"));
                var nothing = await controller.ExportSettingsAsync();
                Assert.Equal(HttpStatusCode.NotFound, (HttpStatusCode)nothing.GetType().GetProperty("StatusCode").GetValue(nothing));
            }
            finally
            {
                ConfigApiLoopbackTests.RestoreServiceValue("Path", previousPath);
            }
        }

        [Fact]
        public async Task FilterRebuild_BuildsAnIndexThatNewFilterAvailableTellsApart()
        {
            var settings = NewSettingsService();
            var packages = new PackageService(null, new SupportedProductsService(new HttpClient(), settings, null, Logs),
                null, null, new Registry(@"SOFTWARE\AlroRex.Tests"), null, new EventAggregator(), settings, Logs, null);
            var controller = new FilterController(packages, new EventAggregator(), Logs, new CancellationTokenSource());

            Assert.IsType<OkResult>(await controller.RebuildFilterIndicesAsync());
            var first = packages.GetProductFilterIndex(ProductType.WsusUpdate).Id;
            Assert.False(((OkNegotiatedContentResult<bool>)await controller.IsNewFilterIndexAvailableAsync(ProductType.WsusUpdate, first)).Content);
            // An index restored from the route's DTO asks with the same id.
            var restored = ProductFilterIndex.FromDto(((OkNegotiatedContentResult<ProductFilterIndexDto>)await controller.GetProductFilterIndexAsync(ProductType.WsusUpdate)).Content);
            Assert.False(((OkNegotiatedContentResult<bool>)await controller.IsNewFilterIndexAvailableAsync(ProductType.WsusUpdate, restored.Id)).Content);

            Assert.IsType<OkResult>(await controller.RebuildFilterIndicesAsync());
            Assert.True(((OkNegotiatedContentResult<bool>)await controller.IsNewFilterIndexAvailableAsync(ProductType.WsusUpdate, first)).Content);
        }

        [Fact]
        public void FilterIndex_SentAsJson_RestoresDisabledMetadataOnlyAndScopeSets()
        {
            var id = Guid.NewGuid();
            var vendor = new Vendor("Vendor");
            var product = new Product { ProductId = id };
            product.RightClickOptions.MetaData = true;
            product.RightClickOptions.SccmRoleScopeTagIDs.Add("SMS00010");
            vendor.Products.Add(product);
            var index = new ProductFilterIndexBuilder().BuildUnified([vendor], null, null, null, [], null);

            // The route's DTO as the filter client reads it back.
            var json = JsonConvert.SerializeObject(index.ToDto());
            var restored = ProductFilterIndex.FromDto(JsonConvert.DeserializeObject<ProductFilterIndexDto>(json));

            Assert.True(restored.HasDisabled(id));
            Assert.True(restored.IsMetadataOnly(id));
            Assert.True(restored.HasConfigMgrSecurityScopes(id));
        }
    }
}
