using System.Linq;
using System.Xml.Linq;
using AlroRex.Factories;
using AlroRex.Intune;
using AlroRex.Utilities;
using Xunit;
using static PelbeFen.Enums;

namespace AlroRex.Tests
{
    public class IntuneRolesAndWinGetCatalogTests
    {
        [Fact]
        public void RoleValidator_ChecksGrantedRolesAgainstTheSubscriptionLevel()
        {
            var detected = new[] { "DeviceManagementApps.ReadWrite.All", "DeviceManagementManagedDevices.ReadWrite.All", "Directory.Read.All" };

            var states = IntuneRoleValidator.Validate(detected, FeatureLevel.SupporterPlusPMENP, false).ToList();

            // This level needs no configuration scope; a write scope satisfies its read permission but is flagged.
            Assert.DoesNotContain(states, s => s.RoleName == "DeviceManagementConfiguration.Read.All");
            Assert.True(states.Single(s => s.RoleName == "DeviceManagementApps.ReadWrite.All").IsPresent);
            Assert.False(states.Single(s => s.RoleName == "DeviceManagementRBAC.Read.All").IsPresent);
            var over = states.Single(s => s.IsOverPrivileged);
            Assert.Equal("DeviceManagementManagedDevices.ReadWrite.All", over.RoleName);
            Assert.Equal("DeviceManagementManagedDevices.Read.All", over.RecommendedRole);
            Assert.True(states.Single(s => s.RoleName == "Directory.Read.All").IsUnneeded);

            // The full set of the MSP levels asks for the configuration scope as well.
            Assert.Contains(IntuneRoleValidator.Validate(detected, FeatureLevel.SupporterPlusMSPP, false),
                s => s.RoleName == "DeviceManagementConfiguration.Read.All" && !s.IsPresent);
        }

        [Fact]
        public void WinGetProduct_TakesItsArchitectureFromTheName()
        {
            var x64 = SupportedProductHandler.GetProduct(new WinGetVendorFactory(),
                XElement.Parse("<Product name=\"Tool (win/x64/exe)\"><InstallerType>MsiCustom</InstallerType></Product>"));
            var arm = SupportedProductHandler.GetProduct(new WinGetVendorFactory(),
                XElement.Parse("<Product name=\"Tool (win/ARM/exe)\"><InstallerType>MSI</InstallerType></Product>"));

            Assert.Equal(ApplicationRequirementArchitecture.X64CX64 | ApplicationRequirementArchitecture.X64Arm64Ex, x64.ApplicableArchitectures.SupportedArchitectures);
            Assert.False(x64.ArmProduct);
            Assert.True(x64.SupportsLogging);
            Assert.Equal(ApplicationRequirementArchitecture.ARM64, arm.ApplicableArchitectures.SupportedArchitectures);
            Assert.True(arm.ArmProduct);
            Assert.True(arm.CanBeUninstalled);
            Assert.Equal(ApplicationRequirementArchitecture.None, SupportedProductHandler.InferWinGetProductArchitecture(""));
        }
    }
}
