/*
 * Adaptive Card TextBlock element: the constructor fixes its type. Every formatting property is
 * nullable, so only values a caller sets are written and the rest fall back to the client's
 * defaults. Enum-typed options are serialised as their member names through StringEnumConverter.
 */
using Newtonsoft.Json;
using Newtonsoft.Json.Converters;

namespace AlroRex.Notifications
{
    public class TextBlock : CardElement
    {
        #region Constructors

        public TextBlock()
        {
            Type = "TextBlock";
        }

        #endregion Constructors

        #region Properties

        [JsonProperty(NullValueHandling = NullValueHandling.Ignore, PropertyName = "color")]
        [JsonConverter(typeof(StringEnumConverter))]
        public TextBlockColor? Color { get; set; }

        [JsonProperty(NullValueHandling = NullValueHandling.Ignore, PropertyName = "style")]
        [JsonConverter(typeof(StringEnumConverter))]
        public TextBlockStyle? ElementStyle { get; set; }

        [JsonProperty(NullValueHandling = NullValueHandling.Ignore, PropertyName = "horizontalAlignment")]
        [JsonConverter(typeof(StringEnumConverter))]
        public ElementAlignment? HorizontalAlignment { get; set; }

        [JsonProperty(NullValueHandling = NullValueHandling.Ignore, PropertyName = "isSubtle")]
        public bool? IsSubtle { get; set; }

        /// <summary>
        /// Maps to "wrap"; left null, the property is omitted and long text follows the client's
        /// default wrapping.
        /// </summary>
        [JsonProperty(NullValueHandling = NullValueHandling.Ignore, PropertyName = "wrap")]
        public bool? IsWrapped { get; set; }

        [JsonProperty(NullValueHandling = NullValueHandling.Ignore, PropertyName = "size")]
        [JsonConverter(typeof(StringEnumConverter))]
        public FontSize? Size { get; set; }

        /// <summary>
        /// The displayed content; when null it is omitted from the JSON entirely, leaving an
        /// element with no text.
        /// </summary>
        [JsonProperty(NullValueHandling = NullValueHandling.Ignore, PropertyName = "text")]
        public string Text { get; set; }

        [JsonProperty(NullValueHandling = NullValueHandling.Ignore, PropertyName = "weight")]
        [JsonConverter(typeof(StringEnumConverter))]
        public TextBlockWeight? Weight { get; set; }

        #endregion Properties
    }
}
