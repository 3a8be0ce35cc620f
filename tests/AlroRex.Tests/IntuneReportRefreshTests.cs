using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Net.Http;
using System.Threading;
using System.Threading.Tasks;
using AlroRex.Events;
using AlroRex.Factories;
using AlroRex.Repositories;
using AlroRex.Repositories.Interfaces;
using AlroRex.Services;
using AlroRex.Settings;
using TallaLin.Implementations;
using TordeNia;
using TordeNia.ApplicationDiscovery;
using TordeNia.Intune;
using velveren.Logger;
using Xunit;
using static PelbeFen.Enums;

namespace AlroRex.Tests
{
    public class IntuneReportRefreshTests : IDisposable
    {
        private const string PrivateKey = "test-private-key", Salt = "test-salt-value", Iv = "0123456789abcdef";
        private readonly string _dir = Directory.CreateDirectory(Path.Combine(Path.GetTempPath(), "AlroRexReports_" + Guid.NewGuid().ToString("N"))).FullName;

        public void Dispose() => Directory.Delete(_dir, true);

        private sealed class Loggers : ILoggerFactory
        {
            public VelverenLogger CreateInstance(string param) => new VelverenLogger(param, () => new VelverenLoggerConfiguration());
        }

        /// <summary>Records the tenants it is connected to and answers with a one-app install status report and the inventory rows and app list that a test sets.</summary>
        private sealed class ReportRepository : IIntuneReportRepository
        {
            public readonly List<Guid> Connected = new List<Guid>();
            public readonly List<DetectedApp> Inventory = new List<DetectedApp>();
            public readonly List<Win32LoBApp> Apps = new List<Win32LoBApp>();
            public Task<IEnumerable<string>> Connect(Guid tenantId) { Connected.Add(tenantId); return Task.FromResult<IEnumerable<string>>(new string[0]); }
            public Task<List<AppInstallationStatusItem>> GetCachedAppInstallStatus(bool useCache, Guid tenantId) => Task.FromResult(new List<AppInstallationStatusItem>());
            public Task<List<Win32LoBApp>> GetCachedApplicationListAsync(bool useCache, Guid tenantId) => Task.FromResult(new List<Win32LoBApp>());
            public void ClearCache() => throw new NotSupportedException();
            public Task<IEnumerable<AppInstallationStatusItem>> GetAppInstallStatus(bool useCache, string tenantName = "") => Task.FromResult<IEnumerable<AppInstallationStatusItem>>(new[] { new AppInstallationStatusItem { ApplicationId = "a1", DisplayName = "Foo Reader" } });
            public Task<List<DetectedApp>> GetAppInventoryRawData(bool useCache, string tenantName = "") => Task.FromResult(Inventory);
            public Task<List<ManagedApp>> GetDetectedApps(bool useCache, Guid tenantId, ProductType productType = ProductType.Unknown) => throw new NotSupportedException();
            public Task<List<ManagedApp>> GetAllSupportedAppsWithDetectionStatus(Guid tenantId, ProductType productType = ProductType.Unknown) => throw new NotSupportedException();
            public Task<List<DeviceAppInstance>> GetDeviceInstancesAsync(Guid tenantId, string applicationName, ProductType productType = ProductType.Unknown) => throw new NotSupportedException();
            public Task<List<Win32LoBApp>> GetApplicationListAsync(string requestFilter) => Task.FromResult(Apps);
        }

