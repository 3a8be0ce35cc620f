using System.Collections.Generic;

using Newtonsoft.Json;

namespace AlroRex.Cloud.Api.Settings
{
    /// <summary>
    /// Contains deployment assignments for evaluations
    /// </summary>
    [System.CodeDom.Compiler.GeneratedCode("NJsonSchema", "13.18.2.0 (NJsonSchema v10.8.0.0 (Newtonsoft.Json v11.0.0.0))")]
    public class EditEvaluationNewAssModelDto
    {
        /// <summary>
        /// Gets or sets a value indicating whether there are metadata changes
        /// </summary>
        [JsonProperty("metadataChanged", Required = Required.DisallowNull, NullValueHandling = NullValueHandling.Ignore)]
        public bool MetadataChanged { get; set; }
        /// <summary>
        /// Gets or sets a value indicating whether defininition contains version downgrades
        /// </summary>
        [JsonProperty("downgradeDetected", Required = Required.DisallowNull, NullValueHandling = NullValueHandling.Ignore)]
        public bool DowngradeDetected { get; set; }
        /// <summary>
        /// Gets or sets the version assignments
        /// </summary>
        [JsonProperty("versions", Required = Required.Default, NullValueHandling = NullValueHandling.Ignore)]
        public System.Collections.Generic.ICollection<EditEvaluationVersionNewAssignmentModelDto> Versions { get; set; }
    }
}
