using System;
using System.Collections.Generic;
using System.Collections.Immutable;
using System.IO;
using System.Linq;
using System.Net;
using System.Net.Http;
using System.Net.Sockets;
using System.Security.Principal;
using System.Text;
using System.Threading;
using System.Threading.Tasks;
using System.Web.Http;
using System.Web.Http.Controllers;
using AlroRex.ConfigApi;
using AlroRex.ConfigApi.Client;
using AlroRex.ConfigApi.Controllers;
using AlroRex.ConfigApi.DTOs;
using AlroRex.ConfigApi.Server;
using AlroRex.Events;
using AlroRex.Exceptions;
using AlroRex.Factories;
using AlroRex.Repositories;
using AlroRex.Services;
using AlroRex.Services.Interfaces;
using Microsoft.Extensions.DependencyInjection;
using Microsoft.UpdateServices.Administration;
using TallaLin.Implementations;
using TallaLin.Interfaces;
using TordeNia;
using TordeNia.Dtos;
using velveren.Logger;
using Xunit;
using Enums = PelbeFen.Enums;

namespace AlroRex.Tests
{
    // Its services take the machine-wide Config API port and the program's UI session id, as the loopback tests do.
    [Collection(nameof(ConfigApiLoopbackTests))]
    public class ConfigApiTests
    {
        private sealed class TestLoggerFactory : ILoggerFactory
        {
            public VelverenLogger CreateInstance(string param) =>
                new VelverenLogger(param, () => new VelverenLoggerConfiguration());
        }

        private sealed class StubHandler : HttpMessageHandler
        {
            private readonly HttpStatusCode _status;
            private readonly string _body;

            public StubHandler(HttpStatusCode status, string body)
            {
                _status = status;
                _body = body;
            }

            protected override Task<HttpResponseMessage> SendAsync(HttpRequestMessage request, CancellationToken cancellationToken) =>
                Task.FromResult(new HttpResponseMessage(_status) { Content = new StringContent(_body, Encoding.UTF8, "application/json"), RequestMessage = request });
        }

        private static readonly ILoggerFactory Loggers = new TestLoggerFactory();
        private static readonly IRegistry TestRegistry = new Registry(@"SOFTWARE\AlroRex.Tests");

        private static ServiceActionController NewServiceActionController(IEventAggregator events) =>
            new ServiceActionController(TestRegistry, null, null, null, events, Loggers, new CancellationTokenSource(), null);

        private static int FreePort()
        {
            var listener = new TcpListener(IPAddress.Loopback, 0);
            listener.Start();
            var port = ((IPEndPoint)listener.LocalEndpoint).Port;
            listener.Stop();
            return port;
        }

        [Fact]
        public async Task ServiceStart_ServesHeartbeatAndGuardsWrites()
        {
            var events = new EventAggregator();
            var services = new ServiceCollection()
                .AddSingleton(Loggers)
                .AddSingleton(TestRegistry)
                .AddSingleton<IEventAggregator>(events)
                .AddSingleton(new CancellationTokenSource())
                .AddTransient<HeartbeatController>()
                .AddTransient(sp => NewServiceActionController(events))
                .BuildServiceProvider();

            var serviceRegistry = new VelverenServiceRegistry();
            var previousPort = serviceRegistry.GetRegistryValue("ConfigApiPort");
            var port = FreePort();
            serviceRegistry.SetRegistryValue("ConfigApiPort", port.ToString());
            var server = new ConfigApiBackgroundService(services, Loggers);
            try
            {
                await server.StartAsync(CancellationToken.None);
                Assert.Equal($"http://localhost:{port}", server.Url);

                using var http = new HttpClient { BaseAddress = new Uri($"http://localhost:{port}/") };
                var heartbeat = await new HeartbeatClient(http, TestRegistry, Loggers).CheckHeartbeatAsync(10);
                Assert.Equal(Dns.GetHostName(), heartbeat?.ServerName);

                // A write without the client header never reaches the action.
                var commands = 0;
                using var subscription = events.Subscribe<RunNowCommand>(_ => commands++);
                using var denied = await http.PostAsync("api/service/run", new StringContent(string.Empty));
                Assert.Equal(HttpStatusCode.Forbidden, denied.StatusCode);
                Assert.Equal(0, commands);
            }
            finally
            {
                await server.StopAsync(CancellationToken.None);
                ConfigApiLoopbackTests.RestoreServiceValue("ConfigApiPort", previousPort);
            }
        }

