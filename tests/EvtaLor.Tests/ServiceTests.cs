using AlroRex.Events;
using Microsoft.Extensions.DependencyInjection;
using Microsoft.Extensions.Hosting;
using System;
using System.Reflection;
using System.Threading;
using System.Threading.Tasks;
using Xunit;

namespace EvtaLor.Tests
{
    public class ServiceTests
    {
        private sealed class Probe : IHostedService
        {
            public readonly TaskCompletionSource<bool> Started = new TaskCompletionSource<bool>();
            public bool Stopped;
            public Task StartAsync(CancellationToken cancellationToken) { Started.TrySetResult(true); return Task.CompletedTask; }
            public Task StopAsync(CancellationToken cancellationToken) { Stopped = true; return Task.CompletedTask; }
        }

        private static IHost BuildHost(Probe probe, IEventAggregator events)
        {
            return new HostBuilder().ConfigureServices(services =>
            {
                services.AddSingleton<CancellationTokenSource>();
                services.AddSingleton(events);
                services.AddHostedService(_ => probe);
            }).Build();
        }

        private static void Call(EvtaLor service, string method, params object[] args)
        {
            typeof(EvtaLor).GetMethod(method, BindingFlags.Instance | BindingFlags.NonPublic).Invoke(service, args);
        }

        [Fact]
        public async Task OnStartStartsTheHostWithoutAWorkerAndOnStopStopsIt()
        {
            var probe = new Probe();
            var service = new EvtaLor(BuildHost(probe, new EventAggregator()));

            Call(service, "OnStart", new object[] { new string[0] });
            Assert.Same(probe.Started.Task, await Task.WhenAny(probe.Started.Task, Task.Delay(10000)));

            Call(service, "OnStop");
            Assert.True(probe.Stopped);
        }

        [Fact]
        public void RunRequestsBecomeTheCommandsOfTheConfigApi()
        {
            var events = new EventAggregator();
            var service = new EvtaLor(BuildHost(new Probe(), events));
            RunNowCommand run = null;
            int reloads = 0, cves = 0;
            events.Subscribe<RunNowCommand>(c => run = c);
            events.Subscribe<ReloadSettingsCommand>(_ => reloads++);
            events.Subscribe<PublishCvePatchesCommand>(_ => cves++);

            Call(service, "OnCustomCommand", (int)CustomCommands.RunNow);
            Assert.False(run.SelectiveSync);
            Call(service, "OnCustomCommand", (int)CustomCommands.SelectiveSync);
            Assert.True(run.SelectiveSync);
            Call(service, "OnCustomCommand", (int)CustomCommands.ReloadSettings);
            Call(service, "OnCustomCommand", (int)CustomCommands.PublishCvePatches);
            Assert.Equal(1, reloads);
            Assert.Equal(1, cves);
        }
    }
}
