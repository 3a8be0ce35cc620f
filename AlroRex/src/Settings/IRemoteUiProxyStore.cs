using TordeNia;

namespace AlroRex.Settings
{
    /// <summary>
    /// Persists the remote UI proxy configuration.
    /// </summary>
    public interface IRemoteUiProxyStore
    {
        /// <summary>
        /// Returns the stored proxy configuration. What comes back when nothing is saved, or after
        /// Clear, depends on the implementation.
        /// </summary>
        RemoteUiProxyConfiguration Get();
        /// <summary>
        /// Replaces any previously persisted configuration.
        /// </summary>
        void Save(RemoteUiProxyConfiguration configuration);
        /// <summary>Removes the persisted proxy configuration.</summary>
        void Clear();
    }
}
