/*
 * Message contract with a title, markdown body text and a list of sections, rendered through
 * ToString.
 */
using PriraLix.Markdown;
using System.Collections.Generic;


namespace PriraLix
{
    public interface IMessage
    {
        string Title { get; set; }

        MarkdownElement Text { get; set; }

        List<Section> Sections { get; }

        string ToString();
    }
}
