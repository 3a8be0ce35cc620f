using System;
using System.Net;
using System.Net.Http;
using System.Net.Sockets;
using System.Threading;
using System.Threading.Tasks;
using AlroRex.ConfigApi.Controllers;
using AlroRex.ConfigApi.Server;
using AlroRex.Events;
using AlroRex.Factories;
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

            var listener = new TcpListener(IPAddress.Loopback, 0);
            listener.Start();
            var port = ((IPEndPoint)listener.LocalEndpoint).Port;
            listener.Stop();
            var serviceRegistry = new VelverenServiceRegistry();
            var previousPort = serviceRegistry.GetRegistryValue("ConfigApiPort");
            serviceRegistry.SetRegistryValue("ConfigApiPort", port.ToString());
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
    }
}
