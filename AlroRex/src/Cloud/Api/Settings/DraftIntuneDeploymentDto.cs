using Newtonsoft.Json;

namespace AlroRex.Cloud.Api.Settings
{
    /// <summary>
    /// Creates or returns a new deployment draft
    /// </summary>
    [System.CodeDom.Compiler.GeneratedCode("NJsonSchema", "13.18.2.0 (NJsonSchema v10.8.0.0 (Newtonsoft.Json v11.0.0.0))")]
    public class DraftIntuneDeploymentDto
    {
        /// <summary>
        /// If empty, a new draft is created else it returns the draft
        /// </summary>
        [JsonProperty("deploymentId", Required = Required.Default, NullValueHandling = NullValueHandling.Ignore)]
        public string DeploymentId { get; set; }
    }
}
