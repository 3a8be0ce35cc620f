/*
 * Describes one selected product for the productSelections list of PublisherUsage, using camelCase
 * JSON names unlike the lowercase names elsewhere.
 */
using Newtonsoft.Json;
using PelbeFen;
using System;

namespace TordeNia.Telemetry
{
    public class ProductSelection
    {
        [JsonProperty(PropertyName = "productId")]
        public Guid ProductId { get; set; }

        [JsonProperty(PropertyName = "environmentId")]
        public string EnvironmentId { get; set; }

        [JsonProperty(PropertyName = "productType")]
        public Enums.ProductType ProductType { get; set; }
    }
}
