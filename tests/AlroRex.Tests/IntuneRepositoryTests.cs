using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Net;
using System.Net.Http;
using System.Net.Sockets;
using System.Security.Cryptography.X509Certificates;
using System.Text;
using System.Threading.Tasks;
using AlroRex.Events;
using AlroRex.Factories;
using AlroRex.Factories.Interfaces;
using AlroRex.Intune;
using AlroRex.Intune.Interfaces;
using AlroRex.Net;
using AlroRex.Repositories;
using AlroRex.Services;
using AlroRex.Settings;
using Microsoft.Extensions.DependencyInjection;
using Newtonsoft.Json.Linq;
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

        /// <summary>
        /// A listener on a free port that answers as Graph does, with the JSON the function gives for each request
        /// (its method, path and query, body); then an Intune repository on the tenant whose Graph it is.
        /// </summary>
        private async Task<(IntuneRepository Repository, string Graph, HttpListener Listener, Task Serving)> ServeGraphAsync(Func<string, string, string, string> respond)
        {
            var probe = new TcpListener(IPAddress.Loopback, 0);
            probe.Start();
            int port = ((IPEndPoint)probe.LocalEndpoint).Port;
            probe.Stop();
            string graph = $"http://127.0.0.1:{port}/beta";
            var listener = new HttpListener();
            listener.Prefixes.Add($"http://127.0.0.1:{port}/");
            listener.Start();
            var serving = Task.Run(async () =>
            {
                while (listener.IsListening)
                {
                    HttpListenerContext context;
                    try { context = await listener.GetContextAsync(); } catch (Exception) { return; }
                    using var reader = new StreamReader(context.Request.InputStream);
                    byte[] bytes = Encoding.UTF8.GetBytes(respond(context.Request.HttpMethod, context.Request.Url.PathAndQuery, reader.ReadToEnd()));
                    context.Response.ContentType = "application/json";
                    context.Response.OutputStream.Write(bytes, 0, bytes.Length);
                    context.Response.Close();
                }
            });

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
            return (repository, graph, listener, serving);
        }

        [Fact]
        public async Task Repository_follows_next_links_for_the_app_list_and_keeps_only_answered_apps_of_a_batch()
        {
            var requested = new List<string>();
            string graph = null;
            var (repository, url, listener, serving) = await ServeGraphAsync((method, query, body) =>
            {
                requested.Add(Uri.UnescapeDataString(query));
                return query.EndsWith("/$batch")
                    ? "{\"responses\":[{\"id\":\"1\",\"status\":200,\"body\":{\"id\":\"a1\",\"displayName\":\"Tool\"}},{\"id\":\"2\",\"status\":404,\"body\":{\"error\":{\"code\":\"ResourceNotFound\"}}}]}"
                    : query.Contains("page=2")
                        ? "{\"value\":[{\"id\":\"a3\",\"displayName\":\"Three\"}]}"
                        : "{\"value\":[{\"id\":\"a1\",\"displayName\":\"One\"},{\"id\":\"a2\",\"displayName\":\"Two\"}],\"@odata.nextLink\":\"" + graph + "/deviceAppManagement/mobileApps?page=2\"}";
            });
            graph = url;
            try
            {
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

        /// <summary>
        /// Removing apps from an enrollment status page (the route DELETE applications/{appId}/esp/{espId}) patches the
        /// page with the apps left: one of two leaves the other, the last leaves an empty list, and the page lists none.
        /// </summary>
        [Fact]
        public async Task Removing_an_esps_apps_patches_the_ids_left_and_the_last_one_leaves_none()
        {
            var selected = new JArray("a1", "a2");
            var patched = new List<JToken>();
            var (repository, _, listener, serving) = await ServeGraphAsync((method, query, body) =>
            {
                if (method == "PATCH")
                {
                    patched.Add(selected = (JArray)JObject.Parse(body)["selectedMobileAppIds"]);
                    return "{}";
                }
                return new JObject(new JProperty("value", new JArray(new JObject(new JProperty("@odata.type", "#microsoft.graph.windows10EnrollmentCompletionPageConfiguration"),
                    new JProperty("id", "esp1"), new JProperty("showInstallationProgress", true), new JProperty("selectedMobileAppIds", selected))))).ToString();
            });
            try
            {
                await repository.RemoveAppFromEsp("a2", "esp1");
                await repository.RemoveAppFromEsp("a1", "esp1");

                Assert.Equal(new[] { "[\"a1\"]", "[]" }, patched.Select(ids => ids.ToString(Newtonsoft.Json.Formatting.None)));
                Assert.Empty((await repository.GetEspProfiles(true)).Single().selectedMobileAppIds);
            }
            finally
            {
                listener.Stop();
                await serving;
            }
        }

        /// <summary>
        /// Setting an app's content when the file commit ends in commitFileFailed repeats the sequence on a new content
        /// version, and the app is pointed at the version whose file committed.
        /// </summary>
        [Fact]
        public async Task A_failed_file_commit_is_retried_on_a_new_content_version()
        {
            string file = Path.Combine(_dir, "app.intunewin");
            File.WriteAllBytes(file, new byte[] { 1, 2, 3 });
            int versions = 0, commits = 0;
            string graph = null, committed = null;
            var (repository, url, listener, serving) = await ServeGraphAsync((method, query, body) =>
            {
                if (query.EndsWith("/contentVersions")) return "{\"id\":\"" + ++versions + "\"}";
                if (query.EndsWith("/Files")) return "{\"id\":\"f" + versions + "\"}";
                if (query.EndsWith("/commit")) commits++;
                if (method == "PATCH") committed = (string)JObject.Parse(body)["committedContentVersion"];
                if (method != "GET") return "{}";
                return commits < versions
                    ? "{\"uploadState\":\"azureStorageUriRequestSuccess\",\"azureStorageUri\":\"" + graph + "/blob?sig=1\",\"azureStorageUriExpirationDateTime\":\"2100-01-01T00:00:00Z\"}"
                    : "{\"uploadState\":\"" + (commits == 1 ? "commitFileFailed" : "commitFileSuccess") + "\"}";
            });
            graph = url;
            try
            {
                await repository.SetApplicationContentAsync(file, new IntuneWinInfo { FileName = "app.intunewin" }, new Win32LoBApp { id = "a1", displayName = "App" });

                Assert.Equal(2, versions);
                Assert.Equal("2", committed);
            }
            finally
            {
                listener.Stop();
                await serving;
            }
        }

        /// <summary>A property value with quotes, a backslash and a line break reaches Graph as that same value.</summary>
        [Fact]
        public async Task Updating_a_property_sends_its_value_as_a_json_string()
        {
            string patched = null;
            var (repository, _, listener, serving) = await ServeGraphAsync((method, query, body) =>
            {
                patched = body;
                return "{}";
            });
            try
            {
                const string publisher = "The \"Tools\" Team\\EU\r\nLtd";
                await repository.UpdateApplicationPropertiesAsync(new Win32LoBApp { id = "a1" }, new Dictionary<string, string> { { "publisher", publisher } });

                Assert.Equal(publisher, (string)JObject.Parse(patched)["publisher"]);
            }
            finally
            {
                listener.Stop();
                await serving;
            }
        }

        /// <summary>An app's role scope tags are the tenant's tags whose ids the app lists.</summary>
        [Fact]
        public async Task An_apps_role_scope_tags_are_the_tenants_tags_it_lists()
        {
            var (repository, url, listener, serving) = await ServeGraphAsync((method, query, body) =>
                query.EndsWith("/roleScopeTags/")
                    ? "{\"value\":[{\"id\":\"0\",\"displayName\":\"Default\"},{\"id\":\"3\",\"displayName\":\"Berlin\"},{\"id\":\"5\",\"displayName\":\"Paris\"}]}"
                    : query.EndsWith("/mobileApps/a1")
                        ? "{\"id\":\"a1\",\"roleScopeTagIds\":[\"5\",\"0\"]}"
                        : "{\"error\":{\"code\":\"BadRequest\"}}");
            try
            {
                var server = IntuneServerBuilder.Create(new TenantAuth { GraphBaseUrl = url })
                    .WithIntuneProxy(await repository.GetIntuneProxyAsync()).BuildWithoutContentUploadCapability(connect: false);

                var tags = await server.GetRoleScopeTagsAsync("a1", refreshRoleScopeTags: true);

                Assert.Equal(new[] { "Default", "Paris" }, tags.Items.Select(tag => tag.displayName));
            }
            finally
            {
                listener.Stop();
                await serving;
            }
        }

        /// <summary>Answers each batch of device requests at once: every device of the batch with the same detected apps.</summary>
        private sealed class DetectedAppsAnswers : IIntuneProxy
        {
            private readonly string _answer;

            public DetectedAppsAnswers(int appsPerDevice)
            {
                var apps = new JArray(Enumerable.Range(0, appsPerDevice).Select(i => new JObject(new JProperty("id", "app" + i), new JProperty("displayName", "App " + i))));
                _answer = new JObject(new JProperty("responses", new JArray(Enumerable.Range(1, 20).Select(id => new JObject(new JProperty("id", id), new JProperty("status", 200),
                    new JProperty("body", new JObject(new JProperty("deviceName", "PC" + id), new JProperty("detectedApps", apps)))))))).ToString();
            }

            public Task<string> PostBatchToAzureAsync(StringContent batch) => Task.FromResult(_answer);

            public string ApplicationId { get; set; }
            public string ApplicationSecret { get; set; }
            public string ApplicationCertificateThumbprint { get; set; }
            public string ApplicationCertificateStoreName { get; set; }
            public X509Certificate2 ApplicationCertificate { get; set; }
            public string AuthenticationUrl => null;
            public DateTime AuthHeaderExpirationDate { get; set; }
            public string Authority => null;
            public string JsonWebToken => null;
            public IWebProxy WebProxy => null;
            public string IntuneTenantId => null;
            public Task DeleteFromIntuneAsync(string url) => throw new NotSupportedException();
            public Task<IEnumerable<string>> GetGrantedPermissionsAsync() => throw new NotSupportedException();
            public Task<string> GetFromIntuneAsync(string url, IntuneProxy.ConsistencyLevel level = IntuneProxy.ConsistencyLevel.Default, bool lightweightRetry = false) => throw new NotSupportedException();
            public string PostBatchToAzure(string batch) => throw new NotSupportedException();
            public Task<HttpResponseMessage> PatchToIntuneAsync(string url, string body) => throw new NotSupportedException();
            public HttpResponseMessage PatchToIntune(string url, string body) => throw new NotSupportedException();
            public Task<HttpResponseMessage> PostToIntuneAsync(string url, string body) => throw new NotSupportedException();
            public string PostToIntune(string url, string body) => throw new NotSupportedException();
            public void DownloadFromAzure(string url, string path) => throw new NotSupportedException();
            public Task DownloadFile(string url, string path, System.Threading.CancellationToken ct) => throw new NotSupportedException();
            public HttpResponseMessage PutToAzure(string url, string body) => throw new NotSupportedException();
            public Task<HttpResponseMessage> PutToAzureAsync(string url, string body) => throw new NotSupportedException();
        }

        /// <summary>The detected apps of many devices, asked in batches that Graph answers side by side, are all kept.</summary>
        [Fact]
        public async Task Detected_apps_of_devices_asked_in_parallel_batches_are_all_kept()
        {
            var server = IntuneServerBuilder.Create(new TenantAuth { GraphBaseUrl = "http://127.0.0.1/beta" })
                .WithIntuneProxy(new DetectedAppsAnswers(appsPerDevice: 25)).BuildWithoutContentUploadCapability(connect: false);
            var devices = Enumerable.Range(0, 20 * 400).Select(i => "device" + i).ToList();

            var apps = await server.GetManagedDeviceDetectedAppsAsync(devices);

            Assert.Equal(devices.Count * 25, apps.Count);
            Assert.DoesNotContain(null, apps);
        }
    }
}
