/*
 * Groups an optional title, optional text and a list of facts. Rendering is handed to the section
 * converter passed in, so the same section becomes MessageCard JSON or a Slack block.
 */
using System.Collections.Generic;
using PriraLix.Markdown;

namespace PriraLix
{
    public class Section
    {
        private readonly ISectionConverter _sectionConverter;
        /// <summary>
        /// Readonly field, so facts are added to this list rather than replacing it.
        /// </summary>
        public readonly  List<Fact>        Facts = [];
        /// <summary>
        /// The Teams converter writes this as startGroup; the Slack converter does not read it.
        /// </summary>
        public           bool              IsStartGroup;

        public Section(MarkdownElement title, MarkdownElement text, ISectionConverter sectionConverter)
        {
            Title             = title;
            Text              = text;
            _sectionConverter = sectionConverter;
        }
        public MarkdownElement Title { get; set; }
        public MarkdownElement Text  { get; set; }

        public override string ToString()
        {
            return _sectionConverter.ConvertToString(this);
        }
    }
}
