using System;
using Microsoft.UpdateServices.Administration;

namespace RallaTix_Wsus
{
    /// <summary>
    /// The local WSUS server's facts that the maintenance tools read.
    /// </summary>
    public class WsusHelper
    {
        /// <summary>One item of a WSUS batch action is done: its title, the action's percentage done and the error
        /// message (empty on success). The settings program's progress window lists them.</summary>
        public event Action<string, float, string> ItemProcessed;

        /// <summary>The WSUS batch action is over.</summary>
        public event Action ActionCompleted;

        /// <summary>The folder that holds the server's update content.</summary>
        public string GetLocalContentDirPath()
        {
            return AdminProxy.GetUpdateServer().GetConfiguration().LocalContentCachePath;
        }
    }
}
