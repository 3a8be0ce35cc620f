using System.Linq;
using Newtonsoft.Json;
using Newtonsoft.Json.Linq;
using PriraLix;
using PriraLix.Markdown;
using PriraLix.MSTeams;
using PriraLix.Slack;
using Xunit;

namespace PriraLix.Tests
{
    public class MessageTests
    {
        [Fact]
        public void TeamsMessageCardHoldsTitleTextSectionsAndFacts()
        {
            var md = new TeamsMrkdwnConverterStrategy();
            var message = new TeamsMessage("Sync done", new MarkdownString("All good", md));
            var section = new Section(new MarkdownString("Vendor", md), null, new TeamsSectionConverterStrategy()) { IsStartGroup = true };
            section.Facts.Add(new Fact("Version:", new MarkdownString("1.2", md, isBold: true), new TeamsFactConverterStrategy()));
            message.Sections.Add(section);

            var json = JObject.Parse(message.ToString());

            Assert.Equal("MessageCard", (string)json["@type"]);
            Assert.Equal("Sync done", (string)json["title"]);
            Assert.Equal("All good", (string)json["text"]);
            var s = json["sections"][0];
            Assert.True((bool)s["startGroup"]);
            Assert.Equal("Vendor", (string)s["title"]);
            Assert.Null(s["text"]);
            Assert.Equal("**1.2**", (string)s["facts"][0]["value"]);
        }

        [Fact]
        public void SlackMessageSkipsEmptySectionsAndWritesFactsAsFields()
        {
            var md = new SlackMrkdwnConverterStrategy();
            var converter = new SlackSectionConverterStrategy();
            var message = new SlackMessage("Sync done", new MarkdownString("line1\r\nline2", md));
            message.Sections.Add(new Section(null, new MarkdownString(md), converter));
            var withFacts = new Section(null, null, converter);
            withFacts.Facts.Add(new Fact("Size", new MarkdownString("3 MB", md), new SlackFactConverterStrategy()));
            withFacts.Facts.Add(new Fact("Type", new MarkdownString("Update", md), new SlackFactConverterStrategy()));
            message.Sections.Add(withFacts);
            message.Sections.Add(new Section(null, new MarkdownString("body", md), converter));

            var blocks = (JArray)JObject.Parse(message.ToString())["blocks"];

            Assert.Equal(4, blocks.Count);
            Assert.Equal("Sync done", (string)blocks[0]["text"]["text"]);
            Assert.Equal("line1\nline2", (string)blocks[1]["text"]["text"]);
            Assert.Equal(2, ((JArray)blocks[2]["fields"]).Count);
            Assert.Equal("Type:\tUpdate", (string)blocks[2]["fields"][1]["text"]);
            Assert.Equal("body", (string)blocks[3]["text"]["text"]);
        }

        [Fact]
        public void SlackMessageWithAQuotedTitleAndATitledSectionIsValidJson()
        {
            var md = new SlackMrkdwnConverterStrategy();
            var message = new SlackMessage("Sync \"done\" \\ ok", new MarkdownString("body", md));
            message.Sections.Add(new Section(new MarkdownString("Vendor", md), new MarkdownString("Updated", md), new SlackSectionConverterStrategy()));

            var blocks = (JArray)JObject.Parse(message.ToString())["blocks"];

            Assert.Equal("Sync \"done\" \\ ok", (string)blocks[0]["text"]["text"]);
            Assert.Equal(new[] { "Vendor", "Updated" }, blocks[2]["fields"].Select(f => (string)f["text"]));
        }

        [Fact]
        public void EachFlavourNestsItsMarksAndLinks()
        {
            var slack = new SlackMrkdwnConverterStrategy();
            var teams = new TeamsMrkdwnConverterStrategy();

            Assert.Equal("~_*x*_~", new MarkdownString("x", slack, true, true, true).ToString());
            Assert.Equal("\u2022 <https://u|CVE-1>", new MarkdownLink("CVE-1", "https://u", slack) { IsBulletedList = true }.ToString());
            Assert.Equal("--***x***--", new MarkdownString("x", teams, true, true, true).ToString());
            Assert.Equal("*[CVE-1](https://u)*", new MarkdownLink("CVE-1", "https://u", teams) { IsItalic = true }.ToString());
        }

        [Fact]
        public void AdaptiveCardColumnTableOmitsNullsAndDropsHeadersWhenHidden()
        {
            var table = new ColumnSetTable { Headers = ["App", "Version"], Rows = [["A", "1"], ["B"]] };
            var card = new TeamsAdaptiveCardMessage
            {
                Attachments = [new TeamsMessageAttachment { Content = new TeamsMessageContent { Body = [table.ToTeamsMessageColumnSet(false)] } }]
            };

            var json = JObject.Parse(JsonConvert.SerializeObject(card));

            var content = json["attachments"][0]["content"];
            Assert.Equal("1.5", (string)content["version"]);
            Assert.Equal("Full", (string)content["msteams"]["width"]);
            var columns = content["body"][0]["columns"];
            Assert.Equal(new[] { "A", "B" }, columns[0]["items"].Select(i => (string)i["text"]));
            Assert.Equal(new[] { "1" }, columns[1]["items"].Select(i => (string)i["text"]));
            Assert.Null(columns[0]["items"][0]["weight"]);

            var header = JObject.FromObject(table.ToTeamsMessageColumnSet(true).Columns[0].Items[0]);
            Assert.Equal("bolder", (string)header["weight"]);
            Assert.Equal("App", (string)header["text"]);
        }
    }
}
