using AlroRex.Notifications;
using Xunit;

namespace AlroRex.Tests
{
    public class NotificationTests
    {
        [Fact]
        public void SlackMarkdown_WrapsEmphasisAroundLinksAndEscapesNewlines()
        {
            var slack = new SlackMrkdwnConverterStrategy();

            Assert.Equal("*<https://example.test/kb|Release notes>*", new MarkdownLink("Release notes", "https://example.test/kb", slack) { IsBold = true }.ToString());
            Assert.Equal("Release notes", new MarkdownLink("Release notes", " ", slack).ToString());
            Assert.Equal("• ~_line one\\nline two_~", new MarkdownString("line one\r\nline two", slack, isItalic: true, isStrikeThrough: true, isBulletedList: true).ToString());
        }
    }
}
