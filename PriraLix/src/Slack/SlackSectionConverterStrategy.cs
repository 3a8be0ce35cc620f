/*
 * Builds one Slack section block. Facts become a fields array. Without facts, the title and text
 * become either a single text object or, when both are present, a two-item fields array. A section
 * with no facts and with empty title and text returns an empty string, which SlackMessage skips.
 */
using System.Linq;
using System.Text;

namespace PriraLix.Slack;
public class SlackSectionConverterStrategy : ISectionConverter
{
    #region Public methods

    public string ConvertToString(Section section)
    {
        // The nested ifs return empty only when all three checks pass; a null element and one with
        // empty Text are treated the same.
        if (!section.Facts.Any())
            if (section.Title == null || string.IsNullOrEmpty(section.Title.Text))
                if (section.Text == null || string.IsNullOrEmpty(section.Text.Text))
                    return string.Empty;
        var sectionString = new StringBuilder();
        sectionString.Append("{");
        sectionString.Append(@"""type"": ""section"",");
        // When there are facts, the title and text are not written at all.
        if (section.Facts.Any())
        {
            sectionString.Append(@"""fields"": [");
            var factSb = new StringBuilder();
            // Each fact renders through its own converter with a trailing comma, and the last
            // comma is trimmed; facts f1 and f2 give [f1,f2].
            foreach (var f in section.Facts) factSb.Append($"{f},");
            var tmp = factSb.ToString();
            sectionString.Append(tmp.Substring(0, tmp.Length - 1));
            sectionString.Append("]");
        }
        else
        {
            var both = section.Title != null && !string.IsNullOrEmpty(section.Title.Text)
                       && section.Text != null && !string.IsNullOrEmpty(section.Text.Text);
            // Two text objects only fit in a fields array; a single one goes under text.
            sectionString.Append(both ? @"""fields"": [" : @"""text"": ");
            if (section.Title != null && !string.IsNullOrEmpty(section.Title.Text))
                sectionString.Append($"{{\"type\": \"mrkdwn\",\n\"text\": \"{section.Title}\"}}");
            if (section.Text != null && !string.IsNullOrEmpty(section.Text.Text))
            {
                // The comma goes in only when a title object was already written, that is, when
                // both is true.
                if (section.Title != null && !string.IsNullOrEmpty(section.Title.Text))
                    sectionString.Append(",");
                sectionString.Append($"{{\"type\": \"mrkdwn\",\n\"text\": \"{section.Text}\"}}");
            }
            if (both)
                sectionString.Append("]");
        }
        sectionString.Append("}");
        return sectionString.ToString();
    }

    #endregion
}