        /// <summary>Runs <paramref name="test"/> with the settings program's HttpClient on a Config API serving these services on a free port.</summary>
        private static async Task WithConfigApi(IServiceProvider services, Func<HttpClient, Task> test)
        {
            var serviceRegistry = new VelverenServiceRegistry();
            var previousPort = serviceRegistry.GetRegistryValue("ConfigApiPort");
            serviceRegistry.SetRegistryValue("ConfigApiPort", FreePort().ToString());
            var server = new ConfigApiBackgroundService(services, Loggers);
            try
            {
                await server.StartAsync(CancellationToken.None);
                using var http = new HttpClient(new UiSessionHeaderHandler { InnerHandler = new HttpClientHandler() }) { BaseAddress = new Uri(server.Url + "/") };
                await test(http);
            }
            finally
            {
                await server.StopAsync(CancellationToken.None);
                ConfigApiLoopbackTests.RestoreServiceValue("ConfigApiPort", previousPort);
            }
        }

        [Fact]
        public async Task UiSession_TheProgramsWritesNameItsSession_OnlyTheHoldersGoThrough()
        {
            var events = new EventAggregator();
            // No licence repository: the lookup fails and one window edits at a time.
            var sessions = new UiSessionService(Loggers, new UiSessionHubClient(Loggers), new FeatureManagerService(null), TestRegistry);
            var services = new ServiceCollection()
                .AddSingleton(Loggers)
                .AddSingleton(TestRegistry)
                .AddSingleton<IEventAggregator>(events)
                .AddSingleton(new CancellationTokenSource())
                .AddSingleton<IUiSessionService>(sessions)
                .AddTransient<UiSessionController>()
                .AddTransient(sp => NewServiceActionController(events))
                .BuildServiceProvider();

            try
            {
                await WithConfigApi(services, async http =>
                {
                    var window = new UiSessionClient(http, TestRegistry, Loggers);
                    var actions = new ServiceActionClient(http, TestRegistry, Loggers);
                    var runs = 0;
                    using var subscription = events.Subscribe<RunNowCommand>(_ => runs++);

                    // Another user's window holds the edit session: this window stays read-only and its write is refused.
                    sessions.TryAcquire(new UiSessionInfo { SessionId = "holder", UserName = "other", MachineName = "elsewhere" });
                    Assert.False((await window.AcquireAsync(new UiSessionInfo { SessionId = "window", MachineName = Environment.MachineName })).IsLockHolder);
                    Assert.Equal(403, (await Assert.ThrowsAsync<ConfigApiException>(() => actions.RunAsync(false))).StatusCode);
                    Assert.Equal(0, runs);

                    // Once the holder leaves, this window holds the session and its write goes through.
                    sessions.Release("holder");
                    Assert.True((await window.AcquireAsync(new UiSessionInfo { SessionId = "window", MachineName = Environment.MachineName })).IsLockHolder);
                    await actions.RunAsync(false);
                    Assert.Equal(1, runs);
                });
            }
            finally
            {
                UiSessionContext.CurrentSessionId = null;
                sessions.Dispose();
            }
        }

        /// <summary>A published package with one command-line item (arguments, a return code, an IsInstalled rule).</summary>
        private static SoftwareDistributionPackage ToolPackage()
        {
            var published = new SoftwareDistributionPackage { PackageId = Guid.NewGuid(), Title = "Tool 1.0", Description = "old", VendorName = "RallaTix" };
            var item = new CommandLineItem { Id = Guid.NewGuid(), CommandLineExecutableName = "setup.exe", Arguments = "/S", IsInstalledApplicabilityRule = "<bar:FileExists Path=\"tool.exe\" />" };
            item.ReturnCodes.Add(new ReturnCode { ReturnCodeValue = 3010, InstallationResult = InstallationResult.Succeeded, IsRebootRequired = true });
            published.InstallableItems.Add(item);
            return published;
        }

        private static void AssertKeepsTheItem(CommandLineItem item, SoftwareDistributionPackage sdp)
        {
            var kept = Assert.IsType<CommandLineItem>(Assert.Single(sdp.InstallableItems));
            Assert.Equal(("setup.exe", "/S", item.Id, item.IsInstalledApplicabilityRule), (kept.CommandLineExecutableName, kept.Arguments, kept.Id, kept.IsInstalledApplicabilityRule));
            var code = Assert.Single(kept.ReturnCodes);
            Assert.Equal((3010, true), (code.ReturnCodeValue, code.IsRebootRequired));
        }

