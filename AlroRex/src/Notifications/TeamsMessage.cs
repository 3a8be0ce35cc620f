/*
 * Builds a MessageCard payload as a JSON string. It always holds the context and type markers and
 * the escaped title. The body text is added only when Text is set, and a sections array only when
 * sections exist, each written by the section's own ToString.
 */
using Newtonsoft.Json;
using System;
using System.Collections.Generic;

namespace AlroRex.Notifications
{
    public class TeamsMessage : IMessage
    {
        public List<Section> Sections { get; } = new List<Section>();
        public string Title { get; set; } = string.Empty;

        public TeamsMessage()
        { }

        public TeamsMessage(string title, MarkdownElement text)
        {
            Title = title;
            Text = text;
        }

        public MarkdownElement Text { get; set; }

        public override string ToString()
        {
            var contextPart = "\"@context\": \"https://schema.org/extensions\"";

            var typePart = "\"@type\": \"MessageCard\"";

            var titlePart = "\"title\": " + JsonConvert.ToString(Title ?? string.Empty);

            var textPart = string.Empty;
            if (Text != null)
            {
                textPart = string.Format("\"text\": {0}", JsonConvert.ToString(Convert.ToString(Text)));
            }

            // The text part gets its leading comma only when present, so the object stays valid
            // without a body.
            var message = "{" + contextPart + "," + typePart + "," + titlePart + (string.IsNullOrEmpty(textPart) ? string.Empty : ("," + textPart));

            // Add Sections
            var sectionsPart = string.Empty;
            if (Sections.Count > 0)
            {
                sectionsPart = "\"sections\": [";
                foreach (var section in Sections)
                {
                    sectionsPart += string.Format("{0},", section);
                }
                // Removes the comma left after the last section. Example: two sections give
                // "[s1,s2," which becomes "[s1,s2]".
                sectionsPart = sectionsPart.Substring(0, sectionsPart.Length - 1);
                sectionsPart += "]";
            }

            message += (string.IsNullOrEmpty(sectionsPart) ? string.Empty : ("," + sectionsPart)) + "}";

            return message;
        }
    }
}
