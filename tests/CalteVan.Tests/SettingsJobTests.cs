using System;
using System.Collections.Generic;
using System.IO;
using System.Net;
using System.Net.Sockets;
using System.Threading;
using System.Threading.Tasks;
using AlroRex.ConfigApi.Client.Interfaces;
using AlroRex.ConfigApi.Controllers;
using AlroRex.ConfigApi.Server;
using AlroRex.Events;
using AlroRex.Factories;
using AlroRex.Repositories;
using AlroRex.Services;
using AlroRex.Services.Interfaces;
using AlroRex.Settings;
using AlroRex.UI.Services;
using CalteVan.Services;
using CalteVan.ViewModel.ServiceStatus;
using CalteVan.ViewModel;
using static PelbeFen.Enums;
using Microsoft.Extensions.DependencyInjection;
using Microsoft.Extensions.Hosting;
using Microsoft.Win32;
using SelviNo;
using TallaLin.Interfaces;
using velveren.Logger;
using Xunit;

namespace CalteVan.Tests
{
    /// <summary>
    /// The settings pages' view models against the service's Config API served in-process: the
    /// settings program's own clients (ConfigureUiServices) talk to the service's controllers. Runs
    /// alone: it sets the service's machine-wide Config API port.
    /// </summary>
    [CollectionDefinition(nameof(SettingsJobTests), DisableParallelization = true)]
    [Collection(nameof(SettingsJobTests))]
    public class SettingsJobTests
    {
        private const string ServiceKey = @"SOFTWARE\RallaTix Publishing Service";

        private sealed class TestLoggerFactory : ILoggerFactory
        {
            public VelverenLogger CreateInstance(string param) =>
                new VelverenLogger(param, () => new VelverenLoggerConfiguration());
        }

        internal static readonly ILoggerFactory Loggers = new TestLoggerFactory();

        /// <summary>The service side: its settings (in a temporary folder) behind its Config API.</summary>
        internal sealed class InProcessService : IDisposable
        {
            private readonly string _folder = Path.Combine(Path.GetTempPath(), "CalteVan.Tests." + Guid.NewGuid().ToString("N"));
            private readonly object _previousPort;
            private readonly ConfigApiBackgroundService _server;

            public InProcessService()
            {
                Directory.CreateDirectory(_folder);
                IRegistry registry = new TallaLin.Implementations.Registry(@"SOFTWARE\CalteVan.Tests");
                Events = new EventAggregator();
                var repository = new XmlCoreSettingsRepository(Path.Combine(_folder, "Settings.xml"), "test-private-key", "test-salt-value", "0123456789abcdef");
                Settings = new CoreSettingsService(repository, Events, Loggers, registry);
                IServiceProvider services = new ServiceCollection()
                    .AddSingleton(Loggers)
                    .AddSingleton(registry)
                    .AddSingleton<IEventAggregator>(Events)
                    .AddSingleton(new CancellationTokenSource())
                    .AddSingleton<ICoreSettingsService>(Settings)
                    .AddTransient<HeartbeatController>()
                    .AddTransient(sp => new CoreSettingsController(Settings, null, null, Events, Loggers, new CancellationTokenSource()))
                    .AddTransient(sp => new ServiceActionController(registry, null, new DiagnosticsService(Loggers), null, Events, Loggers, new CancellationTokenSource(), null))
                    .BuildServiceProvider();

                var listener = new TcpListener(IPAddress.Loopback, 0);
                listener.Start();
                int port = ((IPEndPoint)listener.LocalEndpoint).Port;
                listener.Stop();
                using (RegistryKey key = Registry.LocalMachine.CreateSubKey(ServiceKey))
                {
                    _previousPort = key.GetValue("ConfigApiPort");
                    key.SetValue("ConfigApiPort", port.ToString());
                }

                _server = new ConfigApiBackgroundService(services, Loggers);
                _server.StartAsync(CancellationToken.None).GetAwaiter().GetResult();
                Ui = Host.CreateDefaultBuilder().ConfigureServices(s => s.ConfigureUiServices()).Build();
            }

            public EventAggregator Events { get; }

            /// <summary>The service's own settings service.</summary>
            public ICoreSettingsService Settings { get; }

            /// <summary>The settings program's services, as its start builds them.</summary>
            public IHost Ui { get; }

