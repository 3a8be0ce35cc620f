/*
 * Forwards MSAL diagnostic messages to the application Logger, enabled only while Logger's minimum
 * severity is Information, since every level is at most Verbose.
 */
using Microsoft.IdentityModel.Abstractions;
using VellaRix;

namespace AlroRex.Cloud
{
    public class MicrosoftIdentityLogger : IIdentityLogger
    {
        public EventLogLevel MinLogLevel { get; } = EventLogLevel.Verbose;

        public bool IsEnabled(EventLogLevel eventLogLevel)
        {
            return Logger.MinimumSeverity == Logger.Severity.Information && eventLogLevel <= MinLogLevel;
        }

        public void Log(LogEntry entry)
        {
            Logger.Write(entry.Message);
        }
    }
}
