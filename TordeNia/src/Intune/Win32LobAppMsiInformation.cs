/*
 * MSI details of a Win32 app, in the shape Json.NET writes for Graph.
 */
using Newtonsoft.Json;
using Newtonsoft.Json.Converters;

namespace TordeNia.Intune
{
    public class Win32LobAppMsiInformation
    {
        /// <summary>
        /// Include writes perMachine even though it is the default zero value.
        /// </summary>
        [JsonProperty(DefaultValueHandling = DefaultValueHandling.Include)]
        public Win32LobAppMsiPackageType packageType { get; set; }

        public string productCode { get; set; }
        public string productName { get; set; }
        public string productVersion { get; set; }
        public string publisher { get; set; }
        public bool requiresReboot { get; set; }
        /// <summary>
        /// The JSON name upgradeCode is fixed here, so renaming UupgradeCode does not change the
        /// output.
        /// </summary>
        [JsonProperty("upgradeCode")]
        public string UupgradeCode { get; set; }

        /// <summary>
        /// Written as the member name text.
        /// </summary>
        [JsonConverter(typeof(StringEnumConverter))]
        public enum Win32LobAppMsiPackageType
        {
            perMachine,
            perUser,
            dualPurpose
        }
    }
}
