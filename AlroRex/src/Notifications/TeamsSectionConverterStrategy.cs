/*
 * Writes one MessageCard section as JSON: startGroup as a lowercase boolean, then title and text
 * only when non-null, then a facts array built from each fact's string form.
 */
using Newtonsoft.Json;
using System;

namespace AlroRex.Notifications
{
    public class TeamsSectionConverterStrategy : ISectionConverter
    {
        public string ConvertToString(Section section)
        {
            // bool.ToString gives "True" or "False", so lowercasing is needed for a valid JSON
            // literal.
            var start = "\"startGroup\": " + section.IsStartGroup.ToString().ToLower();

            var title = string.Empty;
            if (section.Title != null)
            {
                title = string.Format("\"title\": {0}", JsonConvert.ToString(Convert.ToString(section.Title)));
            }

            var text = string.Empty;
            if (section.Text != null)
            {
                text = string.Format("\"text\": {0}", JsonConvert.ToString(Convert.ToString(section.Text)));
            }

            // Add Facts
            var messageBody = string.Empty;
            if (section.Facts.Count > 0)
            {
                messageBody = ",\"facts\": [";
                foreach (var fact in section.Facts)
                {
                    messageBody += string.Format("{0},", fact);
                }
                // Drops the comma after the last fact. The leading comma already in messageBody
                // joins the array to the earlier fields, which works because startGroup is always
                // present.
                messageBody = messageBody.Substring(0, messageBody.Length - 1);
                messageBody += "]";
            }

            var section_text = "{" + start + (title.Length > 0 ? "," + title : string.Empty) + (text.Length > 0 ? "," + text : string.Empty) + messageBody + "}";

            return section_text;
        }
    }
}
