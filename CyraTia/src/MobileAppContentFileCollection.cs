/*
 * Maps the JSON "value" array of a listing response onto a list of content files.
 */
using Newtonsoft.Json;
using System.Collections.Generic;

namespace CyraTia
{
    public class MobileAppContentFileCollection
    {
        [JsonProperty(PropertyName = "value")]
        public List<MobileAppContentFile> items { get; set; }
    }
}
