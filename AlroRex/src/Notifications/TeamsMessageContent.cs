/*
 * Top-level Adaptive Card content for Teams, serialised by Newtonsoft.Json. It holds the body
 * elements plus defaults for schema, card type, version 1.5 and full-width Teams settings; any
 * property set to null is omitted.
 */
using Newtonsoft.Json;

namespace AlroRex.Notifications
{
    public class TeamsMessageContent
    {
        #region Properties

        [JsonProperty(NullValueHandling = NullValueHandling.Ignore, PropertyName = "body")]
        public TeamsMessageSetContainer[] Body { get; set; }

        [JsonProperty(NullValueHandling = NullValueHandling.Ignore, PropertyName = "$schema")]
        public string Schema { get; set; } = "http://adaptivecards.io/schemas/adaptive-card.json";

        // This is optional, but setting this to full ensures the message card shows up as full width
        [JsonProperty(NullValueHandling = NullValueHandling.Ignore, PropertyName = "msteams")]
        public TeamsSettings Settings { get; set; } = new TeamsSettings();

        [JsonProperty(NullValueHandling = NullValueHandling.Ignore, PropertyName = "type")]
        public string Type { get; set; } = "AdaptiveCard";

        /// <summary>
        /// Elements placed in Body must exist in this card version, or a client that follows the
        /// schema may not render them.
        /// </summary>
        [JsonProperty(NullValueHandling = NullValueHandling.Ignore, PropertyName = "version")]
        public string Version { get; set; } = "1.5";

        #endregion Properties
    }
}
