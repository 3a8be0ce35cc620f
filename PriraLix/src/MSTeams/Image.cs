/*
 * Image card element that sets its type tag and exposes url, size, horizontal alignment and
 * explicit height and width. Each property is written under its JSON name and left out when null.
 * Size and alignment are written as enum names; height and width are free-form strings passed
 * through unchanged.
 */
using Newtonsoft.Json;
using Newtonsoft.Json.Converters;

namespace PriraLix.MSTeams
{
   public class Image : CardElement
    {
        #region Ctor
        public Image()
        {
            Type = "Image";
        }
        #endregion
        #region Public properties
        [JsonProperty(PropertyName = "url", NullValueHandling = NullValueHandling.Ignore)]
        public string Url { get; set; }

        [JsonProperty(PropertyName = "size", NullValueHandling = NullValueHandling.Ignore)]
        [JsonConverter(typeof(StringEnumConverter))]
        public ImageSize? Size { get; set; }

        [JsonProperty(PropertyName = "horizontalAlignment", NullValueHandling = NullValueHandling.Ignore)]
        [JsonConverter(typeof(StringEnumConverter))]
        public ElementAlignment? HorizontalAlignment { get; set; }

        [JsonProperty(PropertyName = "height", NullValueHandling = NullValueHandling.Ignore)]
        public string Height { get; set; }

        [JsonProperty(PropertyName = "width", NullValueHandling = NullValueHandling.Ignore)]
        public string Width { get; set; }


        #endregion
    }
}
