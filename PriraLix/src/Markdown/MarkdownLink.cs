/*
 * A link whose display text is kept in Text. ToString hands the link to the converter passed in,
 * so its syntax depends on the target platform.
 */
namespace PriraLix.Markdown
{
    public class MarkdownLink : MarkdownElement
    {
        #region Private members
        private readonly IMarkdownConverter _markdownConverter;
        #endregion
        #region Public members
        public string Url = string.Empty;
        #endregion
        /// <summary>
        /// The display text goes into the inherited Text field, which is where both converters read
        /// it from.
        /// </summary>
        public MarkdownLink(string displayText, string url,IMarkdownConverter markdownConverter)
        {
            Text              = displayText;
            Url               = url;
            _markdownConverter = markdownConverter;
        }
        public override string ToString()
        {
            return _markdownConverter.ConvertMarkdownToString(this);
        }
    }
}
