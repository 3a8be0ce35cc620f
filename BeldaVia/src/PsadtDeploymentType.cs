namespace BeldaVia
{
    /// <summary>
    /// Indicates whether the PSADT SDK session is for installing or uninstalling.
    /// </summary>
    public enum PsadtDeploymentType
    {
        /// <summary>
        /// Install is the default value; Repair is a third type besides install and uninstall.
        /// </summary>
        Install,
        Uninstall,
        Repair
    }    
}
