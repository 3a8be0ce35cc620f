/*
 * Builds a Slack blocks payload as a hand-written JSON string. The payload holds a header block
 * with the title as plain text and a mrkdwn section with the body. After these comes the string
 * form of each non-empty section, all inside the "blocks" array.
 */
using Newtonsoft.Json;
using System;
using System.Collections.Generic;
using System.Text;

namespace AlroRex.Notifications
{
    public class SlackMessage : IMessage
    {
        public List<Section> Sections { get; } = new List<Section>();
        public string Title { get; set; } = string.Empty;

        public SlackMessage()
        { }

        public SlackMessage(string title, MarkdownElement text)
        {
            Title = title;
            Text = text;
        }

        public MarkdownElement Text { get; set; }

        public override string ToString()
        {
            var stb = new StringBuilder("{");

            stb.Append("\"blocks\":[");

            // Title
            stb.Append("{");
            stb.Append("\"type\": \"header\",");
            stb.Append("\"text\": {");
            stb.Append("\"type\": \"plain_text\",");
            stb.Append("\"text\": " + JsonConvert.ToString(Title ?? string.Empty) + ",");
            stb.Append("\"emoji\": true");
            stb.Append("}");
            stb.Append("},");

            // Text
            stb.Append("{");
            stb.Append("\"type\": \"section\",");
            stb.Append("\"text\": {");
            stb.Append("\"type\": \"mrkdwn\",");
            // Convert.ToString turns a null Text into an empty string, so this section block is
            // always emitted, possibly with empty text.
            stb.Append(string.Format("\"text\": {0}", JsonConvert.ToString(Convert.ToString(Text))));
            stb.Append("}");
            stb.Append("}");

            // Add Sections
            foreach (var section in Sections)
            {
                // Sections render themselves through ToString; empty results are skipped, so no
                // stray comma or empty element enters the array.
                var sectionText = section.ToString();
                if (!string.IsNullOrEmpty(sectionText))
                {
                    stb.Append(", " + sectionText);
                }
            }

            stb.Append("]");

            stb.Append("}");

            return stb.ToString();
        }
    }
}
