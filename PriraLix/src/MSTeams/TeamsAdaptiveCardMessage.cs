/*
 * Object model for an Adaptive Card message posted to Teams: a message holds attachments, each
 * attachment holds card content, and that content's body is a list of containers. Defaults fill in
 * the message type, attachment content type, schema, card type, version and full-width setting, so
 * callers normally set only Attachments and Body before serializing with Newtonsoft.Json.
 */
using Newtonsoft.Json;

namespace PriraLix.MSTeams
{
    public class TeamsAdaptiveCardMessage
    {
        [JsonProperty(PropertyName = "attachments", NullValueHandling = NullValueHandling.Ignore)]
        public TeamsMessageAttachment[] Attachments { get; set; }

        [JsonProperty(PropertyName = "type", NullValueHandling = NullValueHandling.Ignore)]
        public string Type { get; set; } = "message";
    }

    public class TeamsMessageAttachment
    {
        [JsonProperty(PropertyName = "content", NullValueHandling = NullValueHandling.Ignore)]
        public TeamsMessageContent Content { get; set; }

        [JsonProperty(PropertyName = "contentType", NullValueHandling = NullValueHandling.Ignore)]
        public string ContentType { get; set; } = "application/vnd.microsoft.card.adaptive";
    }

    public class TeamsMessageContent
    {
        /// <summary>
        /// Only TeamsMessageSetContainer subclasses can go here, such as column sets, containers
        /// and tables.
        /// </summary>
        [JsonProperty(PropertyName = "body", NullValueHandling = NullValueHandling.Ignore)]
        public TeamsMessageSetContainer[] Body { get; set; }

        [JsonProperty(PropertyName = "$schema", NullValueHandling = NullValueHandling.Ignore)]
        public string Schema { get; set; } = "http://adaptivecards.io/schemas/adaptive-card.json";

        [JsonProperty(PropertyName = "type", NullValueHandling = NullValueHandling.Ignore)]
        public string Type { get; set; } = "AdaptiveCard";

        [JsonProperty(PropertyName = "version", NullValueHandling = NullValueHandling.Ignore)]
        public string Version { get; set; } = "1.5";

        /// <summary>
        /// Written under the "msteams" key. It is created by default, so the width setting appears
        /// unless a caller sets this property to null.
        /// </summary>
        [JsonProperty(PropertyName = "msteams", NullValueHandling = NullValueHandling.Ignore)]
        public TeamsSettings Settings { get; set; } = new TeamsSettings();
    }

    public class TeamsSettings
    {
        [JsonProperty(PropertyName = "width", NullValueHandling = NullValueHandling.Ignore)]
        public string Width { get; set; } = "Full";
    }
}
