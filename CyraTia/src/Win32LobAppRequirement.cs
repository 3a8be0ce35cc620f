using Newtonsoft.Json;
using System.Runtime.Serialization;

namespace CyraTia
{
    public class Win32LobAppRequirement
    {
        [JsonConverter(typeof(Newtonsoft.Json.Converters.StringEnumConverter))]
        public enum Win32LobAppDetectionOperator
        {
            equal,
            notEqual,
            greaterThan,
            /// <summary>
            /// Member names become the JSON strings unless an EnumMember value is given, so the
            /// spelling must match what the service accepts.
            /// </summary>
            [EnumMember(Value = "greaterThanOrEqual")]
            greaterOrEqual,
            lessThan,
            lessThanOrEqual
        }

        /// <summary>
        /// Include keeps equal (value 0) in the output; the JSON key is "Operator" as spelled.
        /// </summary>
        [JsonProperty(DefaultValueHandling = DefaultValueHandling.Include)]
        public Win32LobAppDetectionOperator Operator { get; set; }// "Operator": "greaterThan",
        /// <summary>
        /// Sent as a string whatever the operator compares.
        /// </summary>
        public string detectionValue { get; set; }//: 0
    }
}
