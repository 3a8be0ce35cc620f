using Newtonsoft.Json;

using System.Diagnostics.CodeAnalysis;

namespace TordeNia.Intune
{
    [ExcludeFromCodeCoverage]   // Reason: Currently a dumb structure, just used to return data. No business rules are number now.
    public class DetectionRule
    {
        /// <summary>
        /// Graph reads this discriminator to choose the concrete rule type on both read and write.
        /// </summary>
        [JsonProperty(PropertyName = "@odata.type")]
        public string odatatype { get; set; }
    }
}
