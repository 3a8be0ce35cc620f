/*
 * Creates one logger per service name and caches it without regard to case. Each logger reads
 * settings through a callback, so a configuration reload reaches loggers that already exist.
 * Dispose calls the file sink's Flush, empties the cache and unsubscribes from change
 * notifications.
 */
using Microsoft.Extensions.Logging;
using System;
using System.Collections.Concurrent;
using Microsoft.Extensions.Options;

namespace velveren.Logger
{
    /// <summary>
    /// Provider that supports the <see cref="VelverenLogger"/>
    /// <see cref="ILogger"/>
    /// </summary>
    [ProviderAlias("VelverenLogger")]
    public sealed class VelverenLoggerProvider : ILoggerProvider
    {
        private readonly System.IDisposable _onChangeToken;
        private readonly ConcurrentDictionary<string, VelverenLogger> _loggers = new(StringComparer.OrdinalIgnoreCase);
        private VelverenLoggerConfiguration _currentConfig;

        public VelverenLoggerProvider(IOptionsMonitor<VelverenLoggerConfiguration> config)
        {
            _currentConfig = config.CurrentValue;
            // The subscription token is kept only so Dispose can end the change callbacks.
            _onChangeToken = config.OnChange(UpdateConfig => UpdateConfiguration(UpdateConfig));
        }
        
        public ILogger CreateLogger(string serviceName)
        {
            
            // Names that differ only in case get the first logger created. The lambda returns the
            // field each time it is called, so it sees later UpdateConfiguration values.
            return _loggers.GetOrAdd(serviceName, name => new VelverenLogger(name, () => _currentConfig));
        }

        public void Dispose()
        {
            VelverenLogFileSink.Flush();
            _loggers.Clear();
            _onChangeToken?.Dispose();
        }

        public void UpdateConfiguration(VelverenLoggerConfiguration newConfig)
        {
            _currentConfig = newConfig;
        }
    }
}
