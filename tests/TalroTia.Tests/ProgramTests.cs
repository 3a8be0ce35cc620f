using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Net;
using System.Net.Sockets;
using System.Reflection;
using System.Threading;
using System.Threading.Tasks;
using AlroRex.ConfigApi.Controllers;
using AlroRex.ConfigApi.Server;
using AlroRex.Events;
using AlroRex.Exceptions;
using AlroRex.Factories;
using AlroRex.Settings;
using CalteVan.ViewModel;
using Microsoft.Extensions.DependencyInjection;
using Microsoft.Extensions.Hosting;
using Microsoft.Win32;
using TallaLin.Interfaces;
using velveren.Logger;
using Xunit;

namespace TalroTia.Tests
{
    /// <summary>
    /// The settings program's own members, as Main joins them. Runs alone: it sets the service's
    /// machine-wide registry values (Config API port, remote connection, remote proxy).
    /// </summary>
    [CollectionDefinition(nameof(ProgramTests), DisableParallelization = true)]
    [Collection(nameof(ProgramTests))]
    public class ProgramTests
    {
        private const string ServiceKey = @"SOFTWARE\RallaTix Publishing Service";

        private sealed class TestLoggerFactory : ILoggerFactory
        {
            public VelverenLogger CreateInstance(string param) =>
                new VelverenLogger(param, () => new VelverenLoggerConfiguration());
        }

        /// <summary>Sets values under an HKLM key (null: leaves it) and puts the key's earlier values back on dispose.</summary>
        private sealed class MachineValues : IDisposable
        {
            private readonly string _key;
            private readonly Dictionary<string, object> _previous = new Dictionary<string, object>();

            public MachineValues(string key, params (string Name, string Value)[] values)
            {
                _key = key;
                using (RegistryKey opened = Registry.LocalMachine.CreateSubKey(key))
                {
                    foreach (var (name, value) in values)
                    {
                        _previous[name] = opened.GetValue(name);
                        if (value != null)
                        {
                            opened.SetValue(name, value);
                        }
                    }
                }
            }

            public void Dispose()
            {
                using (RegistryKey opened = Registry.LocalMachine.CreateSubKey(_key))
                {
                    foreach (var entry in _previous)
                    {
                        if (entry.Value == null)
                        {
                            opened.DeleteValue(entry.Key, false);
                        }
                        else
                        {
                            opened.SetValue(entry.Key, entry.Value);
                        }
                    }
                }
            }
        }

        private static readonly ILoggerFactory Loggers = new TestLoggerFactory();

        private static object Call(string method, params object[] args)
        {
            try
            {
                return typeof(Program).GetMethod(method, BindingFlags.NonPublic | BindingFlags.Static).Invoke(null, args);
            }
            catch (TargetInvocationException ex)
            {
                throw ex.InnerException;
            }
        }

        private static readonly bool UnderMono = Type.GetType("Mono.Runtime") != null;

        /// <summary>
        /// The program's host (CreateHostBuilder). Mono can't compile CalteVan's RegisterWpfViews, which names the WPF views:
        /// under Mono its registrations are made from its IL (its calls of AddSingleton and AddTransient), and a type whose
        /// constructors Mono can't load (it names a WPF type) is registered as a factory, so that its dependents are checked.
        /// </summary>
        private static IHostBuilder CreateHostBuilder() => UnderMono
            ? Host.CreateDefaultBuilder().ConfigureServices((context, services) =>
            {
                SelviNo.DependencyInjectionConfig.ConfigureUiServices(services);
                MethodInfo views = typeof(CalteVan.DI.WpfViewRegistration).GetMethod("RegisterWpfViews");
                byte[] il = views.GetMethodBody().GetILAsByteArray();
                for (int i = 0; i + 4 < il.Length; i++)
                {
                    MethodBase called = null;
                    try
                    {
                        called = il[i] == 0x28 ? views.Module.ResolveMethod(BitConverter.ToInt32(il, i + 1)) : null;
                    }
                    catch (Exception ex) when (ex is ArgumentException || ex.Message.Contains("PresentationFramework"))
                    {
                    }

                    if (called?.DeclaringType == typeof(ServiceCollectionServiceExtensions) && called.GetParameters().Length == 1)
                    {
                        called.Invoke(null, new object[] { services });
                        i += 4;
                    }
                }

                CalteVan.DI.WpfViewModelRegistration.RegisterWpfViewModels(services);
                foreach (ServiceDescriptor descriptor in services.Where(d => d.ImplementationType != null).ToList())
                {
                    try
                    {
                        descriptor.ImplementationType.GetConstructors();
                        descriptor.ServiceType.IsAssignableFrom(descriptor.ImplementationType);
                    }
                    catch (Exception ex) when (ex.Message.Contains("PresentationFramework"))
                    {
                        services[services.IndexOf(descriptor)] = new ServiceDescriptor(descriptor.ServiceType, sp => null, descriptor.Lifetime);
                    }
                }
            })
            : (IHostBuilder)Call("CreateHostBuilder");

