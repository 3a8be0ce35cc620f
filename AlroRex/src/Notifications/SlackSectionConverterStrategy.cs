using Newtonsoft.Json;
using System;
using System.Linq;
using System.Text;

namespace AlroRex.Notifications
{
    /// <summary>
    /// Builds one chat-service "section" block as a JSON object string, using the string forms of
    /// the section's facts, title and text; the title and text are JSON-escaped.
    /// </summary>
    public class SlackSectionConverterStrategy : ISectionConverter
    {
        public string ConvertToString(Section section)
        {
            // A section with no facts, no title text and no body text yields an empty string
            // instead of an empty block.
            if (!section.Facts.Any() && (section.Title == null || string.IsNullOrEmpty(section.Title.Text)) && (section.Text == null || string.IsNullOrEmpty(section.Text.Text))) return string.Empty;

            StringBuilder sb = new StringBuilder();
            sb.Append("{");
            sb.Append("\"type\": \"section\",");
            // Facts take precedence: when any exist, the title and text are left out and only
            // "fields" is written.
            if (section.Facts.Any())
            {
                sb.Append("\"fields\": [");
                StringBuilder sbFacts = new StringBuilder();

                foreach (Fact fact in section.Facts)
                {
                    sbFacts.Append(string.Format("{0},", fact));
                }

                string facts = sbFacts.ToString();
                // Every fact is followed by a comma, so the last character is cut to leave a
                // comma-separated list; this runs only when at least one fact exists, so the
                // string is never empty here.
                sb.Append(facts.Substring(0, facts.Length - 1));
                sb.Append("]");
            }
            else
            {
                sb.Append("\"text\": ");

                if (section.Title != null && !string.IsNullOrEmpty(section.Title.Text))
                {
                    sb.Append(string.Format("{{\"type\": \"mrkdwn\",\n\"text\": {0}}}", JsonConvert.ToString(Convert.ToString(section.Title))));
                }
                    

                if (section.Text != null && !string.IsNullOrEmpty(section.Text.Text))
                {
                    // When a title object was written before it, the text is joined onto that
                    // object's string, since "text" holds a single object: the escaped text,
                    // without its opening quote, takes the place of the title's closing quote.
                    if (section.Title != null && !string.IsNullOrEmpty(section.Title.Text))
                    {
                        sb.Length -= 2;
                        sb.Append(string.Format("\\n{0}}}", JsonConvert.ToString(Convert.ToString(section.Text)).Substring(1)));
                    }
                    else
                        sb.Append(string.Format("{{\"type\": \"mrkdwn\",\n\"text\": {0}}}", JsonConvert.ToString(Convert.ToString(section.Text))));
                }
                    
            }
            

            sb.Append("}");

            return sb.ToString();
        }
    }
}
