/*
 * Builds a Slack Block Kit payload as a JSON string: a header block with the title, a mrkdwn
 * section with Text, then one block for each section whose rendering is non-empty. Sections render
 * through their own converter, and Text renders through its markdown converter.
 */
using System.Collections.Generic;
using System.Text;
using Newtonsoft.Json;
using PriraLix.Markdown;

namespace PriraLix.Slack;

public class SlackMessage : IMessage
{
    #region Public Data Properties
    public string     Title    { get; set; } = string.Empty;
    public List<Section> Sections { get; } = [];
    #endregion

    #region Ctor
    public SlackMessage()
    {
    }

    public SlackMessage(string title, MarkdownElement text)
    {
        Title = title;
        Text  = text;
    }

    #endregion

    #region Properties

    public MarkdownElement Text { get; set; }

    #endregion

    #region Public methods

    public override string ToString()
    {
        var msg = new StringBuilder("{");
        msg.Append(@"""blocks"":[");
        msg.Append("{");
        msg.Append(@"""type"": ""header"",");
        msg.Append(@"""text"": {");
        msg.Append(@"""type"": ""plain_text"",");
        // Title is JSON-escaped, so quotes or backslashes in it keep the payload valid.
        msg.Append(@"""text"": " + JsonConvert.ToString(Title ?? string.Empty) + ",");
        msg.Append(@"""emoji"": true");
        msg.Append("}");
        msg.Append(@"},");
        msg.Append("{");
        msg.Append(@"""type"": ""section"",");
        msg.Append(@"""text"": {");
        msg.Append(@"""type"": ""mrkdwn"",");
        // Text is rendered by its converter; if Text is null, string.Format inserts an empty
        // string, giving "text": "".
        msg.Append(string.Format(@"""text"": ""{0}""", Text));
        msg.Append("}");
        msg.Append("}");
        foreach (var section in Sections)
        {
            var sectionContent = section.ToString();
            // The Slack section converter returns an empty string for a section with nothing to
            // show, so such sections are skipped and no stray comma is written.
            if (!string.IsNullOrEmpty(sectionContent))
            {
                msg.Append(", " + sectionContent);
            }
        }
        msg.Append("]");
        msg.Append("}");
        return msg.ToString();
    }

    #endregion
}
