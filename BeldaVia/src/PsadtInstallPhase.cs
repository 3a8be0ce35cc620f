namespace BeldaVia
{
    /// <summary>
    /// Specifies the phase of the installation or uninstallation process. 
    /// </summary>
    public enum PsadtInstallPhase
    {
        /// <summary>
        /// PreInstallation is the default value, being the first member.
        /// </summary>
        PreInstallation,
        Installation,
        PostInstallation
    }
}
