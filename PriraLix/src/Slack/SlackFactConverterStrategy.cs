/*
 * Renders a fact as a Slack mrkdwn text object, with the key, a colon and a tab before the value.
 */
namespace PriraLix.Slack
{
    public class SlackFactConverterStrategy : IFactConverter
    {
        public string ConvertToString(Fact fact)
        {
            return $"{{\"type\": \"mrkdwn\",\n\"text\": \"{fact.Key}:\t{fact.Value}\"}}";
        }
    }
}
