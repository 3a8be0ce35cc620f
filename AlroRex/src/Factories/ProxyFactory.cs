/*
 * Builds a web proxy from the proxy configuration read through the core settings service. The
 * configuration and the optional logger are passed to NetUtil.GetProxy. If reading the
 * configuration throws, the exception is logged and null is returned instead of a proxy.
 */
using System;
using System.Net;
using velveren.Logger;
using velveren.Logger.Extensions;
using AlroRex.Net;
using AlroRex.Services.Interfaces;
using TordeNia;

namespace AlroRex.Factories
{
    public class ProxyFactory : Factory<IWebProxy>
    {
        private readonly ICoreSettingsService _coreSettingsService;
        private readonly VelverenLogger _logger;

        public ProxyFactory(IServiceProvider serviceProvider, ICoreSettingsService coreSettingsService, ILoggerFactory loggerFactory = null)
            : base(serviceProvider)
        {
            _coreSettingsService = coreSettingsService;
            // The logger factory parameter defaults to null, which leaves _logger null, so every
            // log call in this class uses the null-conditional operator.
            _logger = loggerFactory?.CreateInstance("ProxyFactory");
        }

        public override IWebProxy CreateInstance()
        {
            ProxyConfiguration proxyConfiguration;

            try
            {
                proxyConfiguration = _coreSettingsService.GetProxyConfiguration();
            }
            catch (Exception ex)
            {
                _logger?.LogException(
                    $"while getting proxy configuration; continuing without an explicit proxy",
                    ex);
                return null;
            }

            return NetUtil.GetProxy(proxyConfiguration, _logger);
        }
    }
}
