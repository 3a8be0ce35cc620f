/*
 * Renders markdown elements for Teams: links as [text](url) and strings unchanged. Both are
 * wrapped in marks in the same nested order as the Slack converter, but with Teams symbols.
 */
namespace PriraLix.Markdown;
public class TeamsMrkdwnConverterStrategy : IMarkdownConverter
{
    public string ConvertMarkdownToString(MarkdownLink markdownLink)
    {
        return $"{GetHeader(markdownLink)}[{markdownLink.Text}]({markdownLink.Url}){GetFooter(markdownLink)}";
    }

    public string ConvertMarkdownToString(MarkdownString markdownString)
    {
        return $"{GetHeader(markdownString)}{markdownString.Text}{GetFooter(markdownString)}";
    }

    #region Private methods

    /// <summary>
    /// Italic is * and bold is **, so bold italic x renders as ***x***; strikethrough is written as
    /// -- on each side.
    /// </summary>
    private string GetHeader(MarkdownElement markdownElement)
    {
        var italicsMark      = markdownElement.IsItalic ? "*" : string.Empty;
        var boldMark         = markdownElement.IsBold ? "**" : string.Empty;
        var strikThruMark    = markdownElement.IsStrikeThrough ? "--" : string.Empty;
        var bulletListString = markdownElement.IsBulletedList ? $"{Constants._bulletListCharacter} " : string.Empty;
        return $"{bulletListString}{strikThruMark}{italicsMark}{boldMark}";
    }

    private string GetFooter(MarkdownElement markdownElement)
    {
        var italicsMark   = markdownElement.IsItalic ? "*" : string.Empty;
        var boldMark      = markdownElement.IsBold ? "**" : string.Empty;
        var strikThruMark = markdownElement.IsStrikeThrough ? "--" : string.Empty;
        return $"{boldMark}{italicsMark}{strikThruMark}";
    }

    #endregion
}
