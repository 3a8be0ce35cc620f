/*
 * Adapts the IdentityModel IIdentityLogger interface to an optional VelverenLogger, treating
 * entries as enabled only when a logger was supplied and has Information enabled, and writing
 * every entry's message at Debug level.
 */
using velveren.Logger;
using velveren.Logger.Extensions;
using Microsoft.IdentityModel.Abstractions;
using Microsoft.Extensions.Logging;

namespace AlroRex
{
    public class MicrosoftIdentityLogger : IIdentityLogger
    {
        private readonly VelverenLogger _logger;

        public EventLogLevel MinLogLevel { get; } = EventLogLevel.Verbose;

        public MicrosoftIdentityLogger(VelverenLogger logger = null)
        {
            _logger = logger;
        }

        public bool IsEnabled(EventLogLevel eventLogLevel)
        {
            // MinLogLevel is Verbose, the highest EventLogLevel value, so the level comparison
            // passes for every level and only the two logger checks decide the result.
            return _logger != null && _logger.IsEnabled(LogLevel.Information) && eventLogLevel <= MinLogLevel;
        }

        public void Log(LogEntry entry)
        {
            _logger?.LogDebug(entry.Message);
        }
    }
}
