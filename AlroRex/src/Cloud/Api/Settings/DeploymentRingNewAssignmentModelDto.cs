using System;
using System.Collections.Generic;

using Newtonsoft.Json;

namespace AlroRex.Cloud.Api.Settings
{
    /// <summary>
    /// Contains a model of a deployment ring
    /// </summary>
    [System.CodeDom.Compiler.GeneratedCode("NJsonSchema", "13.18.2.0 (NJsonSchema v10.8.0.0 (Newtonsoft.Json v11.0.0.0))")]
    public class DeploymentRingNewAssignmentModelDto 
    {

        #region Properties

        /// <summary>
        /// Gets or sets ring Id
        /// </summary>
        [JsonProperty("id", Required = Required.DisallowNull, NullValueHandling = NullValueHandling.Ignore)]
        public System.Guid Id { get; set; }
        /// <summary>
        /// Gets or sets ring name
        /// </summary>
        [JsonProperty("displayName", Required = Required.Default, NullValueHandling = NullValueHandling.Ignore)]
        public string DisplayName { get; set; }
        /// <summary>
        /// Gets or sets ring delay in days
        /// </summary>
        [JsonProperty("delayDays", Required = Required.DisallowNull, NullValueHandling = NullValueHandling.Ignore)]
        public int DelayDays { get; set; }
        /// <summary>
        /// Gets or sets ring assignments
        /// </summary>
        [JsonProperty("assignments", Required = Required.Default, NullValueHandling = NullValueHandling.Ignore)]
        public System.Collections.Generic.ICollection<AssignmentBaseDto> Assignments { get; set; }

        #endregion
    }
}
