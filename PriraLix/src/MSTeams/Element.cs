/*
 * Root of every card element type; the type tag is written as "type" and is left out when null.
 */
using Newtonsoft.Json;

namespace PriraLix.MSTeams
{
    public abstract class Element
    {
        [JsonProperty(PropertyName = "type", NullValueHandling = NullValueHandling.Ignore)]
        public string Type { get; set; }
    }
}
