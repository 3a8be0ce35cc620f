/*
 * Describes one installer exit code and how it is classified. The constructor fills in the type
 * tag, and Win32LoBApp.GetDefaultReturnCodes builds a default set of these.
 */
using Newtonsoft.Json;

namespace CyraTia
{
    public class Win32LobAppReturnCode
    {
        [JsonProperty(PropertyName = "@odata.type")]
        public string odatatype { get; set; }//"microsoft.graph.win32LobAppReturnCode"

        [JsonProperty(DefaultValueHandling = DefaultValueHandling.Include)]
        public int returnCode { get; set; }//0

        [JsonConverter(typeof(Newtonsoft.Json.Converters.StringEnumConverter))]
        public enum Win32LobAppReturnCodeType { failed, success, softReboot , hardReboot, retry}

        /// <summary>
        /// Include keeps failed, the zero default, in the JSON.
        /// </summary>
        [JsonProperty(DefaultValueHandling = DefaultValueHandling.Include)]
        public Win32LobAppReturnCodeType type { get; set; }//"success

        //constructors
        public Win32LobAppReturnCode() { odatatype = "#microsoft.graph.win32LobAppReturnCode";  }
    }
}
