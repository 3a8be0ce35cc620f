using System.Collections.Generic;
using Newtonsoft.Json;

namespace TordeNia.Intune
{ 

    /// <summary>
    /// Maps the "value" array of a list response.
    /// </summary>
    public class MobileAppContentCollection
    {
        [JsonProperty(PropertyName = "value")]
        public List<MobileAppContent> items { get; set; }
    }


}