        /// <summary>Publishes the package on a WSUS stand-in of its own and runs the test against a Config API over it.</summary>
        private static async Task WithWsusStandIn(SoftwareDistributionPackage published, Func<SdkWsusRepository, HttpClient, Task> test)
        {
            string previousFolder = Environment.GetEnvironmentVariable(AdminProxy.FolderSetting);
            string folder = Path.Combine(Path.GetTempPath(), "AlroRexWsus_" + Guid.NewGuid().ToString("N"));
            Environment.SetEnvironmentVariable(AdminProxy.FolderSetting, folder);
            var events = new EventAggregator();
            var wsus = new SdkWsusRepository(null, events, null);
            var services = new ServiceCollection()
                .AddSingleton(Loggers)
                .AddSingleton(TestRegistry)
                .AddSingleton<IEventAggregator>(events)
                .AddSingleton(new CancellationTokenSource())
                .AddSingleton<IWsusService>(new WsusService(wsus, events))
                .AddTransient<WsusController>()
                .BuildServiceProvider();
            try
            {
                Directory.CreateDirectory(Path.Combine(folder, "Updates"));
                published.Save(Path.Combine(folder, "Updates", published.PackageId.ToString("D") + ".xml"));
                await WithConfigApi(services, http => test(wsus, http));
            }
            finally
            {
                Environment.SetEnvironmentVariable(AdminProxy.FolderSetting, previousFolder);
                Directory.Delete(folder, true);
            }
        }

        [Fact]
        public async Task WsusMetadataUpdate_ThroughTheClient_KeepsTheInstallableItems_EmptyBodyRefused()
        {
            var published = ToolPackage();
            await WithWsusStandIn(published, async (wsus, http) =>
            {
                var source = await wsus.GetSdpFromUpdate(published.PackageId, 1);
                var target = await wsus.GetSdpFromUpdate(published.PackageId, 1);
                target.Description = "new";

                var answer = await new WsusClient(http, TestRegistry, Loggers).UpdateMetaData(source, target);

                // The answer and the published revision 2 keep the command-line item, its values and rules.
                foreach (var sdp in new[] { answer, await wsus.GetSdpFromUpdate(published.PackageId, 2) })
                {
                    Assert.Equal("new", sdp.Description);
                    AssertKeepsTheItem((CommandLineItem)published.InstallableItems[0], sdp);
                }

                using var empty = await http.PostAsync("api/wsus/updates/metadata", new StringContent(string.Empty, Encoding.UTF8, "application/json"));
                Assert.Equal(HttpStatusCode.BadRequest, empty.StatusCode);
            });
        }

        [Fact]
        public async Task CveImport_ThroughTheSettingsProgramsWsusService_FindsThePublishedFix_PackageKeepsItsItem()
        {
            var published = ToolPackage();
            published.CommonVulnerabilitiesIds.Add("CVE-2024-1111");
            published.PackageUpdateClassification = PackageUpdateClassification.Security;
            string csv = Path.GetTempFileName();
            File.WriteAllText(csv, "id,score\ncve-2024-1111,9.8\nCVE-2024-2222,5.0\n");
            try
            {
                await WithWsusStandIn(published, async (_, http) =>
                {
                    // The settings programs reach WSUS through the Config API, as SelviNo registers them.
                    var client = new WsusClient(http, TestRegistry, Loggers);
                    var wsus = new WsusService(new ApiWsusRepository(client), new EventAggregator());

                    var update = Assert.Single(await wsus.GetAllLocallyPublishedUpdates("RallaTix"));
                    Assert.Equal((Enums.WsusUpdateState.Ready, Enums.WsusPackageUpdateClassification.SecurityUpdates), (update.State, update.Classification));
                    var patches = await new CvePatchService(wsus, Loggers).GetPatches(csv, ImmutableList<PackageDto>.Empty, new List<Vendor>());
                    Assert.Equal(new[] { ("CVE-2024-1111", Enums.CvePatchStatus.Published, published.PackageId), ("CVE-2024-2222", Enums.CvePatchStatus.Unavailable, Guid.Empty) },
                        patches.Select(p => (p.CveID, p.Status, p.PackageId)));
                    AssertKeepsTheItem((CommandLineItem)published.InstallableItems[0], await client.GetSdpFromUpdate(published.PackageId, 1));

                    await wsus.DeclineUpdates(update);
                    Assert.Equal(Enums.WsusUpdateState.NotNeeded, Assert.Single(await wsus.GetAllLocallyPublishedUpdates("RallaTix")).State);
                });
            }
            finally
            {
                File.Delete(csv);
            }
        }

