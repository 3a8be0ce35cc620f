using System;

using Newtonsoft.Json;

namespace AlroRex.Cloud.Api.Settings
{
    /// <summary>
    /// Contains updated settings of default settings for child customer
    /// </summary>
    [System.CodeDom.Compiler.GeneratedCode("NJsonSchema", "13.18.2.0 (NJsonSchema v10.8.0.0 (Newtonsoft.Json v11.0.0.0))")]
    public class DefaultSettingsForChildCustomerDto
    {
        /// <summary>
        /// Gets or sets parent customer Id
        /// </summary>
        [JsonProperty("parentCustomerId", Required = Required.DisallowNull, NullValueHandling = NullValueHandling.Ignore)]
        public System.Guid ParentCustomerId { get; set; }
        /// <summary>
        /// Gets or sets customer Id
        /// </summary>
        [JsonProperty("childCustomerId", Required = Required.DisallowNull, NullValueHandling = NullValueHandling.Ignore)]
        public System.Guid ChildCustomerId { get; set; }
        /// <summary>
        /// Gets or sets tenant Id
        /// </summary>
        [JsonProperty("tenantId", Required = Required.DisallowNull, NullValueHandling = NullValueHandling.Ignore)]
        public System.Guid TenantId { get; set; }
        /// <summary>
        /// Gets or sets synchronization time
        /// </summary>
        [JsonProperty("syncTimeInUtc", Required = Required.DisallowNull, NullValueHandling = NullValueHandling.Ignore)]
        public System.DateTimeOffset SyncTimeInUtc { get; set; }
    }
}
