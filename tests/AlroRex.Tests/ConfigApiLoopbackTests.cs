using System;
using System.IO;
using System.Linq;
using System.Net;
using System.Net.Http;
using System.Net.Sockets;
using System.Threading;
using System.Threading.Tasks;
using AlroRex.ConfigApi;
using AlroRex.ConfigApi.Client;
using AlroRex.ConfigApi.Controllers;
using AlroRex.ConfigApi.DTOs;
using AlroRex.ConfigApi.Server;
using AlroRex.Events;
using AlroRex.Extensions;
using AlroRex.Factories;
using AlroRex.Factories.Interfaces;
using AlroRex.Repositories;
using AlroRex.Services;
using AlroRex.Services.Interfaces;
using Microsoft.Extensions.DependencyInjection;
using TallaLin.Implementations;
using TallaLin.Interfaces;
using velveren.Logger;
using Xunit;

namespace AlroRex.Tests
{
    /// <summary>Runs alone: the Config API's port is a machine-wide registry value that other tests set too.</summary>
    [CollectionDefinition(nameof(ConfigApiLoopbackTests), DisableParallelization = true)]
    [Collection(nameof(ConfigApiLoopbackTests))]
    public class ConfigApiLoopbackTests
    {
        private sealed class TestLoggerFactory : ILoggerFactory
        {
            public VelverenLogger CreateInstance(string param) =>
                new VelverenLogger(param, () => new VelverenLoggerConfiguration());
        }

        /// <summary>Puts a machine-wide service registry value back as a test found it (absent when it was empty).</summary>
        internal static void RestoreServiceValue(string name, string previous)
        {
            var serviceRegistry = new VelverenServiceRegistry();
            if (string.IsNullOrEmpty(previous))
            {
                serviceRegistry.DeleteRegistryValue(name);
            }
            else
            {
                serviceRegistry.SetRegistryValue(name, previous);
            }
        }

        /// <summary>Sets the machine-wide Config API port to a free one; answers it, and the value it replaced.</summary>
        private static int UseFreeConfigApiPort(out string previousPort)
        {
            var listener = new TcpListener(IPAddress.Loopback, 0);
            listener.Start();
            var port = ((IPEndPoint)listener.LocalEndpoint).Port;
            listener.Stop();
            var serviceRegistry = new VelverenServiceRegistry();
            previousPort = serviceRegistry.GetRegistryValue("ConfigApiPort");
            serviceRegistry.SetRegistryValue("ConfigApiPort", port.ToString());
            return port;
        }

        private static ServiceProvider NewServices(ILoggerFactory loggers) => new ServiceCollection()
            .AddSingleton(loggers)
            .AddSingleton<IRegistry>(new Registry(@"SOFTWARE\AlroRex.Tests"))
            .AddSingleton<IEventAggregator>(new EventAggregator())
            .AddSingleton(new CancellationTokenSource())
            .AddTransient<HeartbeatController>()
            .BuildServiceProvider();

        [Fact]
        public async Task TheConfigApiAnswersOnBothLoopbackNames()
        {
            ILoggerFactory loggers = new TestLoggerFactory();
            var services = NewServices(loggers);

            var port = UseFreeConfigApiPort(out var previousPort);
            var server = new ConfigApiBackgroundService(services, loggers);
            try
            {
                await server.StartAsync(CancellationToken.None);
                using var http = new HttpClient();
                foreach (var host in new[] { "localhost", "127.0.0.1" })
                {
                    using var response = await http.GetAsync($"http://{host}:{port}/api/heartbeat");
                    Assert.Equal((host, HttpStatusCode.OK), (host, response.StatusCode));
                }
            }
            finally
            {
                await server.StopAsync(CancellationToken.None);
                RestoreServiceValue("ConfigApiPort", previousPort);
            }
        }

        [Fact]
        public async Task ConfigApi_WithNoPortSet_TakesTheNextFreePortOfItsRangeAndSavesIt()
        {
            ILoggerFactory loggers = new TestLoggerFactory();
            var services = NewServices(loggers);
            var serviceRegistry = new VelverenServiceRegistry();
            var previousPort = serviceRegistry.GetRegistryValue("ConfigApiPort");
            serviceRegistry.DeleteRegistryValue("ConfigApiPort");

            // Another program holds the first free port of 9001-9010.
            TcpListener held = null;
            for (int candidate = 9001; candidate <= 9010 && held == null; candidate++)
            {
                try
                {
                    held = new TcpListener(IPAddress.Loopback, candidate);
                    held.Start();
                }
                catch (SocketException)
                {
                    held = null;
                }
            }

            var heldPort = ((IPEndPoint)held.LocalEndpoint).Port;
            var server = new ConfigApiBackgroundService(services, loggers);
            try
            {
                await server.StartAsync(CancellationToken.None);
                int port = new Uri(server.Url).Port;
                Assert.InRange(port, heldPort + 1, 9010);
                Assert.Equal(port.ToString(), serviceRegistry.GetRegistryValue("ConfigApiPort"));
            }
            finally
            {
                held.Stop();
                await server.StopAsync(CancellationToken.None);
                RestoreServiceValue("ConfigApiPort", previousPort);
            }
        }

