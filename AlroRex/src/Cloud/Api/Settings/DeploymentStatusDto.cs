using Newtonsoft.Json;

namespace AlroRex.Cloud.Api.Settings
{
    /// <summary>
    /// Contains a status dto of a deployment
    /// </summary>
    [System.CodeDom.Compiler.GeneratedCode("NJsonSchema", "13.18.2.0 (NJsonSchema v10.8.0.0 (Newtonsoft.Json v11.0.0.0))")]
    public class DeploymentStatusDto
    {
        /// <summary>
        /// Gets or sets Id
        /// </summary>
        [JsonProperty("id", Required = Required.Default, NullValueHandling = NullValueHandling.Ignore)]
        public string Id { get; set; }
        /// <summary>
        /// Gets or sets display name
        /// </summary>
        [JsonProperty("displayName", Required = Required.Default, NullValueHandling = NullValueHandling.Ignore)]
        public string DisplayName { get; set; }

        /// <summary>
        /// Gets or sets the deployment status
        /// </summary>
        [JsonProperty("deploymentStatus", Required = Required.DisallowNull, NullValueHandling = NullValueHandling.Ignore)]
        public DeploymentStatusType DeploymentStatus { get; set; }

        /// <summary>
        /// Gets or sets the installer type
        /// </summary>
        [JsonProperty("installerType", Required = Required.DisallowNull, NullValueHandling = NullValueHandling.Ignore)]
        public InstallerType InstallerType { get; set; }
        /// <summary>
        /// Gets or sets app set Id
        /// </summary>
        [JsonProperty("appSetId", Required = Required.Default, NullValueHandling = NullValueHandling.Ignore)]
        public string AppSetId { get; set; }
    }
}
