using System;
using System.Net;
using System.Net.Sockets;
using System.Threading;
using System.Threading.Tasks;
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
    /// <summary>Runs with the other tests that set the machine-wide Config API port.</summary>
    [Collection(nameof(ConfigApiLoopbackTests))]
    public class JoinedServicesTests
    {
        private sealed class TestLoggerFactory : ILoggerFactory
        {
            public VelverenLogger CreateInstance(string param) =>
                new VelverenLogger(param, () => new VelverenLoggerConfiguration());
        }

        [Fact]
        public async Task ConfigApi_WithNoPortSet_TakesTheNextFreePortOfItsRangeAndSavesIt()
        {
            ILoggerFactory loggers = new TestLoggerFactory();
            var services = new ServiceCollection()
                .AddSingleton(loggers)
                .AddSingleton<IRegistry>(new Registry(@"SOFTWARE\AlroRex.Tests"))
                .AddSingleton<IEventAggregator>(new EventAggregator())
                .AddSingleton(new CancellationTokenSource())
                .BuildServiceProvider();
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
                if (string.IsNullOrEmpty(previousPort))
                {
                    serviceRegistry.DeleteRegistryValue("ConfigApiPort");
                }
                else
                {
                    serviceRegistry.SetRegistryValue("ConfigApiPort", previousPort);
                }
            }
        }
    }
}
