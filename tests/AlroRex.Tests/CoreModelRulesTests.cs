using System;
using System.Linq;
using System.Threading;
using Microsoft.UpdateServices.Administration;
using TallaLin.Implementations;
using TordeNia;
using TordeNia.Intune;
using TorriLor;
using Xunit;
using static PelbeFen.Enums;
using ReturnCode = Microsoft.UpdateServices.Administration.ReturnCode;

namespace AlroRex.Tests
{
    // Rules of TordeNia, TallaLin and TorriLor that the publishing jobs rest on.
    public class CoreModelRulesTests
    {
        private static SoftwareDistributionPackage ExePackage(params (int code, InstallationResult result, bool reboot)[] codes)
        {
            var item = new CommandLineItem();
            foreach (var c in codes)
            {
                item.ReturnCodes.Add(new ReturnCode { ReturnCodeValue = c.code, InstallationResult = c.result, IsRebootRequired = c.reboot });
            }
            var sdp = new SoftwareDistributionPackage();
            sdp.InstallableItems.Add(item);
            return sdp;
        }

        [Fact]
        public void CatalogReturnCodes_MergeIntoPlatformDefaultsExceptForWsusUpdates()
        {
            var sdp = ExePackage((3010, InstallationResult.Failed, false), (1618, InstallationResult.Failed, false), (2, InstallationResult.Failed, false));

            var merged = CatalogReturnCodes.GetForProductType(sdp, ProductType.ConfigMgrApp);
            Assert.Equal(new int?[] { 0, 1707, 3010, 1641, 1618, 2 }, merged.Select(e => e.Code).ToArray());
            Assert.Equal(new[] { ReturnCodeType.Success, ReturnCodeType.Success, ReturnCodeType.SoftReboot, ReturnCodeType.HardReboot, ReturnCodeType.Retry, ReturnCodeType.Failed },
                merged.Select(e => e.Type).ToArray());

            var asIs = CatalogReturnCodes.GetForProductType(sdp, ProductType.WsusUpdate);
            Assert.Equal(new int?[] { 0, 1641, 3010, 1618, 2 }, asIs.Select(e => e.Code).ToArray());
            Assert.Empty(CatalogReturnCodes.GetForProductType(sdp, ProductType.ConfigMgrWinGetApp));
        }

        [Fact]
        public void WsusReturnCodes_RoundTripOnlyWhereTheCodeTellsTheTypeApart()
        {
            Assert.Equal(ReturnCodeType.HardReboot, SoftwareDistributionPackageExtension.ToWsusReturnCode(1641, ReturnCodeType.HardReboot).ToReturnCodeType());
            Assert.Equal(ReturnCodeType.SoftReboot, SoftwareDistributionPackageExtension.ToWsusReturnCode(5, ReturnCodeType.HardReboot).ToReturnCodeType());
            Assert.Equal(ReturnCodeType.Retry, SoftwareDistributionPackageExtension.ToWsusReturnCode(1618, ReturnCodeType.Retry).ToReturnCodeType());
            Assert.Equal(ReturnCodeType.Failed, SoftwareDistributionPackageExtension.ToWsusReturnCode(7, ReturnCodeType.Retry).ToReturnCodeType());
        }

        [Fact]
        public void Product_CloneOwnsItsListsAndMatchesAChangedRule()
        {
            var product = new TordeNia.Product("Widget", "Widget%", string.Empty);
            Assert.True(product.Matches("Widget 2"));

            var clone = product.Clone();
            clone.IncludeRule = "Gadget%";
            clone.DependencyIds.Add(Guid.NewGuid());

            Assert.False(clone.Matches("Widget 2"));
            Assert.True(product.Matches("Widget 2"));
            Assert.Empty(product.DependencyIds);
        }

        [Fact]
        public void ServiceAction_StopSwitchIsReadBack()
        {
            var written = new TordeNia.ServiceAction("stop", "My Svc").GetCommandLineFormattedAction();

            Assert.Equal("\"/service=Stop|My Svc\"", written);
            Assert.Equal(TordeNia.ServiceAction.ServiceOperation.Shutdown, new TordeNia.ServiceAction(written.Trim('"').Substring("/service=".Length)).Operation);
        }

        [Fact]
        public void Releases_HighestAllowedChannelWinsAndRingsChainTheirDelays()
        {
            var releases = new AvailableReleases
            {
                ProductionVersionNumber = new Version(1, 0),
                PreviewVersionNumber = new Version(1, 1),
                PrivatePreviewVersionNumber = new Version(1, 2),
                InternalPreviewVersionNumber = new Version(1, 1, 5),
            };
            Assert.Equal(ReleaseType.Production, releases.GetGreaterRelease(false, false));
            Assert.Equal(ReleaseType.Preview, releases.GetGreaterRelease(true, false));
            Assert.Equal(ReleaseType.InternalPreview, releases.GetGreaterRelease(true, true));
            Assert.Equal(new Version(1, 2), releases.GetGreaterVersionNumber(true, true, true));

            releases.Rings[0] = 3;
            releases.Rings[1] = 7;
            Assert.Equal(4, releases.GetMinDelay(1));
            Assert.Equal(0, releases.GetMinDelay(2));
        }

