using AlroRex.Notifications;
using Newtonsoft.Json.Linq;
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

        [Fact]
        public void SlackSections_WithQuotesAndBackslashesInTitleOrText_AreValidJson()
        {
            var slack = new SlackMrkdwnConverterStrategy();
            var message = new SlackMessage("Sync done", new MarkdownString("body", slack));
            message.Sections.Add(new Section(new MarkdownString("Vendor \"A\"", slack), new MarkdownString(@"C:\Temp", slack), new SlackSectionConverterStrategy()));
            message.Sections.Add(new Section(null, new MarkdownString("App \"x64\"", slack), new SlackSectionConverterStrategy()));

            var blocks = JObject.Parse(message.ToString())["blocks"];

            Assert.Equal("Vendor \"A\"\n" + @"C:\Temp", (string)blocks[2]["text"]["text"]);
            Assert.Equal("App \"x64\"", (string)blocks[3]["text"]["text"]);
        }

        [Fact]
        public void TeamsRateLimit_DelaysOnceAWindowHoldsItsMaximum()
        {
            var teams = new AlroRex.Notifications.Helpers.RateLimitEnforcerFactory(PelbeFen.Enums.MessagingSystem.MSTeams).GetInstance();
            var t0 = new System.DateTime(2026, 1, 1, 10, 0, 0);
            for (int i = 0; i < 3; i++)
                teams.MessageSent(t0);
            Assert.Equal(System.TimeSpan.Zero, teams.GetDelay(t0.AddMilliseconds(700)));
            teams.MessageSent(t0);
            Assert.Equal(System.TimeSpan.FromMilliseconds(300), teams.GetDelay(t0.AddMilliseconds(700)));
        }

        [Fact]
        public void IntuneAssignments_ListAllUsersTargetsThatHaveNoGroupName()
        {
            var notification = new Notification(PelbeFen.Enums.TaskKind.IntuneAppCreationWithOnlineContent);
            notification.IntuneAssignments.Add(new Notification.IntuneAssignment(null, "required", default, TordeNia.Intune.deviceAndAppManagementAssignmentTarget.GroupType.AllUsers));
            notification.IntuneAssignments.Add(new Notification.IntuneAssignment("Pilot", "required"));

            Assert.Equal("Required: All Users, Pilot", notification.GetTextFormatedIntuneAssignments(PelbeFen.Enums.MessagingSystem.MSTeams));
        }

        [Fact]
        public void TeamsCard_WithoutTextAndWithAFactsOnlySection_IsValidJson()
        {
            var message = new TeamsMessage { Title = "Sync done" };
            var section = new Section(null, null, new TeamsSectionConverterStrategy());
            section.Facts.Add(new Fact("Version:", new MarkdownString("1.2", new TeamsMrkdwnConverterStrategy()), new TeamsFactConverterStrategy()));
            message.Sections.Add(section);

            var json = JObject.Parse(message.ToString());

            Assert.Null(json["text"]);
            Assert.Equal("1.2", (string)json["sections"][0]["facts"][0]["value"]);
        }
    }
}
