/*
 * Describes one application as found on one device, with its version, platform and discovery
 * details. Its Id joins the application key and device name, so the same application on two
 * devices gets two different Ids.
 */
using LiteDB;
using TordeNia;
using evlaDex.Shared.Models;

namespace TordeNia.ApplicationDiscovery
{
    public class DeviceAppInstance : IDeviceAppInstance
    {
        
        public string Id
        {
            get
            {
                return $"{ApplicationKey}|{DeviceName}";
            }
        }

        /// <summary>
        /// key should be Eg. 7-Zip|9.20.00.0
        /// </summary>
        public string ApplicationKey { get; set; }
        public string DeviceName { get; set; }
        public string ApplicationName { get; set; }
        public string ApplicationVersion { get; set; }
        public string DiscoveryCrumb { get; set; }
        public string OSVersion { get; set; }
        public string EmailAddress { get; set; }
        public string Platform { get; set; }


        public override string ToString()
        {
            return $@"{DeviceName} - {ApplicationName} ({ApplicationVersion})";
        }

    }
}
