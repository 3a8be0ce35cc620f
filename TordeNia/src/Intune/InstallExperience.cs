/*
 * Shapes the install experience object of a Win32 app for Json.NET serialization.
 */
using Newtonsoft.Json;
using Newtonsoft.Json.Converters;
using PelbeFen;

namespace TordeNia.Intune
{
    public class InstallExperience
    {
        /// <summary>
        /// Sets the odata type tag on construction, so every instance serializes with it unless
        /// overwritten.
        /// </summary>
        public InstallExperience() => odatatype = "#microsoft.graph.win32LobAppInstallExperience";

        /// <summary>
        /// Include keeps the value even when it equals the default, so basedOnReturnCode and a zero
        /// run time are still written when the serializer ignores defaults.
        /// </summary>
        [JsonProperty(DefaultValueHandling = DefaultValueHandling.Include)]
        public Win32LobAppRestartBehavior deviceRestartBehavior { get; set; }

        [JsonProperty(DefaultValueHandling = DefaultValueHandling.Include)]
        public int maxRunTimeInMinutes { get; set; }

        [JsonProperty(PropertyName = "@odata.type")]
        public string odatatype { get; set; }

        [JsonProperty(DefaultValueHandling = DefaultValueHandling.Include)]
        public Enums.RunAsAccountType runAsAccount { get; set; }

        /// <summary>
        /// Serialized as the member name text rather than its number.
        /// </summary>
        [JsonConverter(typeof(StringEnumConverter))]
        public enum Win32LobAppRestartBehavior
        {
            basedOnReturnCode,
            allow,
            suppress,
            force
        }
    }
}
