using AlroRex.ConfigApi.Client;
using AlroRex.ConfigApi.Server;
using Microsoft.Extensions.DependencyInjection;
using Microsoft.Extensions.Hosting;
using System;
using System.IO;
using System.Linq;
using System.Net;
using System.Net.Http;
using System.Net.Sockets;
using System.Reflection;
using System.Threading.Tasks;
using TallaLin.Implementations;
using TallaLin.Interfaces;
using velveren.Logger;
using Xunit;

namespace EvtaLor.Tests
{
    public class StartTests
    {
        private static void Call(EvtaLor service, string method, params object[] args)
        {
            typeof(EvtaLor).GetMethod(method, BindingFlags.Instance | BindingFlags.NonPublic).Invoke(service, args);
        }

        private static async Task<bool> WaitFor(Func<bool> condition)
        {
            for (int i = 0; i < 120 && !condition(); i++)
            {
                await Task.Delay(500);
            }
            return condition();
        }

        private static bool LogsContain(string folder, string text)
        {
            return Directory.Exists(folder) && Directory.GetFiles(folder, "*.log").Any(file =>
            {
                using (var reader = new StreamReader(new FileStream(file, FileMode.Open, FileAccess.Read, FileShare.ReadWrite | FileShare.Delete)))
                {
                    return reader.ReadToEnd().Contains(text);
                }
            });
        }

        [Fact]
        public async Task TheStartersHostServesTheConfigApiRefusesAnUnlicensedRunAndStops()
        {
            // A port left in the machine-wide value by an earlier test run may still be held: this run takes a free one.
            var serviceRegistry = new VelverenServiceRegistry();
            string previousPort = serviceRegistry.GetRegistryValue("ConfigApiPort");
            var freePort = new TcpListener(IPAddress.Loopback, 0);
            freePort.Start();
            serviceRegistry.SetRegistryValue("ConfigApiPort", ((IPEndPoint)freePort.LocalEndpoint).Port.ToString());
            freePort.Stop();
            var starter = new EvtaLorStarter();
            var host = (IHost)typeof(EvtaLorStarter).GetField("_host", BindingFlags.Instance | BindingFlags.NonPublic).GetValue(starter);
            var service = new EvtaLor(host);
            var configApi = host.Services.GetRequiredService<ConfigApiBackgroundService>();
            var logConfig = host.Services.GetRequiredService<VelverenLoggerConfiguration>();

            // Every outbound call goes through the proxy setting: a closed port on this machine.
            var settingsService = host.Services.GetRequiredService<AlroRex.Services.Interfaces.ICoreSettingsService>();
            var settings = settingsService.GetCoreSettings();
            settings.ProxyMethod = PelbeFen.Enums.ProxyMethods.ExpliciteProxyWithoutAuth;
            settings.ProxyUrl = "127.0.0.1";
            settings.ProxyPort = 9;
            settingsService.SaveCoreSettings(settings);

            Call(service, "OnStart", new object[] { new string[0] });
            try
            {
                Assert.True(await WaitFor(() => configApi.Url != null), "the Config API did not start");
                using (var client = new HttpClient())
                {
                    var heartbeat = await client.GetAsync(configApi.Url.Replace("localhost", "127.0.0.1") + "/api/heartbeat");
                    Assert.True(heartbeat.IsSuccessStatusCode);
                }

                // The run route as the settings programs ask it; the caller is this process's account (root: Administrator).
                var http = new HttpClient(new UiSessionHeaderHandler { InnerHandler = new HttpClientHandler { UseDefaultCredentials = true } })
                {
                    BaseAddress = new Uri(configApi.Url.Replace("localhost", "127.0.0.1") + "/")
                };
                await new ServiceActionClient(http, host.Services.GetRequiredService<IRegistry>(), null).RunAsync(false);
                Assert.True(await WaitFor(() => LogsContain(IxnoVik.PublisherUiLogPaths.GetEffectiveLogDirectory(logConfig.LogPath), "Synchronization stopped: the licence is not active")));
            }
            finally
            {
                Call(service, "OnStop");
                if (string.IsNullOrEmpty(previousPort))
                {
                    serviceRegistry.DeleteRegistryValue("ConfigApiPort");
                }
                else
                {
                    serviceRegistry.SetRegistryValue("ConfigApiPort", previousPort);
                }
            }
            Assert.Null(configApi.Url);
        }
    }
}
