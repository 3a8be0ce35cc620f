using System.Collections.Generic;

using Newtonsoft.Json;

namespace AlroRex.Cloud.Api.Settings
{
    /// <summary>
    /// Discovery product deployment
    /// </summary>
    [System.CodeDom.Compiler.GeneratedCode("NJsonSchema", "13.18.2.0 (NJsonSchema v10.8.0.0 (Newtonsoft.Json v11.0.0.0))")]
    public class DiscoveryProductDeploymentDto
    {
        /// <summary>
        /// Gets or sets the assignment filter
        /// </summary>
        [JsonProperty("assignedToAll", Required = Required.DisallowNull, NullValueHandling = NullValueHandling.Ignore)]
        public AssignedToAll AssignedToAll { get; set; }
        /// <summary>
        /// Gets or sets the operating system type
        /// </summary>
        [JsonProperty("osType", Required = Required.DisallowNull, NullValueHandling = NullValueHandling.Ignore)]
        public OSType OsType { get; set; }
        /// <summary>
        /// Gets or sets product deployment ids
        /// </summary>
        [JsonProperty("productDeploymentIds", Required = Required.Default, NullValueHandling = NullValueHandling.Ignore)]
        public System.Collections.Generic.ICollection<string> ProductDeploymentIds { get; set; }
    }
}
