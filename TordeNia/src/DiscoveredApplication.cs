/*
 * Holds the name and version of an application seen on a device, plus its DiscoveryCrumb.
 */
using evlaDex.Shared.Models;
namespace TordeNia
{
    public class DiscoveredApplication : Model<DiscoveredApplication>
    {
        public string ApplicationName { get; set; }
        public string ApplicationVersion { get; set; }
        public string DeviceName { get; set; }
        public string DiscoveryCrumb { get; set; }
    }
}