        [Fact]
        public async Task A_settings_save_from_a_ui_session_is_broadcast_on_the_ui_session_hub_naming_the_session_user_machine_and_revision()
        {
            ILoggerFactory loggers = new TestLoggerFactory();
            var folder = Path.Combine(Path.GetTempPath(), "AlroRex.Tests." + Guid.NewGuid().ToString("N"));
            Directory.CreateDirectory(folder);
            IRegistry registry = new Registry(@"SOFTWARE\AlroRex.Tests");
            var events = new EventAggregator();
            var settings = new CoreSettingsService(new XmlCoreSettingsRepository(Path.Combine(folder, "Settings.xml"), "test-private-key", "test-salt-value", "0123456789abcdef"), events, loggers, registry);
            var services = new ServiceCollection()
                .AddSingleton(loggers)
                .AddSingleton(registry)
                .AddSingleton<IEventAggregator>(events)
                .AddSingleton(new CancellationTokenSource())
                .AddSingleton<ICoreSettingsService>(settings)
                .AddSingleton<UiSessionHubClient>()
                .AddSingleton<IUiSessionService>(sp => new UiSessionService(loggers, sp.GetRequiredService<UiSessionHubClient>(), new FeatureManagerService(null), registry))
                .AddSingleton<IFactory<IWebProxy>, ProxyFactory>()
                .AddSingleton<Microsoft.Identity.Client.IMsalHttpClientFactory>(new MsalHttpClientFactory(new HttpClient()));
            services.AddGraphMailService();
            services.AddControllersAsServices();
            using var provider = services.BuildServiceProvider();

            var port = UseFreeConfigApiPort(out var previousPort);
            var server = new ConfigApiBackgroundService(provider, loggers);
            // Another window of the settings program: it hears the hub as the window does.
            var windowEvents = new EventAggregator();
            var window = new UiSessionSignalRClient(new HttpClient(new HttpClientHandler { UseDefaultCredentials = true }), windowEvents, registry, loggers);
            try
            {
                await server.StartAsync(CancellationToken.None);
                var http = new HttpClient(new UiSessionHeaderHandler { InnerHandler = new HttpClientHandler { UseDefaultCredentials = true } }) { BaseAddress = new Uri($"http://127.0.0.1:{port}/") };
                var sessionId = Guid.NewGuid().ToString();
                var acquired = await new UiSessionClient(http, registry, loggers).AcquireAsync(new UiSessionInfo { SessionId = sessionId, UserName = "someone", MachineName = "WINDOW-PC" });
                Assert.True(acquired.IsActiveSession);
                var client = new SettingsConfigApiClient(http, registry, loggers);

                var heard = new TaskCompletionSource<UiSettingsAppliedEvent>();
                using var subscription = windowEvents.Subscribe<UiSettingsAppliedEvent>(e => heard.TrySetResult(e));
                await window.StartAsync(CancellationToken.None);
                // The window connects in the background: the settings are saved again until it hears a save.
                var saved = await client.GetCoreSettingsAsync();
                for (int i = 0; i < 40 && !heard.Task.IsCompleted; i++)
                {
                    saved.LogMaxCount = saved.LogMaxCount + 1;
                    Assert.True((await client.SaveCoreSettingsAsync(saved)).Success);
                    await Task.WhenAny(heard.Task, Task.Delay(500));
                }

                Assert.True(heard.Task.IsCompleted, "no SettingsApplied reached the hub's clients");
                var info = (await heard.Task).Settings;
                Assert.Equal(sessionId, info.OriginSessionId);
                Assert.Equal(acquired.ActiveSessions.Single().UserName, info.UserName);
                Assert.Equal("WINDOW-PC", info.MachineName);
                Assert.InRange(info.Revision, 1, settings.SettingsRevision);
                Assert.Contains(info.Changes, c => c.Name == nameof(saved.LogMaxCount));
            }
            finally
            {
                UiSessionContext.CurrentSessionId = null;
                await window.StopAsync(CancellationToken.None);
                await server.StopAsync(CancellationToken.None);
                RestoreServiceValue("ConfigApiPort", previousPort);
                Directory.Delete(folder, true);
            }
        }
    }
}
