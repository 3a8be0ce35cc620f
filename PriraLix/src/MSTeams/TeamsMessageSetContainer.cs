/*
 * Base for elements that can sit directly in a card body. It adds separator, height, visibility
 * and spacing, each left out when null, and writes spacing by enum name.
 */
using Newtonsoft.Json;
using Newtonsoft.Json.Converters;

namespace PriraLix.MSTeams
{
    public abstract class TeamsMessageSetContainer: Element
    {
        [JsonProperty(PropertyName = "separator", NullValueHandling = NullValueHandling.Ignore)]
        public bool? HasSeparatingLine { get; set; }

        [JsonProperty(PropertyName = "height", NullValueHandling = NullValueHandling.Ignore)]
        public string Height { get; set; }

        [JsonProperty(PropertyName = "isVisible", NullValueHandling = NullValueHandling.Ignore)]
        public string IsVisible { get; set; }

        [JsonProperty(PropertyName = "spacing", NullValueHandling = NullValueHandling.Ignore)]
        [JsonConverter(typeof(StringEnumConverter))]
        public ElementSpacing? Spacing { get; set; }
    }
}
