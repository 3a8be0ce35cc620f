/*
 * A key/value pair for sections whose string form comes entirely from the IFactConverter passed in
 * at construction, so the same fact renders as Teams JSON or as a Slack mrkdwn object depending on
 * that converter.
 */
using PriraLix.Markdown;

namespace PriraLix
{
    public class Fact
    {
        private readonly IFactConverter _factConverter;

        public Fact(string key, MarkdownElement value,IFactConverter factConverter)
        {
            Key                = key;
            Value              = value;
            _factConverter     = factConverter;
        }
        public string          Key   { get; set; }
        public MarkdownElement Value { get; set; }

        public override string ToString()
        {
            // Fails if the fact was built with a null converter, because the call goes straight to
            // it.
            return _factConverter.ConvertToString(this);
        }
    }
}
