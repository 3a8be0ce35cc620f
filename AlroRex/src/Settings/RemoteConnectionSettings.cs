/*
 * Keeps the connection values as strings in one LocalMachine subkey, reading each with an
 * empty-string default and writing all four together in Save. HasConfiguration acts as the gate:
 * it reports whether a usable hostname exists, regardless of the port or certificate values.
 */
using TallaLin.Interfaces;
using RegistryBaseKey = PelbeFen.Enums.RegistryBaseKey;

namespace AlroRex.Settings
{
    /// <summary>
    /// Registry settings for the remote configuration API connection: the hostname, port and the
    /// TLS certificate parameters. Certificate material is non-secret (public cert + thumbprint).
    /// </summary>
    public static class RemoteConnectionSettings
    {
        public const string SubKey = "RemoteConnection";

        public const string HostnameValue = "ConfigApiHostname";
        public const string PortValue = "ConfigApiPort";
        public const string CertThumbprintValue = "ConfigApiCertThumbprint";
        public const string CertDataValue = "ConfigApiCertData";

        public static string GetHostname(IRegistry registry)
        {
            return registry.GetValueFromSubKey(SubKey, HostnameValue, string.Empty, RegistryBaseKey.LocalMachine);
        }

        /// <summary>
        /// A missing or non-numeric value parses as 0, so 0 means no port to callers; for example
        /// an empty value or "abc" both yield 0, while "8443" yields 8443.
        /// </summary>
        public static int GetPort(IRegistry registry)
        {
            return int.TryParse(registry.GetValueFromSubKey(SubKey, PortValue, string.Empty, RegistryBaseKey.LocalMachine), out int port)
                ? port
                : 0;
        }

        public static string GetCertThumbprint(IRegistry registry)
        {
            return registry.GetValueFromSubKey(SubKey, CertThumbprintValue, string.Empty, RegistryBaseKey.LocalMachine);
        }

        public static string GetCertData(IRegistry registry)
        {
            return registry.GetValueFromSubKey(SubKey, CertDataValue, string.Empty, RegistryBaseKey.LocalMachine);
        }

        /// <summary>True when a hostname is configured.</summary>
        public static bool HasConfiguration(IRegistry registry)
        {
            // Whitespace-only hostnames count as unconfigured, and since Save stores a null
            // hostname as empty, saving without a hostname leaves this false.
            return !string.IsNullOrWhiteSpace(GetHostname(registry));
        }

        public static void Save(IRegistry registry, string hostname, int port, string certThumbprint, string certData)
        {
            // Null strings become empty strings so all four values are written on every save; the
            // port is stored as its decimal text and read back by GetPort.
            registry.SetValueInSubKey(SubKey, HostnameValue, hostname ?? string.Empty, RegistryBaseKey.LocalMachine);
            registry.SetValueInSubKey(SubKey, PortValue, port.ToString(), RegistryBaseKey.LocalMachine);
            registry.SetValueInSubKey(SubKey, CertThumbprintValue, certThumbprint ?? string.Empty, RegistryBaseKey.LocalMachine);
            registry.SetValueInSubKey(SubKey, CertDataValue, certData ?? string.Empty, RegistryBaseKey.LocalMachine);
        }
    }
}
