using AlroRex.ConfigApi.Client;
using AlroRex.ConfigApi.DTOs;
using AlroRex.ConfigApi.Server;
using AlroRex.Services.Interfaces;
using Microsoft.Extensions.DependencyInjection;
using Microsoft.Extensions.Hosting;
using System;
using System.Collections.Generic;
using System.Net;
using System.Net.Http;
using System.Net.Sockets;
using System.Reflection;
using System.Threading.Tasks;
using TallaLin.Implementations;
using TallaLin.Interfaces;
using Xunit;

namespace EvtaLor.Tests
{
    /// <summary>Runs alone: it starts the service's own host, on a free Config API port set in the machine-wide registry.</summary>
    [CollectionDefinition(nameof(SettingsProgramTests), DisableParallelization = true)]
    [Collection(nameof(SettingsProgramTests))]
    public class SettingsProgramTests
    {
        [Fact]
        public async Task TheSettingsProgramsClientsReadAndSaveTheServicesSettingsAndSeeARefusedRun()
        {
            var serviceRegistry = new VelverenServiceRegistry();
            string previousPort = serviceRegistry.GetRegistryValue("ConfigApiPort");
            var freePort = new TcpListener(IPAddress.Loopback, 0);
            freePort.Start();
            serviceRegistry.SetRegistryValue("ConfigApiPort", ((IPEndPoint)freePort.LocalEndpoint).Port.ToString());
            freePort.Stop();
            var host = (IHost)typeof(EvtaLorStarter).GetField("_host", BindingFlags.Instance | BindingFlags.NonPublic).GetValue(new EvtaLorStarter());
            var service = new EvtaLor(host);
            var configApi = host.Services.GetRequiredService<ConfigApiBackgroundService>();
            var settingsService = host.Services.GetRequiredService<ICoreSettingsService>();
            var settings = settingsService.GetCoreSettings();
            settings.ProxyMethod = PelbeFen.Enums.ProxyMethods.ExpliciteProxyWithoutAuth;
            settings.ProxyUrl = "127.0.0.1";
            settings.ProxyPort = 9;
            settings.LogMaxCount = 3;
            // As on an installed service, whose install folder makes the default staged content folder absolute.
            settings.LocalContentRepository = AlroRex.Repositories.LocalContentRepository.DefaultRepositoryPath;
            settingsService.SaveCoreSettings(settings);

            typeof(EvtaLor).GetMethod("OnStart", BindingFlags.Instance | BindingFlags.NonPublic).Invoke(service, new object[] { new string[0] });
            try
            {
                for (int i = 0; i < 60 && configApi.Url == null; i++)
                {
                    await Task.Delay(500);
                }
                var http = new HttpClient(new UiSessionHeaderHandler { InnerHandler = new HttpClientHandler { UseDefaultCredentials = true } })
                {
                    BaseAddress = new Uri(configApi.Url.Replace("localhost", "127.0.0.1") + "/")
                };
                var registry = host.Services.GetRequiredService<IRegistry>();
                var client = new SettingsConfigApiClient(http, registry, null);

                var read = await client.GetCoreSettingsAsync();
                Assert.Equal(3, read.LogMaxCount);
                Assert.Equal(9, read.ProxyPort);
                Assert.Equal(settings.IntuneTenants.Count, read.IntuneTenants.Count);

                read.LogMaxCount = 4;
                Assert.True((await client.SaveCoreSettingsAsync(read)).Success);
                Assert.Equal(4, settingsService.GetCoreSettings().LogMaxCount);
                Assert.Equal(9, settingsService.GetCoreSettings().ProxyPort);
                Assert.Equal(settings.IntuneTenants.Count, settingsService.GetCoreSettings().IntuneTenants.Count);
                Assert.Equal(4, (await client.GetCoreSettingsAsync()).LogMaxCount);

                // Without a licence the requested run fails, and the status page lists it.
                await new ServiceActionClient(http, registry, null).RunAsync(false);
                var status = new SyncStatusClient(http, registry, null);
                List<SyncRunInfoDto> failed = null;
                for (int i = 0; i < 120 && (failed == null || failed.Count == 0); i++)
                {
                    await Task.Delay(500);
                    failed = (await status.GetSyncStatusAsync()).FailedRuns;
                }
                Assert.Contains("the licence is not active", Assert.Single(failed).ErrorMessage);
            }
            finally
            {
                typeof(EvtaLor).GetMethod("OnStop", BindingFlags.Instance | BindingFlags.NonPublic).Invoke(service, null);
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
