using System;
using System.Reflection;
using System.Text.RegularExpressions;
using System.Threading;
using AlroRex.Services.Interfaces;
using AlroRex.Settings;
using Microsoft.UpdateServices.Administration;
using NSubstitute;
using TordeNia;
using TordeNia.Intune;
using Xunit;
using static PelbeFen.Enums;

namespace NorviNor.Tests
{
    public class DetectionScriptTests
    {
        [Fact]
        public void IntuneDetectionScriptHasEveryPlaceholderFilled()
        {
            var sdp = new SoftwareDistributionPackage { PackageId = Guid.NewGuid(), Title = "Tool 1.2.3", VendorName = "Vendor" };
            sdp.InstallableItems.Add(new CommandLineItem { Id = Guid.NewGuid(), CommandLineExecutableName = "setup.exe" });
            var pattern = new SearchPattern { Vendor = "Vendor", Product = "Tool", SqlSearchInclude = "Tool%", SystemComponent = 0 };
            pattern.RegKeyDetection.Add(new RegistryDetection(@"SOFTWARE\Tool", "Version", "1", true, null, null));
            var info = new PowershellDetectionScriptInfo(new Package(sdp, pattern, PackageSource.VELVEREN), Substitute.For<IApplicableArchitectureService>());
            var tenant = new Tenant();
            var synchronizer = new TenantSynchronizer(tenant, new CoreSettings(), new TenantPackagesToProcess(tenant), new TenantEncryptionInfo(tenant.Id), null,
                null, null, null, null, null, null, null, null, null, null, null, CancellationToken.None);

            var script = (string)typeof(TenantSynchronizer).GetMethod("CreatePowerShellIntuneScript", BindingFlags.Instance | BindingFlags.NonPublic)
                .Invoke(synchronizer, new object[] { info, "Detection.log" });

            Assert.DoesNotMatch(new Regex("<[A-Za-z0-9]+>"), script);
            Assert.Contains("$appToFind = 'Tool*'", script);
            Assert.Contains("Write-Output 'Detected'", script);
        }
    }
}
