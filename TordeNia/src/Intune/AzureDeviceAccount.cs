/*
 * Models a Graph device directory object. It adds enabled state, device id, hardware and operating
 * system fields to the shared directory object, and its ToString prefixes the display name with
 * Device:.
 */
using System.Runtime.CompilerServices;
using Newtonsoft.Json;

namespace TordeNia.Intune
{
    public class AzureDeviceAccount : AzureDirectoryObject
    {
        public bool? accountEnabled { get; set; }
        public string deviceId { get; set; }
        public string Manufacturer { get; set; }
        public string Model { get; set; }
        public string operatingSystem { get; set; }
        public string operatingSystemVersion { get; set; }

        public override string ToString()
        {
            return "Device:" + this.displayName;
        }

        /// <summary>
        /// Starts as the Graph type name for a device, and callers can overwrite it.
        /// </summary>
        [JsonProperty("@odata.type")]
        public string odatatype { get; set; } = "#microsoft.graph.device";
    }
}
