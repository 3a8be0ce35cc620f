/*
 * Abstract base for Adaptive Card container elements, adding optional separator, height,
 * visibility and spacing. Each is nullable, so an unset value is omitted from the JSON and the
 * client default applies.
 */
using Newtonsoft.Json;
using Newtonsoft.Json.Converters;

namespace AlroRex.Notifications
{
    public abstract class TeamsMessageSetContainer : Element
    {
        #region Properties

        [JsonProperty(NullValueHandling = NullValueHandling.Ignore, PropertyName = "separator")]
        public bool? HasSeparatingLine { get; set; }

        [JsonProperty(NullValueHandling = NullValueHandling.Ignore, PropertyName = "height")]
        public string Height { get; set; }

        [JsonProperty(NullValueHandling = NullValueHandling.Ignore, PropertyName = "isVisible")]
        public string IsVisible { get; set; }

        /// <summary>
        /// Written as the enum member name through StringEnumConverter.
        /// </summary>
        [JsonProperty(NullValueHandling = NullValueHandling.Ignore, PropertyName = "spacing")]
        [JsonConverter(typeof(StringEnumConverter))]
        public ElementSpacing? Spacing { get; set; }

        #endregion Properties
    }
}
