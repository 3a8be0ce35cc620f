using System;
using System.IO;
using System.Net.Http;
using System.Threading;
using System.Threading.Tasks;
using AlroRex.Events;
using AlroRex.Extensions;
using AlroRex.Factories;
using AlroRex.OpenAPIs.Exceptions;
using AlroRex.Repositories;
using AlroRex.Services;
using AlroRex.Services.Interfaces;
using AlroRex.Settings;
using Microsoft.Extensions.DependencyInjection;
using TallaLin.Implementations;
using velveren.Logger;
using Xunit;

namespace AlroRex.Tests
{
    /// <summary>The vendor's cloud can't be reached from here: a job through a cloud client must say so cleanly.</summary>
    public class CloudStandInTests : IDisposable
    {
        private readonly string _dir = Path.Combine(Path.GetTempPath(), "AlroRexCloud_" + Guid.NewGuid().ToString("N"));

        private sealed class Loggers : ILoggerFactory
        {
            public VelverenLogger CreateInstance(string param) => new VelverenLogger(param, () => new VelverenLoggerConfiguration());
        }

        public CloudStandInTests() => Directory.CreateDirectory(_dir);

        public void Dispose() => Directory.Delete(_dir, true);

        [Fact]
        public async Task Creating_the_cloud_connection_fails_with_the_cloud_api_error_when_the_cloud_cannot_be_reached()
        {
            var loggers = new Loggers();
            var events = new EventAggregator();
            var settingsPath = Path.Combine(_dir, "Settings.xml");
            var settingsRepository = new XmlCoreSettingsRepository(settingsPath, "test-private-key", "test-salt-value", "0123456789abcdef");
            Assert.True(settingsRepository.SaveCoreSettings(new CoreSettings(settingsPath, new VelverenCrypto("test-private-key", "test-salt-value", "0123456789abcdef"))).Success);

            // The users clients and token providers joined as the service joins them.
            var services = new ServiceCollection();
            services.AddSingleton<ICoreSettingsService>(new CoreSettingsService(settingsRepository, events, loggers, new Registry(@"SOFTWARE\AlroRexTests")));
            services.AddSingleton<IEventAggregator>(events);
            services.AddSingleton<ILoggerFactory>(loggers);
            services.AddSingleton(new HttpClient());
            services.AddTokenProviders();
            services.AddApiClientFactories();
            services.AddSingleton<IVelverenAadAuthUsersService<Guid>, VelverenAadAuthUsersService>();
            services.AddSingleton<IVelverenUserAuthUsersService, VelverenUserAuthUsersService>();
            using var provider = services.BuildServiceProvider();

            var usersService = provider.GetRequiredService<IVelverenUserAuthUsersService>();
            var error = await Assert.ThrowsAsync<ApiException>(() => usersService.CreatePublisherConnectionAsync(
                Guid.NewGuid(), "Publisher", "connection", "scope", "1.0", "license", "key", false, CancellationToken.None));

            Assert.Equal(503, error.StatusCode);
            Assert.Contains("can't be reached", error.Message);
        }
    }
}
