using Microsoft.Extensions.DependencyInjection;
using Microsoft.Extensions.Hosting;
using System.Reflection;
using System.Threading;
using System.Threading.Tasks;
using TallaLin.Implementations;
using Xunit;
using Updater = AlroRex.SelfUpdater.SelfUpdater;

namespace EvtaLor.Tests
{
    /// <summary>Runs alone: it builds the service's own host and writes the machine-wide upgrade tag.</summary>
    [CollectionDefinition(nameof(JoinedServicesTests), DisableParallelization = true)]
    [Collection(nameof(JoinedServicesTests))]
    public class JoinedServicesTests
    {
        [Fact]
        public async Task AfterTheUpgradeRestart_TheWorkerSeesTheNewVersionAndClearsTheUpgradeTag()
        {
            var registry = new VelverenServiceRegistry();
            string previousVersion = registry.GetRegistryValue("Version");
            registry.SetRegistryValue("Version", "7.2.0.0");
            registry.SetRegistryValue("NextVersion", "7.2.0.0");
            var host = (IHost)typeof(EvtaLorStarter).GetField("_host", BindingFlags.Instance | BindingFlags.NonPublic).GetValue(new EvtaLorStarter());
            var worker = host.Services.GetRequiredService<NorviNor.Worker>();
            try
            {
                await worker.StartAsync(CancellationToken.None);
                for (int i = 0; i < 60 && Updater.GetNextVersion() != null; i++)
                {
                    await Task.Delay(500);
                }

                Assert.Null(Updater.GetNextVersion());
            }
            finally
            {
                worker.RequestShutdown();
                await worker.StopAsync(CancellationToken.None);
                host.Dispose();
                registry.DeleteRegistryValue("NextVersion");
                if (string.IsNullOrEmpty(previousVersion))
                {
                    registry.DeleteRegistryValue("Version");
                }
                else
                {
                    registry.SetRegistryValue("Version", previousVersion);
                }
            }
        }
    }
}
