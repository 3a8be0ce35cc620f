using static PelbeFen.Enums;

namespace TordeNia
{
    /// <summary>
    /// Proxy settings for the remote UI host.
    /// </summary>
    public class RemoteUiProxyConfiguration
    {
        /// <summary>
        /// Mirrors ProxyConfiguration field for field, but belongs to the remote UI host.
        /// </summary>
        public ProxyMethods ProxyMethod { get; set; }
        public string ProxyUrl { get; set; }
        public int ProxyPort { get; set; }
        public string ProxyLogin { get; set; }
        public string ProxyPassword { get; set; }
    }
}
