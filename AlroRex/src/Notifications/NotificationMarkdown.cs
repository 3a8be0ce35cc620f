/*
 * Models notification content as text elements with bold, italic, strike-through and bullet flags,
 * plus links, key/value facts and titled sections that hold facts. None of these types formats
 * itself. ToString hands the object to an injected converter, so the same content can be rendered
 * for different chat targets. The Slack and Teams strategies wrap each element's text in that
 * platform's markers, opening them in a header and closing them in a footer.
 */
using System;
using System.Collections.Generic;

namespace AlroRex.Notifications
{
    /// <summary>
    /// Holds shared status symbols and a date pattern; in the pattern, the letters after the time
    /// are literal text, and no time-zone conversion is applied.
    /// </summary>
    public class Constants
    {
        public const char _bulletListCharacter = '•';
        public const char _nokCharacter = '❌';
        public const char _okCharacter = '✅';
        public const char _pausedCharacter = '⏸';
        public const char _warningCharacter = '⚠';
        public const string DateTimeFormat = "M/d/y h:mm:ss tt UTC";
    }

    /// <summary>
    /// The output format depends entirely on which IFactConverter is passed in.
    /// </summary>
    public class Fact(string key, MarkdownElement value, IFactConverter factConverter)
    {
        private readonly IFactConverter _factConverter = factConverter;

        public string Key { get; set; } = key;

        public MarkdownElement Value { get; set; } = value;

        public override string ToString()
        {
            return _factConverter.ConvertToString(this);
        }
    }

    public class Section
    {
        /// <summary>
        /// The field is readonly but the list is not, so facts are added after the section is
        /// constructed.
        /// </summary>
        public readonly List<Fact> Facts = [];

        private readonly ISectionConverter _sectionConverter;

        public bool IsStartGroup = false;

        public Section(MarkdownElement title, MarkdownElement text, ISectionConverter sectionConverter)
        {
            this.Title = title;
            this.Text = text;
            this._sectionConverter = sectionConverter;
        }

        public MarkdownElement Text { get; set; }

        public MarkdownElement Title { get; set; }

        public override string ToString()
        {
            return this._sectionConverter.ConvertToString(this);
        }
    }

    /// <summary>
    /// The flags are independent and can be combined; converters read them to decide which markers
    /// to emit around Text.
    /// </summary>
    public abstract class MarkdownElement
    {
        public bool IsBold;
        public bool IsBulletedList;
        public bool IsItalic;
        public bool IsStrikeThrough;
        public string Text = string.Empty;
    }

    public class MarkdownLink : MarkdownElement
    {
        private readonly IMarkdownConverter _markdownConverter;
        public string Url = string.Empty;

        public MarkdownLink(string displayText, string url, IMarkdownConverter markdownConverter)
        {
            this.Text = displayText;
            this.Url = url;
            this._markdownConverter = markdownConverter;
        }

        public override string ToString()
        {
            return this._markdownConverter.ConvertMarkdownToString(this);
        }
    }

    public class MarkdownString : MarkdownElement
    {
        private readonly IMarkdownConverter _markdownConverter;

        /// <summary>
        /// Leaves Text empty and all formatting flags false, for callers that fill the fields in
        /// later.
        /// </summary>
        public MarkdownString(IMarkdownConverter markdownConverter)
        {
            this._markdownConverter = markdownConverter;
        }

        public MarkdownString(string text, IMarkdownConverter markdownConverter, bool isBold = false, bool isItalic = false, bool isStrikeThrough = false, bool isBulletedList = false)
        {
            this.Text = text;
            this._markdownConverter = markdownConverter;
            this.IsBold = isBold;
            this.IsBulletedList = isBulletedList;
            this.IsItalic = isItalic;
            this.IsStrikeThrough = isStrikeThrough;
        }

        public override string ToString()
        {
            return this._markdownConverter.ConvertMarkdownToString(this);
        }
    }
}

namespace AlroRex.Notifications
{
    public class SlackMrkdwnConverterStrategy : IMarkdownConverter
    {
        /// <summary>
        /// Returns the given markdown as a markdown url according to Slack's mrkdwn syntax
        /// </summary>
        public string ConvertMarkdownToString(MarkdownLink markdownLink)
        {
            // Without a URL, only the styled text is written, so no empty link syntax appears.
            if (string.IsNullOrWhiteSpace(markdownLink.Url))
            {
                return this.GetHeader(markdownLink) + markdownLink.Text + this.GetFooter(markdownLink);
            }

            return string.Format("{0}<{1}|{2}>{3}",
                this.GetHeader(markdownLink),
                markdownLink.Url,
                markdownLink.Text,
                this.GetFooter(markdownLink));
        }

