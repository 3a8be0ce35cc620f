/*
 * Sets up an HttpClientHandler's redirect behaviour and proxy: it uses a proxy from the factory
 * when one is produced, otherwise it sends default credentials to the default proxy.
 */
#region

using System.Net;
using System.Net.Http;
using AlroRex.Factories.Interfaces;
using AlroRex.Helpers;

#endregion

namespace AlroRex.Services;

public class ProxyfiedHttpMessageHandler : HttpClientHandler
{
    public ProxyfiedHttpMessageHandler(IFactory<IWebProxy> proxyFactory, bool allowAutoRedirect = true)
    {
        AllowAutoRedirect = allowAutoRedirect;

        var proxy = proxyFactory.CreateInstance();
        if (proxy != null)
        {
            Proxy = proxy;
        }
        else
        {
            DefaultProxyCredentials = CredentialCache.DefaultCredentials;
        }
    }
}
