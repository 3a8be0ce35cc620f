/*
 * Defines the outer envelope of a Teams message: a "message" whose attachments each carry Adaptive
 * Card content, marked by the card content type. It also defines the ColumnSet container that
 * ColumnSetTable fills. Newtonsoft.Json omits null properties and writes the style enum by name.
 */
using Newtonsoft.Json;
namespace AlroRex.Notifications
{
    public class TeamsAdaptiveCardMessage
    {
        [JsonProperty(NullValueHandling = NullValueHandling.Ignore, PropertyName = "attachments")]
        public TeamsMessageAttachment[] Attachments { get; set; }

        [JsonProperty(NullValueHandling = NullValueHandling.Ignore, PropertyName = "type")]
        public string Type { get; set; } = "message";
    }

    public class TeamsMessageAttachment
    {
        [JsonProperty(NullValueHandling = NullValueHandling.Ignore, PropertyName = "content")]
        public TeamsMessageContent Content { get; set; }

        [JsonProperty(NullValueHandling = NullValueHandling.Ignore, PropertyName = "contentType")]
        public string ContentType { get; set; } = "application/vnd.microsoft.card.adaptive";
    }

    public class TeamsMessageColumnSet : TeamsMessageSetContainer
    {
        /// <summary>
        /// Sets the discriminator that marks this container as a column set.
        /// </summary>
        public TeamsMessageColumnSet() => Type = "ColumnSet";

        [JsonProperty(NullValueHandling = NullValueHandling.Ignore, PropertyName = "columns")]
        public Column[] Columns { get; set; }

        [JsonProperty(NullValueHandling = NullValueHandling.Ignore, PropertyName = "style")]
        [JsonConverter(typeof(Newtonsoft.Json.Converters.StringEnumConverter))]
        public ContainerStyle? ElementStyle { get; set; }
    }
}