        private static bool Probe(IRemoteUiProxyFactory proxyFactory) => (bool)Call("IsConfigApiServiceRunning", proxyFactory, null);

        private static int FreePort()
        {
            var listener = new TcpListener(IPAddress.Loopback, 0);
            listener.Start();
            int port = ((IPEndPoint)listener.LocalEndpoint).Port;
            listener.Stop();
            return port;
        }

        [Fact]
        public async Task SyncNow_AsksTheConfigApiForARun_AcceptedGivesZero_RefusedOrUnreachableGivesOne()
        {
            Assert.True((bool)Call("HasSyncNowSwitch", (object)new[] { "RallaTix-Settings.exe", "-  SYNCNOW " }));
            Assert.False((bool)Call("HasSyncNowSwitch", (object)new[] { "RallaTix-Settings.exe", "sync" }));

            var events = new EventAggregator();
            IRegistry serverRegistry = new TallaLin.Implementations.Registry(@"SOFTWARE\TalroTia.Tests");
            IServiceProvider serverServices = new ServiceCollection()
                .AddSingleton(Loggers)
                .AddSingleton(serverRegistry)
                .AddSingleton<IEventAggregator>(events)
                .AddSingleton(new CancellationTokenSource())
                .AddTransient<HeartbeatController>()
                .AddTransient(sp => new ServiceActionController(serverRegistry, null, null, null, events, Loggers, new CancellationTokenSource(), null))
                .BuildServiceProvider();
            int RunSyncNow() => (int)Call("RunSyncNowAndExit", CreateHostBuilder().Build());

            using (new MachineValues(ServiceKey, ("ConfigApiPort", FreePort().ToString())))
            {
                // No service answers: no run is asked for.
                Assert.Equal(1, RunSyncNow());

                var server = new ConfigApiBackgroundService(serverServices, Loggers);
                await server.StartAsync(CancellationToken.None);
                try
                {
                    // The startup wait ends at the first answer, without sleeping.
                    Assert.True(Program.WaitForServiceStartup(() => Probe(null), Program.LocalServiceStartupWaitCeiling,
                        Program.LocalServiceStartupPollInterval, _ => throw new InvalidOperationException("slept")));

                    var runs = new List<RunNowCommand>();
                    using (events.Subscribe<RunNowCommand>(runs.Add))
                    {
                        Assert.Equal(0, RunSyncNow());
                    }
                    Assert.False(Assert.Single(runs).SelectiveSync);

                    // The sync engine refuses the run: the service answers 409.
                    using (events.Subscribe<RunNowCommand>(_ => throw new ConfigApiException("A run is already queued.", 409)))
                    {
                        Assert.Equal(1, RunSyncNow());
                    }
                }
                finally
                {
                    await server.StopAsync(CancellationToken.None);
                }
            }
        }

        [Fact]
        public void StartupWait_GivesUpAfterItsCeiling_AndEndsAtTheProbeThatAnswers()
        {
            int probes = 0;
            TimeSpan slept = TimeSpan.Zero;
            int lastAttempt = 0;
            Assert.False(Program.WaitForServiceStartup(() => { probes++; return false; }, Program.LocalServiceStartupWaitCeiling,
                Program.LocalServiceStartupPollInterval, d => slept += d, (attempt, elapsed) => lastAttempt = attempt));
            Assert.Equal(TimeSpan.FromSeconds(45), slept);
            Assert.Equal(31, probes);
            Assert.Equal(30, lastAttempt);

            probes = 0;
            slept = TimeSpan.Zero;
            Assert.True(Program.WaitForServiceStartup(() => ++probes == 3, Program.LocalServiceStartupWaitCeiling,
                Program.LocalServiceStartupPollInterval, d => slept += d));
            Assert.Equal(TimeSpan.FromSeconds(3), slept);
        }

        [Fact]
        public void RemoteConnection_SavedInItsWindow_ChoosesTheRemoteEndpointOverHttpsThroughTheRemoteProxy()
        {
            // A saved remote connection always means UI-only mode; without one, a local service decides.
            Assert.True(Program.DetermineUiOnlyMode(true, true, true));
            Assert.False(Program.DetermineUiOnlyMode(false, true, false));
            Assert.False(Program.DetermineUiOnlyMode(false, false, true));
            Assert.True(Program.DetermineUiOnlyMode(false, false, false));

            // The remote UI proxy is a listener here that records the tunnel the probe asks for.
            var proxy = new TcpListener(IPAddress.Loopback, 0);
            proxy.Start();
            Task<string> tunnel = Task.Run(() =>
            {
                using (TcpClient client = proxy.AcceptTcpClient())
                {
                    return new StreamReader(client.GetStream()).ReadLine();
                }
            });

            using (IHost host = CreateHostBuilder().Build())
            using (new MachineValues(ServiceKey, ("ConfigApiPort", "9001")))
            using (new MachineValues(ServiceKey + @"\RemoteConnection", ("ConfigApiHostname", null), ("ConfigApiPort", null),
                ("ConfigApiCertThumbprint", null), ("ConfigApiCertData", null)))
            {
                var proxyStore = host.Services.GetRequiredService<IRemoteUiProxyStore>();
                try
                {
                    // As the window the probe loop offers saves it (SubFormFactory.CreateRemoteServiceConnectionWindow).
                    var connection = new RemoteServiceConnectionViewModel(host.Services.GetRequiredService<IRegistry>(), null, proxyStore)
                    {
                        Hostname = "configapi.example.test",
                        Port = 9443,
                        ProxyMethod = PelbeFen.Enums.ProxyMethods.ExpliciteProxyWithoutAuth,
                        ProxyUrl = "127.0.0.1",
                        ProxyPort = ((IPEndPoint)proxy.LocalEndpoint).Port
                    };
                    connection.SaveCommand.Execute(null);
                    Assert.True(connection.DialogResult);

                    Assert.False(Probe(host.Services.GetService<IRemoteUiProxyFactory>()));
                    Assert.True(tunnel.Wait(TimeSpan.FromSeconds(20)), "the probe asked the remote proxy for no tunnel");
                    Assert.StartsWith("CONNECT configapi.example.test:9443 ", tunnel.Result);
                }
                finally
                {
                    proxyStore.Clear();
                    proxy.Stop();
                }
            }
        }

