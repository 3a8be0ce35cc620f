/*
 * Markdown text with formatting flags. ToString hands the element to the converter passed in, so
 * the same string renders as Slack mrkdwn or as Teams markdown.
 */
namespace PriraLix.Markdown
{
    public class MarkdownString: MarkdownElement
    {
        #region Private members
        private readonly IMarkdownConverter _markdownConverter;
        #endregion
        #region Ctor        
        /// <summary>
        /// Leaves Text empty and every flag false; callers set the public fields afterwards.
        /// </summary>
        public MarkdownString(IMarkdownConverter markdownConverter)
        {
            _markdownConverter = markdownConverter;
        }
        /// <summary>
        /// All flags default to false, so new MarkdownString("x", converter) renders as plain x
        /// with no marks.
        /// </summary>
        public MarkdownString(string text, IMarkdownConverter markdownConverter, bool isBold = false, bool isItalic = false, bool isStrikeThrough = false, bool isBulletedList = false)
        {
            Text = text;
            _markdownConverter = markdownConverter;
            IsBold = isBold;
            IsBulletedList = isBulletedList;
            IsItalic = isItalic;
            IsStrikeThrough = isStrikeThrough;
        }
        #endregion
        #region Public methods
        public override string ToString()
        {
            return _markdownConverter.ConvertMarkdownToString(this);
        }
        #endregion
    }
}
