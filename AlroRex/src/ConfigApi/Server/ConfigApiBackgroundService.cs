using AlroRex.Factories;
using AlroRex.Services.Interfaces;
using AlroRex.Settings;
using Microsoft.AspNet.SignalR;
using Microsoft.Extensions.Hosting;
using Microsoft.Owin.Hosting;
using System;
using System.Threading;
using System.Threading.Tasks;
using velveren.Logger;
using velveren.Logger.Extensions;

namespace AlroRex.ConfigApi.Server
{
    /// <summary>
    /// Hosts the Config API (Web API and the SignalR hubs at /VelverenRealtime, set up by
    /// <see cref="ConfigApiServerStartup"/>) on http://localhost at the configured port, else the first free one of 9001-9010
    /// (<see cref="AlroRex.Api.Server.ConfigApiServer.ResolveConfigApiPort"/>, which saves it),
    /// the address the Config API clients resolve for a service on this machine, and on http://127.0.0.1.
    /// </summary>
    public class ConfigApiBackgroundService : IHostedService, IDisposable
    {
        private readonly IServiceProvider _serviceProvider;
        private readonly VelverenLogger _logger;
        private IDisposable _server;

        public ConfigApiBackgroundService(IServiceProvider serviceProvider, ILoggerFactory loggerFactory)
        {
            _serviceProvider = serviceProvider;
            _logger = loggerFactory?.CreateInstance(nameof(ConfigApiBackgroundService));
        }

        /// <summary>The address the server listens on once started, else null.</summary>
        public string Url { get; private set; }

        public Task StartAsync(CancellationToken cancellationToken)
        {
            // The hubs with constructor parameters are created from the service provider.
            GlobalHost.DependencyResolver.Register(typeof(UiSessionHub), () => new UiSessionHub(
                (IUiSessionService)_serviceProvider.GetService(typeof(IUiSessionService)),
                (ILoggerFactory)_serviceProvider.GetService(typeof(ILoggerFactory))));
            GlobalHost.DependencyResolver.Register(typeof(SelfUpdateHub), () => new SelfUpdateHub(
                (ILoggerFactory)_serviceProvider.GetService(typeof(ILoggerFactory))));

            int port = AlroRex.Api.Server.ConfigApiServer.ResolveConfigApiPort();
            var url = $"http://localhost:{port}";
            // A listener matches the Host header: 127.0.0.1 is a second name that it answers to.
            var options = new StartOptions(url);
            options.Urls.Add($"http://127.0.0.1:{port}");
            _server = WebApp.Start(options, builder => new ConfigApiServerStartup(_serviceProvider).Configuration(builder));
            Url = url;
            _logger?.LogInformation($"The Config API is listening on {string.Join(" and ", options.Urls)}");
            return Task.CompletedTask;
        }

        public Task StopAsync(CancellationToken cancellationToken)
        {
            Dispose();
            return Task.CompletedTask;
        }

        public void Dispose()
        {
            _server?.Dispose();
            _server = null;
            Url = null;
        }
    }
}
