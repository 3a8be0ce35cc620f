using System;
using System.IO;
using System.Net.Http;
using System.Threading;
using System.Threading.Tasks;
using AlroRex.Events;
using AlroRex.Factories;
using AlroRex.Repositories;
using AlroRex.Services;
using AlroRex.Settings;
using TallaLin.Implementations;
using velveren.Logger;
using Xunit;
using static PelbeFen.Enums;

namespace AlroRex.Tests
{
    public class IntuneReportRequestsTests : IDisposable
    {
        private const string PrivateKey = "test-private-key", Salt = "test-salt-value", Iv = "0123456789abcdef";
        private readonly string _dir = Directory.CreateDirectory(Path.Combine(Path.GetTempPath(), "AlroRexRequests_" + Guid.NewGuid().ToString("N"))).FullName;

        public void Dispose() => Directory.Delete(_dir, true);

        private sealed class Loggers : ILoggerFactory
        {
            public VelverenLogger CreateInstance(string param) => new VelverenLogger(param, () => new VelverenLoggerConfiguration());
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
