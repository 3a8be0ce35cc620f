using Newtonsoft.Json;

namespace AlroRex.Cloud.Api.Settings
{
    /// <summary>
    /// Contains a deployment short dto
    /// </summary>
    [System.CodeDom.Compiler.GeneratedCode("NJsonSchema", "13.18.2.0 (NJsonSchema v10.8.0.0 (Newtonsoft.Json v11.0.0.0))")]
    public class DeploymentForDependenciesShortDto
    {
        /// <summary>
        /// Gets or sets deployment name
        /// </summary>
        [JsonProperty("name", Required = Required.Default, NullValueHandling = NullValueHandling.Ignore)]
        public string Name { get; set; }
        /// <summary>
        /// Gets or sets deployment id
        /// </summary>
        [JsonProperty("id", Required = Required.Default, NullValueHandling = NullValueHandling.Ignore)]
        public string Id { get; set; }
        /// <summary>
        /// Gets or sets icon url
        /// </summary>
        [JsonProperty("iconUrl", Required = Required.Default, NullValueHandling = NullValueHandling.Ignore)]
        public string IconUrl { get; set; }
        /// <summary>
        /// Gets or sets the catalog feed type
        /// </summary>
        [JsonProperty("catalogFeedType", Required = Required.DisallowNull, NullValueHandling = NullValueHandling.Ignore)]
        public CatalogFeedType CatalogFeedType { get; set; }
    }
}
