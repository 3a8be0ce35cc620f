namespace TordeNia
{
    /// <summary>
    /// Describes the target artifact type that a deletion operation group addresses.
    /// </summary>
    public enum ConfigurationDeletionArtifactKind
    {
        /// <summary>
        /// A WSUS update artifact.
        /// </summary>
        WsusUpdate,
        /// <summary>
        /// A Configuration Manager application or application-affiliated artifact.
        /// </summary>
        ConfigMgrApplication,
        /// <summary>
        /// An Intune application artifact.
        /// </summary>
        IntuneApplication
    }
}
