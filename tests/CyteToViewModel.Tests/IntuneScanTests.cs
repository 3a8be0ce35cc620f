using System;
using System.Collections.Generic;
using System.Linq;
using System.Net;
using System.Net.Http;
using System.Net.Sockets;
using System.Text;
using System.Threading;
using System.Threading.Tasks;
using AlroRex.Intune;
using AlroRex.Settings;
using CyteTo.DataAccess;
using CyteTo.Wrapper;
using Microsoft.Identity.Client;
using Newtonsoft.Json;
using TordeNia;
using TordeNia.Intune;
using Xunit;

namespace CyteToViewModel.Tests
{
    /// <summary>
    /// The Intune scan dialog's Connect and Query, as its view model runs them: a proxy for the registration's
    /// authority, and the scan helper over the dialog's settings, against a loopback Graph.
    /// </summary>
    public class IntuneScanTests
    {
        private static int FreePort()
        {
            var probe = new TcpListener(IPAddress.Loopback, 0);
            probe.Start();
            int port = ((IPEndPoint)probe.LocalEndpoint).Port;
            probe.Stop();
            return port;
        }

        /// <summary>Answers every request with Graph's detected apps, in two pages.</summary>
        private static async Task ServeDetectedAppsAsync(HttpListener listener, string graph, object[] firstPage, object[] secondPage)
        {
            while (listener.IsListening)
            {
                HttpListenerContext context;
                try { context = await listener.GetContextAsync(); } catch (Exception) { return; }
                bool second = context.Request.Url.AbsolutePath.EndsWith("/page2");
                var page = second
                    ? (object)new Dictionary<string, object> { ["value"] = secondPage }
                    : new Dictionary<string, object> { ["value"] = firstPage, ["@odata.nextLink"] = graph + "/beta/deviceManagement/detectedApps/page2" };
                byte[] body = Encoding.UTF8.GetBytes(JsonConvert.SerializeObject(page));
                context.Response.ContentType = "application/json";
                context.Response.OutputStream.Write(body, 0, body.Length);
                context.Response.Close();
            }
        }

        private static IntuneScanSettingWrapper Settings(string applicationId, string graph) =>
            new IntuneScanSettingWrapper(new CoreSettings
            {
                IntuneApplicationId = applicationId,
                IntuneApplicationSecret = "secret",
                IntuneAuthority = "https://127.0.0.1:1/contoso.test",
                IntuneAuthenticationUrl = graph,
                IntuneBaseUrl = graph + "/beta"
            });

        /// <summary>Connect, as the view model's Connect command builds the proxy and the helper.</summary>
        private static async Task<IntuneScanHelper> ConnectAsync(IntuneScanSettingWrapper settings)
        {
            var intuneProxy = new IntuneProxy(new TenantAuth { Authority = settings.IntuneAuthority, AuthenticationUrl = settings.IntuneAuthenticationUrl }, null);
            var helper = new IntuneScanHelper(settings, intuneProxy);
            await helper.Connect();
            return helper;
        }

