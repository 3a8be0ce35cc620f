using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Net;
using System.Net.Sockets;
using System.Text;
using System.Threading.Tasks;
using AlroRex.Events;
using AlroRex.Factories;
using AlroRex.Factories.Interfaces;
using AlroRex.Net;
using AlroRex.Repositories;
using AlroRex.Services;
using AlroRex.Settings;
using Microsoft.Extensions.DependencyInjection;
using TallaLin.Implementations;
using TordeNia.Intune;
using velveren.Logger;
using Xunit;

namespace AlroRex.Tests
{
    /// <summary>
    /// Run alone: the licence repository keeps the licence key in a static field that other
    /// tests set too.
    /// </summary>
    [CollectionDefinition(nameof(IntuneRepositoryTests), DisableParallelization = true)]
    public class IntuneRepositoryCollection
    {
    }

    /// <summary>
    /// The Intune repository against a loopback listener that answers as Graph does.
    /// </summary>
    [Collection(nameof(IntuneRepositoryTests))]
    public class IntuneRepositoryTests : IDisposable
    {
        private const string PrivateKey = "test-private-key", Salt = "test-salt-value", Iv = "0123456789abcdef";
        private readonly string _dir = Path.Combine(Path.GetTempPath(), "AlroRexIntune_" + Guid.NewGuid().ToString("N"));

        public IntuneRepositoryTests() => Directory.CreateDirectory(_dir);

        public void Dispose() => Directory.Delete(_dir, true);

        /// <summary>Without a licence key the licence is read without a download.</summary>
        private sealed class NoDownloads : IFactory<IDownloader>
        {
            public IDownloader CreateInstance() => null;
        }

        [Fact]
        public async Task Repository_follows_next_links_for_the_app_list_and_keeps_only_answered_apps_of_a_batch()
        {
            var probe = new TcpListener(IPAddress.Loopback, 0);
            probe.Start();
            int port = ((IPEndPoint)probe.LocalEndpoint).Port;
            probe.Stop();
            string graph = $"http://127.0.0.1:{port}/beta";
            var listener = new HttpListener();
            listener.Prefixes.Add($"http://127.0.0.1:{port}/");
            listener.Start();
            var requested = new List<string>();
            var serving = Task.Run(async () =>
            {
                while (listener.IsListening)
                {
                    HttpListenerContext context;
                    try { context = await listener.GetContextAsync(); } catch (Exception) { return; }
                    string url = context.Request.Url.PathAndQuery;
                    requested.Add(Uri.UnescapeDataString(url));
                    string json = url.EndsWith("/$batch")
                        ? "{\"responses\":[{\"id\":\"1\",\"status\":200,\"body\":{\"id\":\"a1\",\"displayName\":\"Tool\"}},{\"id\":\"2\",\"status\":404,\"body\":{\"error\":{\"code\":\"ResourceNotFound\"}}}]}"
                        : url.Contains("page=2")
                            ? "{\"value\":[{\"id\":\"a3\",\"displayName\":\"Three\"}]}"
                            : "{\"value\":[{\"id\":\"a1\",\"displayName\":\"One\"},{\"id\":\"a2\",\"displayName\":\"Two\"}],\"@odata.nextLink\":\"" + graph + "/deviceAppManagement/mobileApps?page=2\"}";
                    byte[] bytes = Encoding.UTF8.GetBytes(json);
                    context.Response.ContentType = "application/json";
                    context.Response.OutputStream.Write(bytes, 0, bytes.Length);
                    context.Response.Close();
                }
            });

            try
            {
                var logConfig = new VelverenLoggerConfiguration { LogPath = _dir, MinimumSeverity = Microsoft.Extensions.Logging.LogLevel.Warning };
                var services = new ServiceCollection()
                    .AddSingleton<Func<string, VelverenLogger>>(_ => name => new VelverenLogger(name, () => logConfig))
                    .BuildServiceProvider();
                var loggers = new LoggerFactory(services);
                string path = Path.Combine(_dir, "Settings.xml");
                var settingsRepository = new XmlCoreSettingsRepository(path, PrivateKey, Salt, Iv);
                var tenant = new Tenant { AuthenticationSettings = new TenantAuth { GraphBaseUrl = graph } };
                var settings = new CoreSettings(path, new VelverenCrypto(PrivateKey, Salt, Iv)) { GraphItemsPerPage = 50 };
                settings.IntuneTenants.Add(tenant);
                Assert.True(settingsRepository.SaveCoreSettings(settings).Success);
                var coreSettings = new CoreSettingsService(settingsRepository, new EventAggregator(), loggers, null);
                var licences = new LicenseService(new LicenseRepository(new NoDownloads(), coreSettings, loggers), new EventAggregator());
                var repository = new IntuneRepository(coreSettings, new ProxyFactory(services, coreSettings, loggers), loggers, licences);

                // No sign-in service here: the token request fails, and the repository stays on the tenant.
                await Assert.ThrowsAnyAsync<Exception>(() => repository.Connect(tenant.Id));
                (await repository.GetIntuneProxyAsync()).AuthHeaderExpirationDate = DateTime.UtcNow.AddHours(1);

                var apps = await repository.GetApplicationListAsync("$filter=isOf('microsoft.graph.win32LobApp')");
                Assert.Equal(new[] { "a1", "a2", "a3" }, apps.Select(a => a.id));
                Assert.Equal("/beta/deviceAppManagement/mobileApps/?$top=50&$filter=isOf('microsoft.graph.win32LobApp')", requested[0]);

                var found = await repository.GetApplicationsByIdsAsBatchAsync(new List<string> { "a1", "gone" });
                Assert.Equal("Tool", found.Single().displayName);
            }
            finally
            {
                listener.Stop();
                await serving;
            }
        }
    }
}
