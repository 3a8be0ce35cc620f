/*
 * Base for card elements that share id, separator, visibility and spacing settings. Every property
 * is nullable and ignored when null, so only the options a caller sets reach the JSON. Spacing is
 * written as its enum name rather than a number.
 */
using Newtonsoft.Json;
using Newtonsoft.Json.Converters;

namespace PriraLix.MSTeams
{
    public abstract class CardElement : Element
    {
        [JsonProperty(PropertyName = "id", NullValueHandling = NullValueHandling.Ignore)]
        public string Id { get; set; }

        [JsonProperty(PropertyName = "separator", NullValueHandling = NullValueHandling.Ignore)]
        public bool? HasSeparatingLine { get; set; }

        [JsonProperty(PropertyName = "isVisible", NullValueHandling = NullValueHandling.Ignore)]
        public bool? IsVisible { get; set; }

        [JsonProperty(PropertyName = "spacing", NullValueHandling = NullValueHandling.Ignore)]
        [JsonConverter(typeof(StringEnumConverter))]
        public ElementSpacing? Spacing { get; set; }
    }
}
