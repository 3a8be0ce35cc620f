using Microsoft.UpdateServices.Administration;

namespace RallaTix_Wsus
{
    /// <summary>
    /// The local WSUS server's facts that the maintenance tools read.
    /// </summary>
    public class WsusHelper
    {
        /// <summary>The folder that holds the server's update content.</summary>
        public string GetLocalContentDirPath()
        {
            return AdminProxy.GetUpdateServer().GetConfiguration().LocalContentCachePath;
        }
    }
}
