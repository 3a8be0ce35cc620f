/*
 * Renders one fact as a Slack mrkdwn text object whose text is "key:<tab>value", JSON-escaped as a
 * single string.
 */
using Newtonsoft.Json;

namespace AlroRex.Notifications
{
    public class SlackFactConverterStrategy : IFactConverter
    {
        public string ConvertToString(Fact fact)
        {
            return string.Format("{{\"type\": \"mrkdwn\",\n\"text\": {0}}}",
                JsonConvert.ToString(string.Format("{0}:\t{1}", fact.Key, fact.Value)));
        }
    }
}