        /// <summary>
        /// Returns the markdown element's text in Slack's 'mrkdwn' format.
        /// </summary>
        public string ConvertMarkdownToString(MarkdownString markdownString)
        {
            // escape any newlines in the text since they interfere with the markdown syntax
            var message = markdownString.Text.Replace("\r\n", @"\n")
                                             .Replace("\r", @"\n")
                                             .Replace("\n", @"\n");

            // Each newline has already been turned into a backslash and "n", and "\r\n" is
            // replaced first so it yields one escape instead of two.
            return string.Format("{0}{1}{2}",
                this.GetHeader(markdownString),
                message,
                this.GetFooter(markdownString));
        }

        /// <summary>
        /// Closes the markers in reverse of the order in which the header opened them, so bold and
        /// italic "hi" renders as "_*hi*_". The bullet appears only in the header.
        /// </summary>
        private string GetFooter(MarkdownElement markdownElement)
        {
            var italicsMarker = markdownElement.IsItalic ? "_" : string.Empty;

            var boldMarker = markdownElement.IsBold ? "*" : string.Empty;

            var strikeThroughMarker = markdownElement.IsStrikeThrough ? "~" : string.Empty;

            return boldMarker + italicsMarker + strikeThroughMarker;
        }

        /// <summary>
        /// The bullet comes first, so it sits outside all the style markers.
        /// </summary>
        private string GetHeader(MarkdownElement markdownElement)
        {
            var italicsMarker = markdownElement.IsItalic ? "_" : string.Empty;

            var boldMarker = markdownElement.IsBold ? "*" : string.Empty;

            var strikeThroughMarker = markdownElement.IsStrikeThrough ? "~" : string.Empty;

            var bulletPoint = markdownElement.IsBulletedList ? string.Format("{0} ", Constants._bulletListCharacter) : string.Empty;

            return bulletPoint + strikeThroughMarker + italicsMarker + boldMarker;
        }
    }
}

namespace AlroRex.Notifications
{
    /// <summary>
    /// Follows the same structure as the Slack strategy, but with "**" for bold, "*" for italic,
    /// "--" for strike-through and links written as [text](url).
    /// </summary>
    public class TeamsMrkdwnConverterStrategy : IMarkdownConverter
    {
        /// <summary>
        /// Returns the given markdown as a markdown url according to Teams' Markdown syntax
        /// </summary>
        public string ConvertMarkdownToString(MarkdownLink markdownLink)
        {
            if (string.IsNullOrWhiteSpace(markdownLink.Url))
            {
                return this.GetHeader(markdownLink) + markdownLink.Text + this.GetFooter(markdownLink);
            }

            return string.Format("{0}[{1}]({2}){3}",
                this.GetHeader(markdownLink),
                markdownLink.Text,
                markdownLink.Url,
                this.GetFooter(markdownLink));
        }

        /// <summary>
        /// Returns the markdown element's text in Teams' Markdown format.
        /// </summary>
        public string ConvertMarkdownToString(MarkdownString markdownString)
        {
            // We do not remove any newlines, Teams supports Markdown in the text body
            return string.Format("{0}{1}{2}",
                this.GetHeader(markdownString),
                markdownString.Text,
                this.GetFooter(markdownString));
        }

        /// <summary>
        /// Closes the markers in reverse order, so bold and italic "hi" becomes "***hi***": the
        /// header writes "*" then "**", and the footer writes "**" then "*".
        /// </summary>
        private string GetFooter(MarkdownElement markdownElement)
        {
            var italicsMarker = markdownElement.IsItalic ? "*" : string.Empty;

            var boldMarker = markdownElement.IsBold ? "**" : string.Empty;

            var strikeThroughMarker = markdownElement.IsStrikeThrough ? "--" : string.Empty;

            return boldMarker + italicsMarker + strikeThroughMarker;
        }

        private string GetHeader(MarkdownElement markdownElement)
        {
            var italicsMarker = markdownElement.IsItalic ? "*" : string.Empty;

            var boldMarker = markdownElement.IsBold ? "**" : string.Empty;

            var strikeThroughMarker = markdownElement.IsStrikeThrough ? "--" : string.Empty;

            var bulletPoint = markdownElement.IsBulletedList ? string.Format("{0} ", Constants._bulletListCharacter) : string.Empty;

            return bulletPoint + strikeThroughMarker + italicsMarker + boldMarker;
        }
    }
}
