/*
 * Renders markdown elements in Slack mrkdwn. Links become <url|text>, and strings have every line
 * break turned into the two-character sequence backslash-n. Both are wrapped in marks from
 * GetHeader and GetFooter, which follow the element's flags.
 */
namespace PriraLix.Markdown;
public class SlackMrkdwnConverterStrategy : IMarkdownConverter
{
    public string ConvertMarkdownToString(MarkdownLink markdownLink)
    {
        // The link is wrapped with the same formatting marks as plain strings.
        return $"{GetHeader(markdownLink)}<{markdownLink.Url}|{markdownLink.Text}>{GetFooter(markdownLink)}";
    }

    public string ConvertMarkdownToString(MarkdownString markdownString)
    {
        var text = markdownString.Text;
        // Slack does not honor a CRLF so replace with \n
        text = text.Replace("\r\n", "\\n").Replace("\r", "\\n").Replace("\n", "\\n");
        return $"{GetHeader(markdownString)}{text}{GetFooter(markdownString)}";
    }


    /// <summary>
    /// Opening marks run bullet, strike, italic, bold, and GetFooter closes them in reverse order
    /// so they nest. Example: bold italic x gives _*x*_, and with the bullet flag set it gives "•
    /// _*x*_".
    /// </summary>
    private string GetHeader(MarkdownElement markdownElement)
    {
        var italicsMark      = markdownElement.IsItalic ? "_" : string.Empty;
        var boldMark         = markdownElement.IsBold ? "*" : string.Empty;
        var strikThruMark    = markdownElement.IsStrikeThrough ? "~" : string.Empty;
        var bulletListString = markdownElement.IsBulletedList ? $"{Constants._bulletListCharacter} " : string.Empty;
        return $"{bulletListString}{strikThruMark}{italicsMark}{boldMark}";
    }

    private string GetFooter(MarkdownElement markdownElement)
    {
        var italicsMark   = markdownElement.IsItalic ? "_" : string.Empty;
        var boldMark      = markdownElement.IsBold ? "*" : string.Empty;
        var strikThruMark = markdownElement.IsStrikeThrough ? "~" : string.Empty;
        return $"{boldMark}{italicsMark}{strikThruMark}";
    }
}