        [Fact]
        public async Task Query_counts_the_devices_on_which_Intune_detected_each_products_Windows_versions()
        {
            string graph = $"http://127.0.0.1:{FreePort()}";
            var listener = new HttpListener();
            listener.Prefixes.Add(graph + "/");
            listener.Start();
            var serving = ServeDetectedAppsAsync(listener, graph,
                new object[]
                {
                    new { id = "1", displayName = "Foo Reader 1.0", version = "1.0", deviceCount = 3, platform = "windows" },
                    new { id = "2", displayName = "Foo Reader 2.0", version = "2.0", deviceCount = 2, platform = "Windows" },
                    new { id = "3", displayName = "Foo Reader", version = "2.0", deviceCount = 7, platform = "macOS" }
                },
                new object[] { new { id = "4", displayName = "Foo Reader Beta", version = "3.0", deviceCount = 4, platform = "Windows" } });
            try
            {
                var settings = Settings("scan-app", graph);
                await SignInAsync(settings, "DeviceManagementManagedDevices.ReadWrite.All");
                var helper = await ConnectAsync(settings);
                Assert.True(helper.Connected);
                Assert.True(helper.Authorized);

                var products = new List<ManagedApp>
                {
                    new ManagedApp { ApplicationName = "Foo Reader", SqlIncludeFilter = "Foo Reader%", SqlExcludeFilter = "%Beta%", SqlVersionInclude = "%" },
                    new ManagedApp { ApplicationName = "Bar Tool", SqlIncludeFilter = "Bar Tool%", SqlVersionInclude = "%" }
                };
                // A second Query replaces the counts rather than adding to them.
                await helper.ScanIntune(products);
                var scanned = (await helper.ScanIntune(products)).ToList();

                Assert.Equal(new[] { ("Foo Reader", 5, 2), ("Bar Tool", 0, 0) }, scanned.Select(a => (a.ApplicationName, a.Count, a.DetectedApps.Count)));
            }
            finally
            {
                listener.Stop();
                await serving;
            }
        }

        [Fact]
        public async Task Connect_without_the_device_read_permission_connects_but_is_not_authorized()
        {
            var settings = Settings("unauthorized-scan-app", "http://127.0.0.1:1");
            await SignInAsync(settings, "DeviceManagementApps.ReadWrite.All");

            var helper = await ConnectAsync(settings);

            Assert.True(helper.Connected);
            Assert.False(helper.Authorized);
        }

        /// <summary>
        /// Signs the dialog's application in, as Entra ID would, into MSAL's in-process shared token cache, where the
        /// proxy's own sign-in for the same application and authority finds it. The token grants the given role.
        /// </summary>
        private static async Task SignInAsync(IntuneScanSettingWrapper settings, string role)
        {
            var app = ConfidentialClientApplicationBuilder.Create(settings.IntuneApplicationId)
                .WithClientSecret(settings.IntuneApplicationSecret)
                .WithAuthority(settings.IntuneAuthority)
                .WithLegacyCacheCompatibility(false)
                .WithCacheOptions(CacheOptions.EnableSharedCacheOptions)
                .WithHttpClientFactory(new EntraId(role))
                .Build();
            await app.AcquireTokenForClient(new[] { settings.IntuneAuthenticationUrl + "/.default" }).ExecuteAsync();
        }

        /// <summary>Answers the token request with an unsigned token holding the role; the authority's instance discovery finds nothing, so MSAL takes the authority as given.</summary>
        private sealed class EntraId : HttpMessageHandler, IMsalHttpClientFactory
        {
            private readonly string _token;

            public EntraId(string role)
            {
                string Part(object value) => Convert.ToBase64String(Encoding.UTF8.GetBytes(JsonConvert.SerializeObject(value))).TrimEnd('=').Replace('+', '-').Replace('/', '_');
                _token = Part(new { alg = "none", typ = "JWT" }) + "." + Part(new { roles = new[] { role }, tid = "contoso", exp = DateTimeOffset.UtcNow.AddHours(1).ToUnixTimeSeconds() }) + ".";
            }

            public HttpClient GetHttpClient() => new HttpClient(this, false);

            protected override Task<HttpResponseMessage> SendAsync(HttpRequestMessage request, CancellationToken cancellationToken)
            {
                bool token = request.RequestUri.AbsolutePath.EndsWith("/oauth2/v2.0/token");
                return Task.FromResult(new HttpResponseMessage(token ? HttpStatusCode.OK : HttpStatusCode.NotFound)
                {
                    Content = new StringContent(token ? "{\"token_type\":\"Bearer\",\"expires_in\":3600,\"access_token\":\"" + _token + "\"}" : "{}", Encoding.UTF8, "application/json")
                });
            }
        }
    }
}
