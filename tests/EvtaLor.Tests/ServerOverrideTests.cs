using Microsoft.Win32;
using PelbeFen;
using TordeNia.Intune;
using Xunit;

namespace EvtaLor.Tests
{
    public class ServerOverrideTests
    {
        [Fact]
        public void LoopbackIntuneEndpoint_IsAllowedOnlyWhileTheRegistryValueIsSet()
        {
            const string url = "http://127.0.0.1:9/";
            using (var key = Registry.LocalMachine.CreateSubKey(Enums.REGISTRY_BASE_KEY))
            {
                key.DeleteValue(nameof(Enums.AllowLocalIntuneEndpoints), false);
                Assert.False(TenantAuth.IsAllowedEndpoint(url));
                key.SetValue(nameof(Enums.AllowLocalIntuneEndpoints), "1");
                try
                {
                    Assert.True(TenantAuth.IsAllowedEndpoint(url));
                }
                finally
                {
                    key.DeleteValue(nameof(Enums.AllowLocalIntuneEndpoints), false);
                }
            }
        }
    }
}
