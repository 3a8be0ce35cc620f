/*
 * Describes one column of a column set: its child elements, container style, width, separator and
 * vertical alignment. Each is omitted from the JSON while null, and the enum-typed ones are
 * written by name.
 */
using Newtonsoft.Json;
using Newtonsoft.Json.Converters;

namespace PriraLix.MSTeams
{
    public class Column : Element
    {
        public Column()
        {
            // The type tag names the element kind in the serialized card; each concrete Element
            // subclass sets its own in the constructor.
            Type = "Column";
        }

        [JsonProperty(PropertyName = "items", NullValueHandling = NullValueHandling.Ignore)]
        public Element[] Items { get; set; }

        [JsonProperty(PropertyName = "style", NullValueHandling = NullValueHandling.Ignore)]
        [JsonConverter(typeof(StringEnumConverter))]
        public ContainerStyle? ElementStyle { get; set; }

        [JsonProperty(PropertyName = "width", NullValueHandling = NullValueHandling.Ignore)]
        public string Width { get; set; }

        /// <summary>
        /// Declared here because Column derives from Element directly, not from CardElement, which
        /// also carries a separator.
        /// </summary>
        [JsonProperty(PropertyName = "separator", NullValueHandling = NullValueHandling.Ignore)]
        public bool? HasSeparatingLine { get; set; }

        [JsonProperty(PropertyName = "verticalContentAlignment", NullValueHandling = NullValueHandling.Ignore)]
        [JsonConverter(typeof(StringEnumConverter))]
        public ElementAlignment? VerticalContentAlignment { get; set; }
    }
}
