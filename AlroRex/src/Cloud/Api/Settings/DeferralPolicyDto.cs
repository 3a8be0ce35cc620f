using Newtonsoft.Json;

namespace AlroRex.Cloud.Api.Settings
{
    /// <summary>
    /// Contains all available tenant deferral policies
    /// </summary>
    [System.CodeDom.Compiler.GeneratedCode("NJsonSchema", "13.18.2.0 (NJsonSchema v10.8.0.0 (Newtonsoft.Json v11.0.0.0))")]
    public class DeferralPolicyDto
    {
        /// <summary>
        /// Gets or sets available days for deadline.
        /// </summary>
        [JsonProperty("deadline", Required = Required.Default, NullValueHandling = NullValueHandling.Ignore)]
        public int? Deadline { get; set; }

        /// <summary>
        /// Gets or sets the default action of the deferral policy.
        /// </summary>
        [JsonProperty("defaultAction", Required = Required.DisallowNull, NullValueHandling = NullValueHandling.Ignore)]
        public DeferPolicyDefaultAction DefaultAction { get; set; }

        /// <summary>
        /// Gets or sets deferral count.
        /// </summary>
        [JsonProperty("deferCount", Required = Required.Default, NullValueHandling = NullValueHandling.Ignore)]
        public int? DeferCount { get; set; }

        /// <summary>
        /// Gets or sets policy.
        /// </summary>
        [JsonProperty("policy", Required = Required.DisallowNull, NullValueHandling = NullValueHandling.Ignore)]
        public DeferPolicy Policy { get; set; }
    }
}
