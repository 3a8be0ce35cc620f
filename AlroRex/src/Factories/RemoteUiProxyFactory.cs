/*
 * Builds the proxy for the remote UI connection from the configuration read from the remote UI
 * proxy store on each CreateInstance call. GetProxy returns null for the no-proxy method. For any
 * other method it returns a WebProxy on the normalized host and configured port. The authenticated
 * method sends the stored login, and every other method uses default credentials. If building the
 * WebProxy fails, the failure is logged and null is returned.
 */
using velveren.Logger;
using velveren.Logger.Extensions;
using AlroRex.Settings;
using System;
using System.Net;
using AlroRex.Net;
using static PelbeFen.Enums;
using TordeNia;

namespace AlroRex.Factories
{
    public interface IRemoteUiProxyFactory : Interfaces.IFactory<IWebProxy>
    {
    }

    public class RemoteUiProxyFactory : Factory<IWebProxy>, IRemoteUiProxyFactory
    {
        private readonly IRemoteUiProxyStore _store;
        private readonly VelverenLogger _logger;
        public RemoteUiProxyFactory(IServiceProvider serviceProvider, IRemoteUiProxyStore store, ILoggerFactory loggerFactory = null)
            : base(serviceProvider)
        {
            _store = store;
            _logger = loggerFactory?.CreateInstance("RemoteUiProxyFactory");
        }

        public override IWebProxy CreateInstance()
        {
            return GetProxy(_store.Get());
        }

        IWebProxy GetProxy(RemoteUiProxyConfiguration configuration)
        {
            try
            {
                // ProxyMethods.NoProxy returns null, which callers take to mean no proxy.
                if (configuration.ProxyMethod == ProxyMethods.NoProxy)
                {
                    _logger?.LogDebug($"No Remote UI proxy will be used");
                    return null;
                }

                // If host normalization or the WebProxy constructor throws, the catch below logs
                // the address and port, and the method then returns null.
                string proxyUrl = NetUtil.NormalizeProxyHost(configuration.ProxyUrl);

                WebProxy proxy = new WebProxy(proxyUrl, configuration.ProxyPort);
                // Only ExpliciteProxyWithAuth sends the stored login; any method other than NoProxy falls to
                // the default-credential branch.
                if (configuration.ProxyMethod == ProxyMethods.ExpliciteProxyWithAuth)
                {
                    _logger?.LogDebug($"Remote UI proxy with Auth will be used");
                    // Default credentials are turned off before the explicit ones are set, so the
                    // proxy sends only the stored login and password.
                    proxy.UseDefaultCredentials = false;
                    proxy.Credentials = new NetworkCredential(configuration.ProxyLogin, configuration.ProxyPassword);
                }
                else // Default case is NoAuth
                {
                    _logger?.LogDebug($"Remote UI proxy without Auth will be used");
                    proxy.UseDefaultCredentials = true;
                }

                return proxy;
            }
            catch (Exception ex)
            {
                // The logger may be null because its factory is optional, so both calls are
                // null-conditional. After the catch runs, control falls through to the final
                // return null.
                _logger?.LogException($"while building Remote UI proxy from: [{configuration.ProxyUrl}]:[{configuration.ProxyPort}]", ex);
                _logger?.LogError("The configured Remote UI proxy could not be used, so the connection to the Publishing Service will be attempted without a proxy. Verify the proxy address and port in the Remote Service Connection Setup dialog.");
            }

            return null;
        }

    }
}
