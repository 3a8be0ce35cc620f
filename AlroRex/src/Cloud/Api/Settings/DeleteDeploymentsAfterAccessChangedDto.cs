using System;
using System.Collections.Generic;

using Newtonsoft.Json;

namespace AlroRex.Cloud.Api.Settings
{
    /// <summary>
    /// Data for deleting deployments after changed access
    /// </summary>
    [System.CodeDom.Compiler.GeneratedCode("NJsonSchema", "13.18.2.0 (NJsonSchema v10.8.0.0 (Newtonsoft.Json v11.0.0.0))")]
    public class DeleteDeploymentsAfterAccessChangedDto
    {
        /// <summary>
        /// Gets or sets customer Ids
        /// </summary>
        [JsonProperty("customerIds", Required = Required.Default, NullValueHandling = NullValueHandling.Ignore)]
        public System.Collections.Generic.ICollection<System.Guid> CustomerIds { get; set; }
        /// <summary>
        /// Gets or sets product Id
        /// </summary>
        [JsonProperty("productId", Required = Required.DisallowNull, NullValueHandling = NullValueHandling.Ignore)]
        public System.Guid ProductId { get; set; }
    }
}
