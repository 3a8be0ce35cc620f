using System.IO;
using System.Runtime.CompilerServices;
using MsiReader;
using Xunit;

namespace AlroRex.Tests
{
    public class MsiFileTests
    {
        // Data/Property.msi was made by msitools' msibuild from a Property table (ProductCode, ProductVersion, Manufacturer).
        [Fact]
        public void ReadsTheProductCodeAndVersionOfAnInstallerPackage()
        {
            using (var msi = new MsiFile(Path.Combine(Path.GetDirectoryName(SourceFile()), "Data", "Property.msi")))
            {
                Assert.Equal("{11111111-2222-3333-4444-555555555555}", msi.ProductCode);
                Assert.Equal("1.2.3.4", msi.ProductVersion);
                Assert.Null(msi.GetProperty("UpgradeCode"));
            }
        }

        private static string SourceFile([CallerFilePath] string path = null) => path;
    }
}
