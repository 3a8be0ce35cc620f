/*
 * Text element for cards that sets the TextBlock type tag and exposes color, text, weight, size,
 * subtlety, wrapping, style and horizontal alignment. Every property is nullable and skipped when
 * null, so only the options a caller sets appear in the JSON. The enum-typed ones are written by
 * name through StringEnumConverter.
 */
using Newtonsoft.Json;
using Newtonsoft.Json.Converters;

namespace PriraLix.MSTeams
{
    public class TextBlock : CardElement
    {
        #region Ctor
        public TextBlock()
        {
            Type = "TextBlock";
        }
        #endregion
        #region Public properties
        [JsonProperty(PropertyName = "color", NullValueHandling = NullValueHandling.Ignore)]
        [JsonConverter(typeof(StringEnumConverter))]
        public TextBlockColor? Color { get; set; }

        [JsonProperty(PropertyName = "text", NullValueHandling = NullValueHandling.Ignore)]
        public string Text { get; set; }

        [JsonProperty(PropertyName = "weight", NullValueHandling = NullValueHandling.Ignore)]
        [JsonConverter(typeof(StringEnumConverter))]
        public TextBlockWeight? Weight { get; set; }

        [JsonProperty(PropertyName = "size", NullValueHandling = NullValueHandling.Ignore)]
        [JsonConverter(typeof(StringEnumConverter))]
        public FontSize? Size { get; set; }

        [JsonProperty(PropertyName = "isSubtle", NullValueHandling = NullValueHandling.Ignore)]
        public bool? IsSubtle { get; set; }

        /// <summary>
        /// Written as "wrap". ColumnSetTable sets it to true for every header and cell it creates.
        /// </summary>
        [JsonProperty(PropertyName = "wrap", NullValueHandling = NullValueHandling.Ignore)]
        public bool? IsWrapped { get; set; }

        [JsonProperty(PropertyName = "style", NullValueHandling = NullValueHandling.Ignore)]
        [JsonConverter(typeof(StringEnumConverter))]
        public TextBlockStyle? ElementStyle { get; set; }

        [JsonProperty(PropertyName = "horizontalAlignment", NullValueHandling = NullValueHandling.Ignore)]
        [JsonConverter(typeof(StringEnumConverter))]
        public ElementAlignment? HorizontalAlignment { get; set; }
        #endregion
    }
}
