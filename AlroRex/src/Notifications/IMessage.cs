/*
 * Declares a message with a title, markdown text, a list of sections and a string rendering.
 */
using System.Collections.Generic;
using System.Dynamic;

namespace AlroRex.Notifications
{
    public interface IMessage
    {
        List<Section> Sections { get; }
        MarkdownElement Text { get; set; }
        string Title { get; set; }

        string ToString();
    }
}