            public void Dispose()
            {
                Ui.Dispose();
                _server.StopAsync(CancellationToken.None).GetAwaiter().GetResult();
                using (RegistryKey key = Registry.LocalMachine.CreateSubKey(ServiceKey))
                {
                    if (_previousPort == null)
                    {
                        key.DeleteValue("ConfigApiPort", false);
                    }
                    else
                    {
                        key.SetValue("ConfigApiPort", _previousPort);
                    }
                }

                Directory.Delete(_folder, true);
            }
        }

        [Fact]
        public async Task The_Logs_menus_sync_log_opens_the_sync_log_in_the_folder_the_service_names()
        {
            using (var service = new InProcessService())
            {
                IServiceProvider ui = service.Ui.Services;
                var shown = new TaskCompletionSource<string>();
                var logging = new LoggingViewModel(ui.GetRequiredService<ICoreSettingsService>(), ui.GetRequiredService<IServiceActionClient>(), Loggers)
                {
                    // Nothing here opens a log file, so the attempt ends in the error that names it.
                    MessageDialogService = AlertsAndTenantJobTests.Answering<IMessageDialogService>.Create((name, args) => shown.TrySetResult((string)args[0])),
                };

                logging.OpenSyncLogCommand.Execute(null);

                Assert.Same(shown.Task, await Task.WhenAny(shown.Task, Task.Delay(30000)));
                Assert.StartsWith(Path.Combine(VellaRix.Logger.GetLogPath(), "RallaTix-Sync.log") + " could not be opened", shown.Task.Result);
            }
        }

        [Fact]
        public async Task Settings_pages_load_the_services_settings_and_Apply_saves_their_changes()
        {
            using (var service = new InProcessService())
            {
                CoreSettings initial = service.Settings.GetCoreSettings();
                initial.LogMaxCount = 3;
                initial.AllowPreviewBuilds = false;
                initial.LicenseKey = "KEY-BEFORE";
                service.Settings.SaveCoreSettings(initial);

                // The main window's children, built from the settings program's own services.
                IServiceProvider ui = service.Ui.Services;
                var uiSettings = ui.GetRequiredService<ICoreSettingsService>();
                var actions = ui.GetRequiredService<IServiceActionClient>();
                var registry = ui.GetRequiredService<IRegistry>();
                var events = new EventAggregator();
                var license = new ServiceStatusJobTests.NoLicenseService();
                var logging = new LoggingViewModel(uiSettings, actions, Loggers);
                var licence = new LicenseInformationViewModel(license, uiSettings, registry,
                    AlertsAndTenantJobTests.Answering<IMessageDialogService>.Create((name, args) => MessageDialogResult.OK), events, loggerFactory: Loggers);
                var general = new GeneralTabViewModel(license, uiSettings, AlertsAndTenantJobTests.Answering<IThemeService>.Create((name, args) => null),
                    licence, logging, new LatestInformationViewModel(Loggers), new ServiceStatusViewModel(events, uiSettings, license, registry, loggerFactory: Loggers), events, Loggers);
                var about = new AboutTabViewModel(uiSettings, ui.GetRequiredService<ISelfUpdateClient>(), actions, null, new EventAggregator(), Loggers);
                Assert.Equal(3, logging.LogMaxCount);
                Assert.False(about.AllowPreviewBuilds);

                // The pages' edits mark them changed; Apply hands each child, as a ViewModelBase, the settings it saves.
                logging.LogMaxCount = 4;
                licence.LicenseKey = "KEY-AFTER";
                about.AllowPreviewBuilds = true;
                Assert.True(about.HasChanges);
                CoreSettings toSave = uiSettings.GetCoreSettings();
                var children = new ViewModelBase[] { general, about };
                foreach (ViewModelBase child in children)
                {
                    child.SetSettings(toSave);
                }

                Assert.True((await uiSettings.SaveCoreSettingsAsync(toSave)).Success);

                CoreSettings saved = service.Settings.GetCoreSettings();
                Assert.Equal(4, saved.LogMaxCount);
                Assert.Equal("KEY-AFTER", saved.LicenseKey);
                Assert.True(saved.AllowPreviewBuilds);

                // A page opened afterwards shows what the service holds; after the save the pages' edits count from the saved values.
                Assert.Equal(4, new LoggingViewModel(uiSettings, actions, Loggers).LogMaxCount);
                foreach (ViewModelBase child in children)
                {
                    child.ResetChangeTracking();
                }

                Assert.False(about.HasChanges);
                licence.LicenseKey = "KEY-BEFORE";
                logging.LogMaxCount = 3;
                Assert.True(general.HasChanges);
            }
        }

