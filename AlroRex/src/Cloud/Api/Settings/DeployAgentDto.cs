using System;
using System.Collections.Generic;

using Newtonsoft.Json;

namespace AlroRex.Cloud.Api.Settings
{
    /// <summary>
    /// Contains data required to deploy a agent
    /// </summary>
    [System.CodeDom.Compiler.GeneratedCode("NJsonSchema", "13.18.2.0 (NJsonSchema v10.8.0.0 (Newtonsoft.Json v11.0.0.0))")]
    public class DeployAgentDto
    {
        /// <summary>
        /// Gets or sets an empty collection if no assignments are made
        /// </summary>
        [JsonProperty("assignments", Required = Required.Default, NullValueHandling = NullValueHandling.Ignore)]
        public System.Collections.Generic.ICollection<AssignmentBaseDto> Assignments { get; set; }
        /// <summary>
        /// Gets or sets the agent channel
        /// </summary>
        [JsonProperty("channel", Required = Required.DisallowNull, NullValueHandling = NullValueHandling.Ignore)]
        public AgentChannel Channel { get; set; }
        /// <summary>
        /// Gets or sets deployment Id
        /// </summary>
        [JsonProperty("deploymentId", Required = Required.DisallowNull, NullValueHandling = NullValueHandling.Ignore)]
        public System.Guid DeploymentId { get; set; }
        /// <summary>
        /// Gets or sets agent version
        /// </summary>
        [JsonProperty("agentVersion", Required = Required.Default, NullValueHandling = NullValueHandling.Ignore)]
        public string AgentVersion { get; set; }
        /// <summary>
        /// Gets or sets customer Id
        /// </summary>
        [JsonProperty("customerId", Required = Required.DisallowNull, NullValueHandling = NullValueHandling.Ignore)]
        public System.Guid CustomerId { get; set; }
        /// <summary>
        /// Gets or sets connection Id where the agent should be installed
        /// </summary>
        [JsonProperty("connectionId", Required = Required.DisallowNull, NullValueHandling = NullValueHandling.Ignore)]
        public System.Guid ConnectionId { get; set; }
        /// <summary>
        /// Gets or sets mobile app Id
        /// </summary>
        [JsonProperty("mobileAppId", Required = Required.Default, NullValueHandling = NullValueHandling.Ignore)]
        public System.Nullable<System.Guid> MobileAppId { get; set; }
    }
}
