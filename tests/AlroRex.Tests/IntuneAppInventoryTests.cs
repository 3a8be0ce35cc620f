using System;
using System.Collections.Generic;
using System.IO;
using System.IO.Compression;
using System.Linq;
using System.Net;
using System.Net.Http;
using System.Net.Sockets;
using System.Text;
using System.Threading;
using System.Threading.Tasks;
using AlroRex.ConfigApi.Client;
using AlroRex.ConfigApi.Controllers;
using AlroRex.ConfigApi.Server;
using AlroRex.Events;
using AlroRex.Factories;
using AlroRex.Factories.Interfaces;
using AlroRex.Jobs;
using AlroRex.Net;
using AlroRex.Repositories;
using AlroRex.Repositories.Interfaces;
using AlroRex.Services;
using AlroRex.Services.Interfaces;
using AlroRex.Settings;
using Microsoft.Extensions.DependencyInjection;
using Microsoft.Identity.Client;
using Newtonsoft.Json;
using Newtonsoft.Json.Linq;
using TallaLin.Implementations;
using TallaLin.Interfaces;
using TordeNia.Intune;
using velveren.Logger;
using Xunit;
using static PelbeFen.Enums;

namespace AlroRex.Tests
{
    /// <summary>
    /// The Intune scan through the Config API, over the app inventory cache that the tenant report
    /// refresh writes from Graph.
    /// Runs with the loopback tests: it sets the machine-wide Config API port and the loopback
    /// Intune endpoint permission.
    /// </summary>
    [Collection(nameof(ConfigApiLoopbackTests))]
    public class IntuneAppInventoryTests : IDisposable
    {
        private const string PrivateKey = "test-private-key", Salt = "test-salt-value", Iv = "0123456789abcdef";
        private readonly string _dir = Directory.CreateDirectory(Path.Combine(Path.GetTempPath(), "AlroRexInventory_" + Guid.NewGuid().ToString("N"))).FullName;

        public void Dispose() => Directory.Delete(_dir, true);

        private sealed class Loggers : ILoggerFactory
        {
            public VelverenLogger CreateInstance(string param) => new VelverenLogger(param, () => new VelverenLoggerConfiguration());
        }

        /// <summary>Without a licence key the licence is read without a download.</summary>
        private sealed class NoDownloads : IFactory<IDownloader>
        {
            public IDownloader CreateInstance() => null;
        }

        internal static int FreePort()
        {
            var probe = new TcpListener(IPAddress.Loopback, 0);
            probe.Start();
            int port = ((IPEndPoint)probe.LocalEndpoint).Port;
            probe.Stop();
            return port;
        }

        /// <summary>
        /// Answers as Graph's report export does: a job per request, completed at the first status
        /// check, whose file is a zip holding the report's rows as JSON.
        /// </summary>
        private static async Task ServeGraphAsync(HttpListener listener, string baseUrl, Dictionary<string, object[]> rowsByReport)
        {
            var jobs = new Dictionary<string, string>();
            while (listener.IsListening)
            {
                HttpListenerContext context;
                try { context = await listener.GetContextAsync(); } catch (Exception) { return; }
                string path = Uri.UnescapeDataString(context.Request.Url.AbsolutePath);
                byte[] body;
                if (context.Request.HttpMethod == "POST" && path.EndsWith("/deviceManagement/reports/exportJobs"))
                {
                    string reportName;
                    using (var reader = new StreamReader(context.Request.InputStream))
                    {
                        reportName = (string)JObject.Parse(reader.ReadToEnd())["reportName"];
                    }
                    string id = reportName + "_" + Guid.NewGuid().ToString("N");
                    jobs[id] = reportName;
                    body = Encoding.UTF8.GetBytes(JsonConvert.SerializeObject(new { id, reportName, status = "notStarted" }));
                }
                else if (path.Contains("/deviceManagement/reports/exportJobs('"))
                {
                    string id = path.Split('\'')[1];
                    body = Encoding.UTF8.GetBytes(JsonConvert.SerializeObject(new { id, reportName = jobs[id], status = "completed", url = baseUrl + "/files/" + id, requestDateTime = DateTime.UtcNow, expirationDateTime = DateTime.UtcNow.AddHours(1) }));
                }
                else
                {
                    string id = path.Substring(path.LastIndexOf('/') + 1);
                    rowsByReport.TryGetValue(jobs[id], out var rows);
                    using var zip = new MemoryStream();
                    using (var archive = new ZipArchive(zip, ZipArchiveMode.Create, true))
                    using (var writer = new StreamWriter(archive.CreateEntry(id + ".json").Open()))
                    {
                        writer.Write(JsonConvert.SerializeObject(new { values = rows ?? new object[0] }));
                    }
                    body = zip.ToArray();
                }
                context.Response.ContentType = "application/json";
                context.Response.OutputStream.Write(body, 0, body.Length);
                context.Response.Close();
            }
        }

