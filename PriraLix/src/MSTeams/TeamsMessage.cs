/*
 * Builds a MessageCard JSON string by hand: a fixed context and type, the title, then optional
 * text and optional sections joined by commas. Text renders through its markdown converter, and
 * each section renders through its own section converter, so the output depends on the converters
 * the caller wired in.
 */
using System.Collections.Generic;
using Newtonsoft.Json;
using PriraLix.Markdown;

namespace PriraLix.MSTeams;

/// <summary>
/// Legacy MessageCard JSON built by string concatenation; only the title is escaped here.
/// </summary>
public class TeamsMessage : IMessage
{
    #region Public Data Properties
    public string     Title    { get; set; } = string.Empty;
    public List<Section> Sections { get; } = [];
    #endregion

    #region Ctor
    public TeamsMessage()
    {
    }

    public TeamsMessage(string title, MarkdownElement text)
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
        var context = @"""@context"": ""https://schema.org/extensions""";
        var type    = @"""@type"": ""MessageCard""";
        // JsonConvert.ToString returns the value already wrapped in quotes, so none are added
        // here; a null title becomes "".
        var title   = @"""title"": " + JsonConvert.ToString(Title ?? string.Empty);

        var text = string.Empty;
        // When Text is null the text key is left out entirely.
        if (Text != null)
            text = $@"""text"": ""{Text}""";

        var sections = string.Empty;
        // Every section is appended with a trailing comma, and the last comma is then trimmed;
        // sections a and b give "sections": [a,b].
        if (Sections.Count > 0)
        {
            sections = @"""sections"": [";
            foreach (var section in Sections) sections += $"{section},";
            sections = sections.Substring(0, sections.Length - 1); //Remove the last redundant comma
            sections += "]"; //Add the closing square bracket
        }
        // Each optional part gets its leading comma only when present, so a message with only a
        // title yields {context,type,title}.
        return "{" + context + "," + type + "," + title + (!string.IsNullOrEmpty(text)
                                                              ? "," + text
                                                              : string.Empty) + (!string.IsNullOrEmpty(sections)
                                                                           ? ","         + sections
                                                                           : string.Empty) + "}";
    }

    #endregion
}
