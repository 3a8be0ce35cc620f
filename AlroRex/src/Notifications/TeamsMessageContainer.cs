/*
 * Adaptive Card Container element: the constructor sets its type to Container. It serialises an
 * optional style as its enum name and an optional array of child elements, leaving null values out
 * of the JSON.
 */
using Newtonsoft.Json;
using Newtonsoft.Json.Converters;
using System;

namespace AlroRex.Notifications
{
    public class TeamsMessageContainer : TeamsMessageSetContainer
    {
        #region Constructors

        public TeamsMessageContainer()
        {
            Type = "Container";
        }

        #endregion Constructors

        #region Properties

        [JsonProperty(NullValueHandling = NullValueHandling.Ignore, PropertyName = "style")]
        [JsonConverter(typeof(StringEnumConverter))]
        public ContainerStyle? ElementStyle { get; set; }

        [JsonProperty(NullValueHandling = NullValueHandling.Ignore, PropertyName = "items")]
        public Element[] Items { get; set; }

        #endregion Properties
    }
}
