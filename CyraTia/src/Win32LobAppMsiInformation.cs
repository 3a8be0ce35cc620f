using Newtonsoft.Json;

namespace CyraTia
{
    public class Win32LobAppMsiInformation
    {
        public string productCode { get; set; }
        public string productVersion { get; set; }
        /// <summary>
        /// The JSON key is set by the attribute below rather than taken from the property name.
        /// </summary>
        [JsonProperty("upgradeCode")]
        public string UupgradeCode  { get; set; }
        public bool requiresReboot  { get; set; }


        [JsonConverter(typeof(Newtonsoft.Json.Converters.StringEnumConverter))]
        public enum Win32LobAppMsiPackageType
        {
            perMachine,
            perUser,
            dualPurpose
        }
        /// <summary>
        /// Include keeps perMachine (value 0) in the output rather than letting it be skipped as a
        /// default.
        /// </summary>
        [JsonProperty(DefaultValueHandling = DefaultValueHandling.Include)]
        public Win32LobAppMsiPackageType packageType  { get; set; }

        public string productName { get; set; }
        public string publisher { get; set; }
    }
}
