using System;
using System.Collections.Generic;

using Newtonsoft.Json;

namespace AlroRex.Cloud.Api.Settings
{
    /// <summary>
    /// Contains version assignments
    /// </summary>
    [System.CodeDom.Compiler.GeneratedCode("NJsonSchema", "13.18.2.0 (NJsonSchema v10.8.0.0 (Newtonsoft.Json v11.0.0.0))")]
    public class EditEvaluationVersionNewAssignmentModelDto 
    {

        #region Properties
        /// <summary>
        /// Gets or sets version number or VIP or blank
        /// </summary>
        [JsonProperty("version", Required = Required.Default, NullValueHandling = NullValueHandling.Ignore)]
        public string Version { get; set; }
        /// <summary>
        /// Gets or sets rings assigned to the version
        /// </summary>
        [JsonProperty("rings", Required = Required.Default, NullValueHandling = NullValueHandling.Ignore)]
        public System.Collections.Generic.ICollection<GetDeploymenRingNewAssignmentModelDto> Rings { get; set; }
        #endregion 
    }
}