        [Fact]
        public async Task A_licence_fetched_again_after_a_key_save_or_Validate_reaches_the_window_and_tabs_on_the_programs_aggregator()
        {
            using (var service = new InProcessService())
            {
                // The window and the tree tabs subscribe FeaturesRefreshedEvent on this one aggregator.
                IServiceProvider ui = service.Ui.Services;
                var uiSettings = ui.GetRequiredService<ICoreSettingsService>();
                var events = ui.GetRequiredService<IEventAggregator>();
                var licence = new LicenseInformationViewModel(new ServiceStatusJobTests.NoLicenseService(), uiSettings, ui.GetRequiredService<IRegistry>(),
                    AlertsAndTenantJobTests.Answering<IMessageDialogService>.Create((name, args) => MessageDialogResult.OK), events, loggerFactory: Loggers);
                await licence.LoadLicenseInformationAsync();
                var refreshed = new List<bool>();
                events.Subscribe<FeaturesRefreshedEvent>(e => refreshed.Add(e.LicenseRefreshed));

                // A save that leaves the licence alone fetches nothing again; one that changes the key does.
                CoreSettings settings = uiSettings.GetCoreSettings();
                settings.LogMaxCount = 5;
                Assert.True((await uiSettings.SaveCoreSettingsAsync(settings)).Success);
                Assert.Empty(refreshed);
                settings.LicenseKey = "KEY-NEW";
                Assert.True((await uiSettings.SaveCoreSettingsAsync(settings)).Success);
                Assert.Equal(new[] { true }, refreshed);

                // General > Validate fetches it again as well.
                licence.ValidateLicenseCommand.Execute(null);
                Assert.Equal(new[] { true, true }, refreshed);

                // So does switching to the trial catalog, which saves at once.
                licence.LicenseKey = string.Empty;
                licence.UseTrialCatalog = true;
                licence.UseTrialCatalogChangedCommand.Execute(null);
                Assert.Equal(new[] { true, true, true }, refreshed);
            }
        }

        [Fact]
        public void A_changed_Allow_preview_builds_choice_reaches_the_window_with_its_new_value()
        {
            using (var service = new InProcessService())
            {
                IServiceProvider ui = service.Ui.Services;
                var events = ui.GetRequiredService<IEventAggregator>();
                var about = new AboutTabViewModel(ui.GetRequiredService<ICoreSettingsService>(), ui.GetRequiredService<ISelfUpdateClient>(),
                    ui.GetRequiredService<IServiceActionClient>(), null, events, Loggers);
                var choices = new List<bool>();
                events.Subscribe<PreviewBuildPreferenceChangedEvent>(e => choices.Add(e.AllowPreviewBuilds));

                about.AllowPreviewBuilds = true;
                about.AllowPreviewBuilds = false;
                Assert.Equal(new[] { true, false }, choices);
            }
        }

        [Fact]
        public async Task The_trial_catalog_checkbox_is_withheld_under_a_licence_key_and_offered_again_when_the_key_is_cleared()
        {
            using (var service = new InProcessService())
            {
                CoreSettings initial = service.Settings.GetCoreSettings();
                initial.LicenseKey = "KEY-1";
                service.Settings.SaveCoreSettings(initial);

                // GeneralTab.xaml enables the checkbox from IsTrialCatalogAvailable.
                IServiceProvider ui = service.Ui.Services;
                var licence = new LicenseInformationViewModel(new ServiceStatusJobTests.NoLicenseService(), ui.GetRequiredService<ICoreSettingsService>(),
                    ui.GetRequiredService<IRegistry>(), AlertsAndTenantJobTests.Answering<IMessageDialogService>.Create((name, args) => MessageDialogResult.OK),
                    new EventAggregator(), loggerFactory: Loggers);
                await licence.LoadLicenseInformationAsync();
                Assert.Equal("KEY-1", licence.LicenseKey);
                Assert.False(licence.IsTrialCatalogAvailable);

                var raised = new List<string>();
                licence.PropertyChanged += (sender, e) => raised.Add(e.PropertyName);
                licence.LicenseKey = string.Empty;
                Assert.True(licence.IsTrialCatalogAvailable);
                Assert.Contains(nameof(LicenseInformationViewModel.IsTrialCatalogAvailable), raised);
            }
        }
    }
}
