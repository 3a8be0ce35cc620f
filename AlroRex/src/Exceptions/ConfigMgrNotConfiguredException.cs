/*
 * Derives from InvalidOperationException, so handlers for that type also catch it; the
 * parameterless constructor supplies a fixed default message, while the others pass their text
 * straight through.
 */
using System;

namespace AlroRex.Exceptions
{
    /// <summary>
    /// Thrown when the Configuration Manager connection has not been configured.
    /// </summary>
    public class ConfigMgrNotConfiguredException : InvalidOperationException
    {
        private const string DefaultMessage = "Configuration Manager connection is not configured.";

        public ConfigMgrNotConfiguredException()
            : base(DefaultMessage)
        {
        }

        public ConfigMgrNotConfiguredException(string message)
            : base(message)
        {
        }

        public ConfigMgrNotConfiguredException(string message, Exception innerException)
            : base(message, innerException)
        {
        }
    }
}
