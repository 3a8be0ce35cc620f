/*
 * General container for card bodies: sets the Container type tag and groups any elements under
 * items, with an optional style written as an enum name.
 */
using Newtonsoft.Json;
using Newtonsoft.Json.Converters;

namespace PriraLix.MSTeams
{
    public class TeamsMessageContainer : TeamsMessageSetContainer
    {
        public TeamsMessageContainer()
        {
            Type = "Container";
        }

        [JsonProperty(PropertyName = "items", NullValueHandling = NullValueHandling.Ignore)]
        public Element[] Items { get; set; }

        [JsonProperty(PropertyName = "style", NullValueHandling = NullValueHandling.Ignore)]
        [JsonConverter(typeof(StringEnumConverter))]
        public ContainerStyle? ElementStyle { get; set; }
    }
}