        [Fact]
        public async Task Intune_scan_route_returns_the_tenants_supported_apps_with_their_device_counts_and_devices()
        {
            int graphPort = FreePort(), apiPort = FreePort();
            string graph = $"http://127.0.0.1:{graphPort}";
            var rows = new Dictionary<string, object[]>
            {
                ["AppInvRawData"] = new object[]
                {
                    new { ApplicationKey = "k1", ApplicationName = "Foo Reader 1.0", ApplicationVersion = "1.0", DeviceName = "DEV1", OSVersion = "10.0", Platform = "Windows", EmailAddress = "a@contoso.test" },
                    new { ApplicationKey = "k2", ApplicationName = "Foo Reader 2.0", ApplicationVersion = "2.0", DeviceName = "DEV2", OSVersion = "10.0", Platform = "Windows", EmailAddress = "b@contoso.test" },
                    new { ApplicationKey = "k3", ApplicationName = "Baz Viewer", ApplicationVersion = "5", DeviceName = "DEV2", OSVersion = "10.0", Platform = "Windows", EmailAddress = "b@contoso.test" },
                    new { ApplicationKey = "k4", ApplicationName = "Unlisted Tool", ApplicationVersion = "1", DeviceName = "DEV1", OSVersion = "10.0", Platform = "Windows", EmailAddress = "a@contoso.test" },
                    new { ApplicationKey = "k5", ApplicationName = "Bar Tool", ApplicationVersion = "3.1", DeviceName = "DEV1", OSVersion = "10.0", Platform = "Windows", EmailAddress = "a@contoso.test" },
                    new { ApplicationKey = "k6", ApplicationName = "Bar Tool", ApplicationVersion = "3.2", DeviceName = "DEV3", OSVersion = "10.0", Platform = "Windows", EmailAddress = "c@contoso.test" },
                }
            };
            var listener = new HttpListener();
            listener.Prefixes.Add(graph + "/");
            listener.Start();
            var serving = ServeGraphAsync(listener, graph, rows);

            string supported = Path.Combine(_dir, "supported.xml"), path = Path.Combine(_dir, "Settings.xml");
            File.WriteAllText(supported, $"<SupportedProducts><Vendor name=\"Contoso\" id=\"{Guid.NewGuid()}\">" +
                $"<Product name=\"Foo Reader\" id=\"{Guid.NewGuid()}\"><SQLSearchInclude>Foo Reader%</SQLSearchInclude><Capability>Install</Capability></Product>" +
                $"<Product name=\"Baz Viewer\" id=\"{Guid.NewGuid()}\"><SQLSearchInclude>Baz Viewer%</SQLSearchInclude><Capability>Install</Capability></Product>" +
                $"<Product name=\"Bar Tool\" id=\"{Guid.NewGuid()}\"><SQLSearchInclude>Bar Tool%</SQLSearchInclude><Capability>Update</Capability></Product></Vendor></SupportedProducts>");
            // The tenant's Graph is the listener; its sign-in authority is never reached, since the
            // test has signed the application in already (MSAL's shared token cache).
            var tenant = new Tenant { AuthenticationSettings = new TenantAuth { ApplicationId = "inventory-app", ApplicationSecret = "secret", FriendlyName = "Contoso", Authority = "https://127.0.0.1:1/contoso.test", AuthenticationUrl = graph, GraphBaseUrl = graph + "/beta" } };
            await SignInAsync(tenant.AuthenticationSettings);

            var serviceRegistry = new VelverenServiceRegistry();
            string previousPort = serviceRegistry.GetRegistryValue("ConfigApiPort"), previousLocal = serviceRegistry.GetRegistryValue(nameof(AllowLocalIntuneEndpoints));
            serviceRegistry.SetRegistryValue("ConfigApiPort", apiPort.ToString());
            serviceRegistry.SetRegistryValue(nameof(AllowLocalIntuneEndpoints), "1");
            var loggers = new Loggers();
            var events = new EventAggregator();
            IRegistry registry = new Registry(@"SOFTWARE\AlroRexTests");
            var settings = new CoreSettings(path, new VelverenCrypto(PrivateKey, Salt, Iv)) { CustomSupportedProducts = supported };
            settings.IntuneTenants.Add(tenant);
            var settingsRepository = new XmlCoreSettingsRepository(path, PrivateKey, Salt, Iv);
            Assert.True(settingsRepository.SaveCoreSettings(settings).Success);
            var settingsService = new CoreSettingsService(settingsRepository, events, loggers, registry);
            var services = new ServiceCollection()
                .AddSingleton<ILoggerFactory>(loggers)
                .AddSingleton(registry)
                .AddSingleton<IEventAggregator>(events)
                .AddSingleton(new CancellationTokenSource())
                .AddSingleton<ICoreSettingsService>(settingsService)
                .AddSingleton<IFactory<IWebProxy>, ProxyFactory>()
                .AddSingleton<ILicenseService>(sp => new LicenseService(new LicenseRepository(new NoDownloads(), settingsService, loggers), events))
                .AddSingleton<IIntuneReportDatabaseFactory, IntuneReportDatabaseFactory>()
                .AddSingleton<IFactory<IIntuneReportRepository>, IntuneReportFactory>()
                .AddSingleton(sp => sp.GetRequiredService<IFactory<IIntuneReportRepository>>().CreateInstance())
                .AddSingleton<IntuneReportBackgroundService>()
                .AddTransient<IIntuneRepository, IntuneRepository>()
                .AddSingleton<IFactory<IIntuneRepository>, IntuneRepositoryFactory>()
                .AddSingleton<JobManager>()
                .AddSingleton<IJobManager>(sp => sp.GetRequiredService<JobManager>())
                .AddSingleton<JobManagerBackgroundService>()
                .AddTransient<IntuneController>()
                .AddTransient<JobsController>()
                .BuildServiceProvider();
            var packages = new PackageService(null, new SupportedProductsService(new HttpClient(), settingsService, null, loggers), null, null, registry, null, events, settingsService, loggers, null);
            var hosted = new Microsoft.Extensions.Hosting.IHostedService[] { packages, services.GetRequiredService<IntuneReportBackgroundService>(), services.GetRequiredService<JobManagerBackgroundService>(), new ConfigApiBackgroundService(services, loggers) };
            try
            {
                foreach (var service in hosted)
                {
                    await service.StartAsync(CancellationToken.None);
                }

                using var http = new HttpClient { BaseAddress = new Uri($"http://127.0.0.1:{apiPort}/") };
                var client = new IntuneClient(http, new JobsClient(http, registry, loggers), registry, loggers);
                // The scan asks for a fresh report, as the settings programs' Scan does.
                var apps = await client.GetDetectedApps(tenant.Id, false, ProductType.IntuneApp);
                Assert.Equal(new[] { ("Baz Viewer", "Contoso", 1), ("Foo Reader", "Contoso", 2) },
                    apps.Select(a => (a.ApplicationName, a.VendorName, a.Count)).OrderBy(a => a.ApplicationName));
                var devices = await client.GetCachedDeviceInstancesAsync(tenant.Id, "Foo Reader", ProductType.IntuneApp);
                Assert.Equal(new[] { "DEV1 Foo Reader 1.0", "DEV2 Foo Reader 2.0" }, devices.Select(d => $"{d.DeviceName} {d.ApplicationName}").OrderBy(d => d));

                // Scan Intune updates (the VB settings' FrmSettings.ScanIntune on the updates tree) reads the update
                // products' devices with their product type and hands them to the view; the view's own read, with none,
                // looks in the apps' inventory and finds none.
                var updates = await client.GetDetectedApps(tenant.Id, true, ProductType.IntuneUpdate);
                Assert.Equal(new[] { ("Bar Tool", 2) }, updates.Select(a => (a.ApplicationName, a.Count)));
                var updateDevices = await client.GetCachedDeviceInstancesAsync(tenant.Id, "Bar Tool", ProductType.IntuneUpdate);
                Assert.Equal(new[] { "DEV1 3.1", "DEV3 3.2" }, updateDevices.Select(d => $"{d.DeviceName} {d.ApplicationVersion}").OrderBy(d => d));
                Assert.Empty(await client.GetCachedDeviceInstancesAsync(tenant.Id, "Bar Tool"));
                // A tenant id that the settings don't hold can't be connected, so its scan fails instead of answering.
                await Assert.ThrowsAsync<InvalidOperationException>(() => client.GetDetectedApps(Guid.NewGuid(), false, ProductType.IntuneApp));
            }
            finally
            {
                foreach (var service in hosted.Reverse())
                {
                    await service.StopAsync(CancellationToken.None);
                }
                ConfigApiLoopbackTests.RestoreServiceValue("ConfigApiPort", previousPort);
                ConfigApiLoopbackTests.RestoreServiceValue(nameof(AllowLocalIntuneEndpoints), previousLocal);
                listener.Stop();
                await serving;
            }
        }