        [Fact]
        public async Task Report_refresh_skips_the_placeholder_tenant_and_connects_to_a_configured_one()
        {
            string path = Path.Combine(_dir, "Settings.xml");
            // A missing settings file gives the defaults: one placeholder tenant without sign-in.
            var settings = new CoreSettings(path, new VelverenCrypto(PrivateKey, Salt, Iv));
            var loggers = new Loggers();
            var events = new EventAggregator();
            var reports = new ReportRepository();
            var settingsService = new CoreSettingsService(new XmlCoreSettingsRepository(path, PrivateKey, Salt, Iv), events, loggers, null);
            var databases = new IntuneReportDatabaseFactory(loggers);
            var service = new IntuneReportBackgroundService(reports, new Registry(@"SOFTWARE\AlroRexTests"), events, settingsService, loggers, databases);

            await service.GenerateCachedReports(CancellationToken.None);
            Assert.Empty(reports.Connected);

            var configured = new Tenant
            {
                AuthenticationSettings = new TenantAuth { ApplicationId = "app", ApplicationSecret = "secret", FriendlyName = "Contoso", Authority = "https://login.microsoftonline.com/contoso.onmicrosoft.com" }
            };
            settings.IntuneTenants.Add(configured);
            Assert.True(settingsService.SaveCoreSettings(settings).Success);
            await service.GenerateCachedReports(CancellationToken.None);
            Assert.Equal(new[] { configured.Id }, reports.Connected);
            // The refreshed install status is what the repository's cached reads find.
            var stored = Assert.Single(databases.GetOrCreate(configured.Id).GetCollection<AppInstallationStatusItem>("AppInstallStatus").FindAll());
            Assert.Equal("Foo Reader", stored.DisplayName);
        }

        private static AppInventoryRowDataItem Row(string key, string name, string version, string device) => new AppInventoryRowDataItem
        {
            ApplicationKey = key, ApplicationName = name, ApplicationVersion = version, deviceName = device, platform = "Windows"
        };

        private static ManagedApp Product(string name, string vendor) => new ManagedApp { ApplicationName = name, VendorName = vendor, SqlIncludeFilter = name + "%", SqlVersionInclude = "%" };

        [Fact]
        public async Task Refresh_stores_one_entry_per_key_split_by_the_catalogues_and_an_empty_report_clears_them()
        {
            var loggers = new Loggers();
            var events = new EventAggregator();
            var databases = new IntuneReportDatabaseFactory(loggers);
            var tenantId = Guid.NewGuid();
            // The catalogues of the two product types: the scan's apps and its updates.
            using var catalogues = events.Subscribe<GetSupportedProductsRequest>(request => request.Completion.TrySetResult(
                request.ProductType == ProductType.IntuneUpdate ? new List<ManagedApp> { Product("Bar Tool", "Fabrikam") } : new List<ManagedApp> { Product("Foo Reader", "Contoso") }));
            var reader = new IntuneReportRepository(null, null, null, new Registry(@"SOFTWARE\AlroRexTests"), loggers, events, databases);
            var inventory = new ReportRepository();
            var service = new IntuneReportBackgroundService(inventory, new Registry(@"SOFTWARE\AlroRexTests"), events, null, loggers, databases);

            // Two versions of one app on two devices; a device reported twice for one key counts once.
            inventory.Inventory.AddRange(new[] { Row("k1", "Foo Reader 1.0", "1.0", "DEV1"), Row("k1", "Foo Reader 1.0", "1.0", "dev1"), Row("k2", "Foo Reader 2.0", "2.0", "DEV2"), Row("k3", "Bar Tool", "3.1", "DEV2"), Row("k4", "Unlisted", "1", "DEV1") });
            await service.GenerateReportForTenantAsync(tenantId, false, CancellationToken.None);

            var app = Assert.Single(await reader.GetDetectedApps(true, tenantId, ProductType.IntuneApp));
            Assert.Equal(("Foo Reader", "Contoso", 2), (app.ApplicationName, app.VendorName, app.Count));
            var devices = await reader.GetDeviceInstancesAsync(tenantId, "Foo Reader", ProductType.IntuneApp);
            Assert.Equal(new[] { "DEV1 Foo Reader 1.0 1.0 k1", "DEV2 Foo Reader 2.0 2.0 k2" },
                devices.Select(d => $"{d.DeviceName} {d.ApplicationName} {d.ApplicationVersion} {d.ApplicationKey}").OrderBy(d => d));
            var update = Assert.Single(await reader.GetDetectedApps(true, tenantId, ProductType.IntuneUpdate));
            Assert.Equal(("Bar Tool", "Fabrikam", 1), (update.ApplicationName, update.VendorName, update.Count));
            Assert.Empty(await reader.GetDeviceInstancesAsync(tenantId, "Bar Tool", ProductType.IntuneApp));

            // An empty report leaves nothing of the earlier one.
            inventory.Inventory.Clear();
            await service.GenerateReportForTenantAsync(tenantId, false, CancellationToken.None);
            var database = databases.GetOrCreate(tenantId);
            Assert.Equal(new[] { 0, 0, 0, 0 }, new[] { "AppInventoryApps", "AppInventoryAppsDevices", "AppInventoryUpdates", "AppInventoryUpdatesDevices" }.Select(name => database.GetCollection(name).Count()));
            Assert.Empty(await reader.GetDeviceInstancesAsync(tenantId, "Foo Reader", ProductType.IntuneApp));
        }

