/*
 * Holds a site's code along with the site and console versions.
 */
using System;

namespace TordeNia.ConfigMgr
{
    public class ConfigMgrSite
    {
        public Version SiteVersion { get; set; }
        public string SiteCode { get; set; }
        public Version ConsoleVersion { get; set; }
    }
}
