namespace PriraLix.Markdown
{
    /// <summary>
    /// One overload per markdown element kind, so each output format renders both.
    /// </summary>
    public interface IMarkdownConverter
    {
        string ConvertMarkdownToString(MarkdownLink markdownLink);

        string ConvertMarkdownToString(MarkdownString markdownString);
    }
}
