using System.Globalization;
using System.Resources;

namespace TorvaVel.Properties
{
    /// <summary>
    ///     The log and error texts of this package, read from Properties/Resources.resx.
    /// </summary>
    internal static class Resources
    {
        private static ResourceManager _resourceManager;

        internal static ResourceManager ResourceManager =>
            _resourceManager ??= new ResourceManager("TorvaVel.Properties.Resources", typeof(Resources).Assembly);

        internal static CultureInfo Culture { get; set; }

        internal static string Debug_DownloadProgress => ResourceManager.GetString("Debug_DownloadProgress", Culture);
        internal static string Debug_GetProxyFromSettings => ResourceManager.GetString("Debug_GetProxyFromSettings", Culture);
        internal static string Debug_NoProxyWillBeUse => ResourceManager.GetString("Debug_NoProxyWillBeUse", Culture);
        internal static string Debug_ProxyWithAuthWillBeUse => ResourceManager.GetString("Debug_ProxyWithAuthWillBeUse", Culture);
        internal static string Debug_ProxyWithoutAuthWillBeUse => ResourceManager.GetString("Debug_ProxyWithoutAuthWillBeUse", Culture);
        internal static string Err_CantFindLocalFile1 => ResourceManager.GetString("Err_CantFindLocalFile1", Culture);
        internal static string Err_CantFindLocalFile2 => ResourceManager.GetString("Err_CantFindLocalFile2", Culture);
        internal static string Err_DownloadCompleteWithError => ResourceManager.GetString("Err_DownloadCompleteWithError", Culture);
        internal static string Err_DownloadFailedWebErr => ResourceManager.GetString("Err_DownloadFailedWebErr", Culture);
        internal static string Err_DownloadTimeout => ResourceManager.GetString("Err_DownloadTimeout", Culture);
        internal static string Err_GettingProxy => ResourceManager.GetString("Err_GettingProxy", Culture);
        internal static string Err_ProxyErr => ResourceManager.GetString("Err_ProxyErr", Culture);
        internal static string Err_SSLChannelFailure => ResourceManager.GetString("Err_SSLChannelFailure", Culture);
        internal static string Err_WebFilterBlocking => ResourceManager.GetString("Err_WebFilterBlocking", Culture);
        internal static string Info_DownloadFile => ResourceManager.GetString("Info_DownloadFile", Culture);
        internal static string Info_DownloadFile_Finished => ResourceManager.GetString("Info_DownloadFile_Finished", Culture);
        internal static string Info_DownloadPayload_CopySuccess => ResourceManager.GetString("Info_DownloadPayload_CopySuccess", Culture);
        internal static string Info_DownloadPayload_DownloadSuccess => ResourceManager.GetString("Info_DownloadPayload_DownloadSuccess", Culture);
        internal static string Info_DownloadPayload_MoveSuccess => ResourceManager.GetString("Info_DownloadPayload_MoveSuccess", Culture);
        internal static string Info_GettingFileFromCache => ResourceManager.GetString("Info_GettingFileFromCache", Culture);
        internal static string Info_GettingFileToCache => ResourceManager.GetString("Info_GettingFileToCache", Culture);
        internal static string Info_LocalFileIs => ResourceManager.GetString("Info_LocalFileIs", Culture);
        internal static string LocalContentFolderNotSpecified => ResourceManager.GetString("LocalContentFolderNotSpecified", Culture);
    }
}
