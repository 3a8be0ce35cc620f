/*
 * One return code mapping for a Win32 app, serialized together with its odata type tag.
 */
using Newtonsoft.Json;
using Newtonsoft.Json.Converters;

namespace TordeNia.Intune
{
    public class Win32LobAppReturnCode
    {
        /// <summary>
        /// Sets the tag on construction, so every instance serializes as this Graph type.
        /// </summary>
        public Win32LobAppReturnCode() => odatatype = "#microsoft.graph.win32LobAppReturnCode";

        [JsonProperty(PropertyName = "@odata.type")]
        public string odatatype { get; set; }

        /// <summary>
        /// Include keeps code 0 and the type failed, both default values, in the output.
        /// </summary>
        [JsonProperty(DefaultValueHandling = DefaultValueHandling.Include)]
        public int returnCode { get; set; }

        [JsonProperty(DefaultValueHandling = DefaultValueHandling.Include)]
        public Win32LobAppReturnCodeType type { get; set; }
        
        /// <summary>
        /// Written as the member name text, not its number.
        /// </summary>
        [JsonConverter(typeof(StringEnumConverter))]
        public enum Win32LobAppReturnCodeType
        {
            failed,
            success,
            softReboot,
            hardReboot,
            retry
        }
    }
}