        [Fact]
        public void SettingsApplied_IsActedOnOnlyByAnotherSession()
        {
            var info = new SettingsAppliedInfo { OriginSessionId = "Saver" };
            Assert.False(SettingsAppliedNotificationPolicy.ShouldNotify(info, "saver"));
            Assert.True(SettingsAppliedNotificationPolicy.ShouldNotify(info, "other"));
            Assert.False(SettingsAppliedNotificationPolicy.ShouldNotify(new SettingsAppliedInfo(), "other"));
            Assert.False(SettingsAppliedNotificationPolicy.ShouldNotify((SettingsAppliedInfo)null, "other"));
        }

        [Fact]
        public async Task ServiceAction_RunPublishesCommand_RegistryValueNeedsName()
        {
            var events = new EventAggregator();
            RunNowCommand received = null;
            using var subscription = events.Subscribe<RunNowCommand>(c => received = c);
            var controller = NewServiceActionController(events);
            var scheduleId = Guid.NewGuid();

            var ran = await controller.RunAsync(false, scheduleId);

            Assert.IsType<System.Web.Http.Results.OkResult>(ran);
            Assert.Equal(scheduleId, received?.ScheduleId);
            Assert.False(received.SelectiveSync);

            var refused = await controller.SetRegistryValueAsync(new RegistryValueRequest { Name = " ", Value = "1" });
            Assert.Equal(HttpStatusCode.BadRequest, (HttpStatusCode)refused.GetType().GetProperty("StatusCode").GetValue(refused));
        }

        [Fact]
        public async Task Clients_FailedAnswersCarryServerMessage()
        {
            var http = new HttpClient(new StubHandler(HttpStatusCode.Conflict, "{\"Message\":\"A run is already queued.\",\"ErrorDetails\":\"x\"}"))
            {
                BaseAddress = new Uri("http://localhost:1/")
            };

            var error = await Assert.ThrowsAsync<ConfigApiException>(() => new ServiceActionClient(http, TestRegistry, Loggers).RunAsync(true));

            Assert.Equal(409, error.StatusCode);
            Assert.Equal("A run is already queued.", error.Message);

            // A refused settings save comes back as a classified result, not as an exception.
            var settingsHttp = new HttpClient(new StubHandler(HttpStatusCode.Conflict, "{\"Message\":\"The settings changed meanwhile.\"}"))
            {
                BaseAddress = new Uri("http://localhost:1/")
            };
            var saved = await new SettingsConfigApiClient(settingsHttp, TestRegistry, Loggers).SaveCoreSettingsAsync(null);
            Assert.False(saved.Success);
            Assert.Equal(AlroRex.Settings.SettingsSaveFailureKind.Conflict, saved.FailureKind);
        }

        [Fact]
        public void Authorization_RolesAndCallers()
        {
            var expanded = VelverenRoleMetadata.ExpandRoles(new[] { VelverenRole.ServiceAction });
            Assert.Contains(VelverenRole.ServiceActionWrite, expanded);
            Assert.Contains(VelverenRole.CoreSettingsRead, expanded);
            Assert.DoesNotContain(VelverenRole.IntuneWrite, expanded);
            Assert.Equal(VelverenRoleMetadata.AllRoles.Count, VelverenRoleMetadata.ExpandRoles(new[] { VelverenRole.VelverenAdministrator }).Count);

            // An authenticated caller that is not a Windows account holds no role.
            var request = new HttpRequestMessage(HttpMethod.Get, "http://localhost/api/service/heartbeat");
            var configuration = new HttpConfiguration();
            var controller = new HttpControllerDescriptor(configuration, "ServiceAction", typeof(ServiceActionController));
            var context = new HttpActionContext(
                new HttpControllerContext { Configuration = configuration, ControllerDescriptor = controller, Request = request, RequestContext = new HttpRequestContext { Principal = new GenericPrincipal(new GenericIdentity("someone"), null) } },
                new ReflectedHttpActionDescriptor(controller, typeof(ServiceActionController).GetMethod(nameof(ServiceActionController.GetHeartbeatAsync))));
            new AuthorizeLocalGroupMemberAttribute(VelverenRole.ServiceActionRead).OnAuthorization(context);
            Assert.Equal(HttpStatusCode.Unauthorized, context.Response?.StatusCode);

            Assert.True(RemoteAccessPolicy.IsLoopback("127.0.0.1"));
            Assert.True(RemoteAccessPolicy.IsLoopback("::1"));
            Assert.False(RemoteAccessPolicy.IsLoopback("10.1.2.3"));
            Assert.False(RemoteAccessPolicy.IsLoopback(null));
        }
    }
}
