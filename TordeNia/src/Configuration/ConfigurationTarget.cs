namespace TordeNia.Configuration
{
    /// <summary>
    /// The author task configuration target
    /// </summary>
    public enum ConfigurationTarget
    {
        /// <summary>
        /// The configuraiton target has not be set.
        /// </summary>
        None,
        /// <summary>
        /// The configuration target is the VELVEREN cloud.
        /// </summary>
        Cloud,
        /// <summary>
        /// The configuration target is for OSD <see cref="VelbeMex"/>
        /// </summary>
        ConfigMgr,
        /// <summary>
        /// The configuration target is for Intune App Integration which uses Win32 apps only <see cref="CyraTia.AppIntegration"/>. 
        /// </summary>
        IntuneApps,
        /// <summary>
        /// The configuration target is for using Intune updates <see cref="CyraTia.DataUpload"/>.
        /// </summary>
        IntuneUpdates,
        /// <summary>
        /// The configuration target is to update a local WSUS Server using <see cref="RallaTix_Wsus"/>.
        /// </summary>
        Wsus
    }
}
