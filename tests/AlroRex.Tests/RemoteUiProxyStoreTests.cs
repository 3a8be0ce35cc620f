using System;
using System.IO;
using AlroRex.Settings;
using TallaLin.Implementations;
using TordeNia;
using Xunit;
using static PelbeFen.Enums;

namespace AlroRex.Tests
{
    public class RemoteUiProxyStoreTests
    {
        /// <summary>Reads the machine-wide proxy as another account: under Mono an account's own keys lie in its config folder.</summary>
        public sealed class OtherAccount : MarshalByRefObject
        {
            public string ReadPassword() => new RemoteUiProxyStore(new Registry(@"SOFTWARE\AlroRex.Tests")).Get().ProxyPassword;
        }

        [Fact]
        public void Proxy_password_saved_by_one_account_reads_back_for_another()
        {
            var store = new RemoteUiProxyStore(new Registry(@"SOFTWARE\AlroRex.Tests"));
            string configHome = Environment.GetEnvironmentVariable("XDG_CONFIG_HOME");
            AppDomain otherAccount = null;
            try
            {
                store.Save(new RemoteUiProxyConfiguration { ProxyMethod = ProxyMethods.ExpliciteProxyWithAuth, ProxyUrl = "proxy.example.test", ProxyPort = 8080, ProxyLogin = "proxyuser", ProxyPassword = "proxy-secret" });

                Environment.SetEnvironmentVariable("XDG_CONFIG_HOME", Path.Combine(Path.GetTempPath(), "OtherAccount_" + Guid.NewGuid().ToString("N")));
                otherAccount = AppDomain.CreateDomain("OtherAccount", null, AppDomain.CurrentDomain.SetupInformation);
                var reader = (OtherAccount)otherAccount.CreateInstanceAndUnwrap(typeof(OtherAccount).Assembly.FullName, typeof(OtherAccount).FullName);
                Assert.Equal("proxy-secret", reader.ReadPassword());
            }
            finally
            {
                Environment.SetEnvironmentVariable("XDG_CONFIG_HOME", configHome);
                if (otherAccount != null)
                    AppDomain.Unload(otherAccount);
                store.Clear();
            }
        }
    }
}
