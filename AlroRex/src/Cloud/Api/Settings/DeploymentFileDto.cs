using AlroRex.Cloud.Api.StorageUpload;
using System;

using Newtonsoft.Json;

namespace AlroRex.Cloud.Api.Settings
{
    /// <summary>
    /// Contains a deployment file dto
    /// </summary>
    [System.CodeDom.Compiler.GeneratedCode("NJsonSchema", "13.18.2.0 (NJsonSchema v10.8.0.0 (Newtonsoft.Json v11.0.0.0))")]
    public class DeploymentFileDto
    {
        /// <summary>
        /// Gets or sets file name
        /// </summary>
        [JsonProperty("fileName", Required = Required.Default, NullValueHandling = NullValueHandling.Ignore)]
        public string FileName { get; set; }
        /// <summary>
        /// Gets or sets the file type
        /// </summary>
        [JsonProperty("type", Required = Required.DisallowNull, NullValueHandling = NullValueHandling.Ignore)]
        public UpdateFileType Type { get; set; }
        /// <summary>
        /// Gets or sets the file size
        /// </summary>
        [JsonProperty("fileSize", Required = Required.DisallowNull, NullValueHandling = NullValueHandling.Ignore)]
        public long FileSize { get; set; }
        /// <summary>
        /// Gets or sets file sha256
        /// </summary>
        [JsonProperty("sha256", Required = Required.Default, NullValueHandling = NullValueHandling.Ignore)]
        public string Sha256 { get; set; }
    }
}
