using System;
using System.Collections.Generic;
using System.Linq;
using System.Threading;
using System.Threading.Tasks;
using AlroRex.Notifications;
using AlroRex.Repositories.Interfaces;
using AlroRex.Settings;
using CyraTia;
using NSubstitute;
using TordeNia;
using TordeNia.Intune;
using Xunit;
using static PelbeFen.Enums;

namespace NorviNor.Tests
{
    public class TenantSynchronizerTests
    {
        [Fact]
        public async Task TenantRunHandedOutByTheFactoryRecordsTheEntraTenantAndWarnsOfAnExpiringSecret()
        {
            var entraId = Guid.NewGuid();
            var intune = Substitute.For<IIntuneRepository>();
            intune.GetEntraTenantId().Returns(entraId.ToString());
            intune.GetApplicationListAsync(Arg.Any<string>()).Returns(Task.FromResult(new List<Win32LoBApp>()));
            intune.GetRegisteredApplication().Returns(Task.FromResult(new RegisteredApplication
            {
                passwordCredentials = new[] { new Passwordcredential { hint = "abc", displayName = "sync", endDateTime = DateTime.UtcNow.AddDays(10) } }
            }));
            var tenant = new Tenant { AuthenticationSettings = new TenantAuth { ApplicationSecret = "abc-secret", FriendlyName = "Contoso" } };
            var settings = new CoreSettings();
            using (var notifier = new Notificator(settings, null))
            {
                var synchronizer = new TenantSynchronizer(tenant, settings, new TenantPackagesToProcess(tenant), new TenantEncryptionInfo(tenant.Id), notifier,
                    intune, null, null, null, null, null, null, null, null, null, null, CancellationToken.None);

                var job = new TenantSynchronizerFactory(new List<TenantSynchronizer> { synchronizer }).NewJob(null, null);
                await job.Execute(null);

                await intune.Received().Connect(tenant.Id);
                Assert.Equal(entraId, synchronizer.Result.AzureTenantId);
                Assert.Null(synchronizer.Result.LastIntuneUpdatesErrorMessage);
                var warning = Assert.Single(notifier.GetItems(TaskKind.IntuneAuthenicationMethodNearExpiration, PublishingResult.Warning));
                Assert.Contains("Contoso: Your AppSecret [sync] will expire", warning.ErrorMessage);
            }
        }

        [Fact]
        public void SupersededAppsBeyondTheRetentionAreDeletedOldestFirst()
        {
            var apps = Enumerable.Range(1, 5).Select(day => new Win32LoBApp { id = "app" + day, displayName = "App " + day, createdDateTime = new DateTime(2024, 1, day) }).ToList();

            var deleted = TenantSynchronizer.ResolveSupersededAppsToDelete(2, apps, "app5", "App", ProductType.IntuneUpdate);
            var deletedWithoutRetention = TenantSynchronizer.ResolveSupersededAppsToDelete(0, apps, "app5", "App", ProductType.IntuneApp);

            Assert.Equal(new[] { "app3", "app2", "app1" }, deleted.Select(app => app.id));
            Assert.DoesNotContain(deletedWithoutRetention, app => app.id == "app5");
            Assert.Equal(4, deletedWithoutRetention.Count);
            Assert.Throws<ArgumentOutOfRangeException>(() => TenantSynchronizer.ResolveSupersededAppsToDelete(11, apps, "app5", "App", ProductType.IntuneApp));
            Assert.Throws<ArgumentOutOfRangeException>(() => TenantSynchronizer.ResolveSupersededAppsToDelete(2, apps, "app5", "App", ProductType.WsusUpdate));
        }
    }
}