        /// <summary>
        /// Signs the tenant's application in, as Entra ID would, into MSAL's in-process shared token
        /// cache, where the service's own sign-in for the same application and authority finds it.
        /// </summary>
        private static async Task SignInAsync(TenantAuth tenant)
        {
            var app = ConfidentialClientApplicationBuilder.Create(tenant.ApplicationId)
                .WithClientSecret(tenant.ApplicationSecret)
                .WithAuthority(tenant.Authority)
                .WithLegacyCacheCompatibility(false)
                .WithCacheOptions(CacheOptions.EnableSharedCacheOptions)
                .WithHttpClientFactory(new EntraId())
                .Build();
            await app.AcquireTokenForClient(new[] { tenant.AuthenticationUrl + "/.default" }).ExecuteAsync();
        }

        /// <summary>Answers the token request; the authority's instance discovery finds nothing, so MSAL takes the authority as given.</summary>
        private sealed class EntraId : HttpMessageHandler, IMsalHttpClientFactory
        {
            public HttpClient GetHttpClient() => new HttpClient(this, false);

            protected override Task<HttpResponseMessage> SendAsync(HttpRequestMessage request, CancellationToken cancellationToken)
            {
                bool token = request.RequestUri.AbsolutePath.EndsWith("/oauth2/v2.0/token");
                return Task.FromResult(new HttpResponseMessage(token ? HttpStatusCode.OK : HttpStatusCode.NotFound)
                {
                    Content = new StringContent(token ? "{\"token_type\":\"Bearer\",\"expires_in\":3600,\"access_token\":\"inventory-token\"}" : "{}", Encoding.UTF8, "application/json")
                });
            }
        }
    }
}
