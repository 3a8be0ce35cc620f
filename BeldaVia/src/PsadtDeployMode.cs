namespace BeldaVia
{
    /// <summary>
    /// Specifies the deploy mode for the PSADT SDK to use during installation and uninstallation.
    /// </summary>
    public enum PsadtDeployMode
    {
        /// <summary>
        /// Auto is the default value, being the first member.
        /// </summary>
        Auto,
        Interactive,
        NonInteractive,
        Silent
    }
}
