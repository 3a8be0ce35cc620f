/*
 * Declares two application discovery contracts: a per-application summary whose device count is
 * read-only, and a record tying one device to one application name and version.
 */
using LiteDB;
using System.ComponentModel.DataAnnotations;

namespace TordeNia.ApplicationDiscovery
{
    public interface IApplicationSummary
    {
        string ApplicationName { get; set; }
        string ApplicationVersion { get; set; }
        string VendorName { get; set; }
        int DeviceCount { get; }
    }

    public interface IDeviceAppInstance
    {
        string DeviceName { get; set; }
        string ApplicationName { get; set; }
        string ApplicationVersion { get; set; }
        string DiscoveryCrumb { get; set; }
    }
}
