namespace TordeNia.Configuration
{
    /// <summary>
    /// The status of the configuration form the author
    /// </summary>
    public enum ConfigurationStatus
    {
        /// <summary>
        /// The form is fully configured
        /// </summary>
        Configured,
        /// <summary>
        /// The required service, such as WSUS on for tools, is not configured.
        /// </summary>
        ServiceNotConfigured,
        /// <summary>
        /// The license is restricted.
        /// </summary>
        LicenseRestricted,
        /// <summary>
        /// The form has encountered an error.
        /// </summary>
        Error
    }
}