        [Fact]
        public void TheHost_RegistersWhatMainAndTheMainWindowResolve_AndEachConstructorFindsItsServices()
        {
            IServiceCollection registered = null;
            Exception failure = Record.Exception(() => CreateHostBuilder()
                .ConfigureServices(services => registered = services)
                .UseDefaultServiceProvider(options => options.ValidateOnBuild = true)
                .Build()
                .Dispose());

            // Under Mono the constructors of the types that name WPF types are not checked, but every registration they
            // stand for is, as is each constructor that asks for them.
            IEnumerable<Exception> failures = (IEnumerable<Exception>)(failure as AggregateException)?.InnerExceptions
                ?? (failure == null ? new Exception[0] : new[] { failure });
            Assert.Empty(failures.Select(e => e.Message));

            // Main's services, the main window's view model and the view models (and views) of its navigation entries.
            // By name: Mono fails a method that names a WPF type.
            var resolved = new List<string>
            {
                "AlroRex.Factories.IRemoteUiProxyFactory", "AlroRex.ICertificateValidationManager",
                "AlroRex.Services.Interfaces.ICoreSettingsService", "System.Threading.CancellationTokenSource",
                "AlroRex.ConfigApi.Client.Interfaces.IServiceActionClient", "CalteVan.ViewModel.Settings.MainSettingsWindowViewModel",
                "CalteVan.ViewModel.GeneralTabViewModel", "CalteVan.ViewModel.Settings.Tabs.WsusUpdatesTabViewModel",
                "CalteVan.ViewModel.Wsus.WsusOptionsViewModel", "CalteVan.ViewModel.Settings.Tabs.ConfigMgrAppsTabViewModel",
                "CalteVan.ViewModel.BaseInstallOptionsViewModel", "CalteVan.ViewModel.Settings.Tabs.IntuneAppsTabViewModel",
                "CalteVan.ViewModel.Settings.Tabs.IntuneUpdatesTabViewModel", "CalteVan.ViewModel.AboutTabViewModel",
                "CalteVan.ViewModel.SyncScheduleTabViewModel", "CalteVan.ViewModel.AdvancedTabViewModel",
                "CalteVan.ViewModel.SmtpSettingsViewModel", "CalteVan.ViewModel.WebhookListControlViewModel",
                "CalteVan.ViewModel.Migration.MigrationViewModel", "CalteVan.ViewModel.SaaS.ManageConnectionViewModel"
            };
            if (!UnderMono)
            {
                resolved.AddRange(new[]
                {
                    "CalteVan.Services.IWpfBootstrapper", "AlroRex.UI.Services.IMessageDialogService", "CalteVan.DI.ISubFormFactory",
                    "CalteVan.View.Settings.MainSettingsWindow", "CalteVan.View.SyncScheduleView", "CalteVan.View.AdvancedOptions",
                    "CalteVan.View.SmtpSettingsView", "CalteVan.View.WebhookListControl", "CalteVan.View.Migration.MigrationView",
                    "CalteVan.View.SaaS.ManageConnectionView", "CalteVan.View.SaaS.CloudView", "CalteVan.View.RemoteServiceConnectionWindow"
                });
            }
            Assert.Empty(resolved.Except(registered.Select(descriptor => descriptor.ServiceType.FullName)));
        }

        [Fact]
        public void Unauthorized_401Or403AnywhereInTheChainSelectsTheNotAuthorizedWording()
        {
            Assert.True(Program.IsUnauthorizedFailure(new AggregateException(new ConfigApiException("Forbidden", 403))));
            Assert.False(Program.IsUnauthorizedFailure(new ConfigApiException("Server error", 500)));
            Assert.True(Program.IsUnauthorizedFailure(new InvalidOperationException("outer", new Exception("Authorization has been denied for this request."))));
            Assert.False(Program.IsUnauthorizedFailure(new Exception("Port 401 is not reachable.")));
        }
    }
}
