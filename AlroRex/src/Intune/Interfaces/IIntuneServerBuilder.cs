using AlroRex.Settings;
using System.Net;

namespace AlroRex.Intune.Interfaces
{
    /// <summary>
    /// Builds an IntuneServer from optional proxies and settings; the With methods return the
    /// concrete IntuneServerBuilder, so chained calls leave this interface after the first call.
    /// </summary>
    public interface IIntuneServerBuilder
    {
        /// <summary>
        /// Build an <see cref="IntuneServer"/> with the content upload capability.
        /// </summary>
        /// <param name="connect">True to connect to the server, false to leave the connection open for custom connecting.</param>
        /// <returns>A new <see cref="IntuneServer"/> instance.</returns>
        IntuneServer BuildWithContentUploadCapability(bool connect = true);

        /// <summary>
        /// Build an <see cref="IntuneServer"/> without the content upload capability.
        /// </summary>
        /// <param name="connect">True to connect to the server, false to leave the connection open for custom connecting.</param>
        /// <returns>A new <see cref="IntuneServer"/> instance.</returns>
        IntuneServer BuildWithoutContentUploadCapability(bool connect = true);

        /// <summary>
        /// Set the optional proxy to use when downloading or uploading content via HttpWebRequest.
        /// </summary>
        /// <param name="internetProxy">The proxy to use.</param>
        /// <returns>This instance.</returns>
        IntuneServerBuilder WithInternetProxy(IWebProxy internetProxy);

        /// <summary>
        /// Set the optional proxy to use when communicating with Microsoft's Intune services.
        /// </summary>
        /// <param name="intuneProxy">The proxy to use.</param>
        /// <returns>This instance.</returns>
        IntuneServerBuilder WithIntuneProxy(IIntuneProxy intuneProxy);

        /// <summary>
        /// Set the settings to use.
        /// </summary>
        /// <param name="settings">The settings to use.</param>
        /// <returns>This instance.</returns>
        IntuneServerBuilder WithSettings(CoreSettings settings);
    }
}
