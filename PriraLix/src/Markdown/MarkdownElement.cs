/*
 * Shared text and formatting flags that both markdown converters read to choose the wrapping marks
 * and the bullet prefix.
 */
namespace PriraLix.Markdown
{
    public abstract class MarkdownElement
    {
        public bool IsBold;
        public bool IsBulletedList;
        public bool IsItalic;
        public bool IsStrikeThrough;
        public string Text = string.Empty;
    }
}