        [Fact]
        public async Task Cached_application_list_carries_the_notes_assignment_description_and_dates_of_the_tenants_app()
        {
            var loggers = new Loggers();
            var events = new EventAggregator();
            var databases = new IntuneReportDatabaseFactory(loggers);
            var tenantId = Guid.NewGuid();
            var graph = new ReportRepository();
            var created = new DateTime(2024, 1, 2, 3, 4, 5);
            graph.Apps.Add(new Win32LoBApp { id = "a0", notes = "PmpAppId:other" });
            graph.Apps.Add(new Win32LoBApp { id = "a1", notes = "PmpAppId:1234", isAssigned = true, description = "Reads foo", createdDateTime = created, lastModifiedDateTime = created.AddDays(1) });
            await new IntuneReportBackgroundService(graph, new Registry(@"SOFTWARE\AlroRexTests"), events, null, loggers, databases).GenerateReportForTenantAsync(tenantId, false, CancellationToken.None);

            var reader = new IntuneReportRepository(null, null, null, new Registry(@"SOFTWARE\AlroRexTests"), loggers, events, databases);
            var app = Assert.Single(await reader.GetCachedApplicationListAsync(true, tenantId));
            Assert.Equal(("a1", "Foo Reader", "PmpAppId:1234", true, "Reads foo", created, created.AddDays(1)),
                (app.id, app.displayName, app.notes, app.isAssigned, app.description, app.createdDateTime, app.lastModifiedDateTime));
        }

        [Fact]
        public async Task Supported_apps_report_returns_once_the_report_and_package_services_answer_its_requests()
        {
            string supported = Path.Combine(_dir, "supported.xml"), path = Path.Combine(_dir, "Settings.xml");
            File.WriteAllText(supported, $"<SupportedProducts><Vendor name=\"Contoso\" id=\"{Guid.NewGuid()}\">" +
                $"<Product name=\"Foo Reader\" id=\"{Guid.NewGuid()}\"><Include>Foo Reader%</Include><Capability>Install</Capability></Product></Vendor></SupportedProducts>");
            var loggers = new Loggers();
            var events = new EventAggregator();
            var registry = new Registry(@"SOFTWARE\AlroRexTests");
            var settings = new CoreSettingsService(new XmlCoreSettingsRepository(path, PrivateKey, Salt, Iv), events, loggers, registry);
            settings.GetCoreSettings().CustomSupportedProducts = supported;
            var packages = new PackageService(null, new SupportedProductsService(new HttpClient(), settings, null, loggers), null, null, registry, null, events, settings, loggers, null);
            // One report repository for the request's publisher and for the report service, as the service's DI shares it.
            var databases = new IntuneReportDatabaseFactory(loggers);
            var repository = new IntuneReportRepository(settings, null, null, registry, loggers, events, databases);
            var reports = new IntuneReportBackgroundService(repository, registry, events, settings, loggers, databases);
            await packages.StartAsync(CancellationToken.None);
            await reports.StartAsync(CancellationToken.None);
            try
            {
                // No report is stored for the tenant, and it is not in the settings, so its report fails.
                var call = repository.GetAllSupportedAppsWithDetectionStatus(Guid.NewGuid(), ProductType.IntuneApp);
                Assert.Same(call, await Task.WhenAny(call, Task.Delay(TimeSpan.FromSeconds(30))));
                var app = Assert.Single(await call);
                Assert.Equal(("Foo Reader", "Contoso", 0), (app.ApplicationName, app.VendorName, app.Count));
            }
            finally
            {
                await reports.StopAsync(CancellationToken.None);
                await packages.StopAsync(CancellationToken.None);
            }
        }
    }
}