        [Fact]
        public void SelfUpgrade_OnlyProductionPastTheMinimumVersionIsDelayed()
        {
            var delayed = new SelfUpgradeStrategy(ReleaseType.Production, new Version(2, 0), new Version(1, 0), 2, 5);
            Assert.Equal(SelfUpgradePolicy.Delayed, delayed.Policy);
            Assert.InRange(delayed.Delay, 2, 5);

            Assert.Equal(SelfUpgradePolicy.Immediately, new SelfUpgradeStrategy(ReleaseType.Preview, new Version(2, 0), new Version(1, 0), 2, 5).Policy);
            Assert.Equal(SelfUpgradePolicy.Immediately, new SelfUpgradeStrategy(ReleaseType.Production, new Version(0, 9), new Version(1, 0), 2, 5).Policy);
        }

        [Fact]
        public void AssignmentClean_ClearsTheFieldsTheIntentCannotUseAndMaterializesOffsets()
        {
            var available = new MobileAppAssignment
            {
                intent = MobileAppAssignment.installIntent.available,
                settings = new mobileAppAssignmentSettings
                {
                    installTimeSettings = new mobileAppAssignmentSettingsInstallTimeSettings
                    {
                        startDateOffset = 2,
                        startTimeOffset = new DateTime(2000, 1, 1, 8, 30, 0, DateTimeKind.Utc),
                        deadlineDateOffset = 5,
                        deadlineDateTime = DateTime.UtcNow,
                    },
                },
            };
            available.Clean(materializeOffsets: true);
            var times = available.settings.installTimeSettings;
            Assert.Null(times.deadlineDateOffset);
            Assert.Null(times.deadlineDateTime);
            Assert.Equal(DateTime.UtcNow.Date.AddDays(2).AddHours(8.5), times.startDateTime);

            var excluded = new MobileAppAssignment
            {
                settings = new mobileAppAssignmentSettings(),
                target = new deviceAndAppManagementAssignmentTarget { TargetType = deviceAndAppManagementAssignmentTarget.GroupType.ExcludedGroup },
            };
            excluded.Clean();
            Assert.Null(excluded.settings);
        }

        [Fact]
        public void TenantClone_EditsToTheClonesSelectionsLeaveTheOriginal()
        {
            var tenant = new Tenant();
            tenant.EnabledWinGetApplications.Add(new SearchPattern { Product = "Product 1" });

            var clone = tenant.Clone();
            clone.EnabledWinGetApplications.Clear();
            clone.EnabledCustomUpdates.Add(new SearchPattern { Product = "Product 2" });

            Assert.Single(tenant.EnabledWinGetApplications);
            Assert.Empty(tenant.EnabledCustomUpdates);
        }

        [Fact]
        public void LockProvider_TimesOutWhileAnotherThreadHoldsTheWriteLock()
        {
            using var provider = new ReaderWriterLockSlimProvider<CoreModelRulesTests>(timeout: 50);
            using var held = new ManualResetEventSlim();
            using var release = new ManualResetEventSlim();
            var writer = new Thread(() =>
            {
                using (provider.EnterWriteLock())
                {
                    held.Set();
                    release.Wait();
                }
            });
            writer.Start();
            held.Wait();
            Assert.Throws<TimeoutException>(() => provider.EnterReadLock());
            release.Set();
            writer.Join();
            using (provider.EnterReadLock())
            {
            }
        }

        [Fact]
        public void MutexProvider_HoldsTheNamedMutexUntilDisposed()
        {
            var name = "MutexProviderTest-" + Guid.NewGuid();
            Mutex other;
            // A thread of its own: a pool task waited on at once may run inline on the owning thread.
            bool FreeForAnotherThread()
            {
                bool got = false;
                var thread = new Thread(() => { got = other.WaitOne(0); if (got) other.ReleaseMutex(); });
                thread.Start();
                thread.Join();
                return got;
            }

            using (new MutexProvider(name, 1000))
            {
                other = Mutex.OpenExisting(name);
                Assert.False(FreeForAnotherThread());
            }
            Assert.True(FreeForAnotherThread());

            // Now the mutex already exists when the provider opens it.
            using (new MutexProvider(name, 1000))
            {
                Assert.False(FreeForAnotherThread());
            }
            Assert.True(FreeForAnotherThread());
            other.Dispose();
        }

        [Fact]
        public void ExtractReleaseNumber_TakesTheLongestVersionAndRejectsNoise()
        {
            Assert.Equal("10.2.3.4", "App 1.2 (10.2.3.4) x64".ExtractReleaseNumber());
            Assert.Equal(string.Empty, "No version here".ExtractReleaseNumber());
            Assert.Equal(string.Empty, ((string)null).ExtractReleaseNumber());
        }
    }
}
