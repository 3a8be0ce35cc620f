using AlroRex.Notifications;
using AlroRex.Settings;
using Xunit;
using static PelbeFen.Enums;

namespace AlroRex.Tests
{
    public class PublishingReportTests
    {
        private static Notificator SyncRun()
        {
            var notificator = new Notificator(new CoreSettings(), null);
            notificator.Add(new Notification(TaskKind.UpdateFullPublicationWithOnlineContent, "Chrome 120", PublishingResult.Success));
            notificator.Add(new Notification(TaskKind.PackageCreationWithLocalContent, "Zoom 5", PublishingResult.Failed, Causes.Other, "timeout"));
            notificator.Add(new Notification(TaskKind.UpdatePaused, "Firefox 121", PublishingResult.Warning));
            return notificator;
        }

        [Fact]
        public void TextReport_ListsPublishedAndFailedItems_WithTheErrorOfOtherCauses()
        {
            var notificator = SyncRun();

            var wsus = notificator.GetTextReport(LogTextReportType.WsusUpdate);
            Assert.Contains("A total of 1 update was published with full content, 0 updates were published with Metadata only", wsus);
            Assert.Contains("Chrome 120 was published with full content\t", wsus);
            Assert.Contains("No updates were revised.", wsus);

            var configMgr = notificator.GetTextReport(LogTextReportType.ConfigMgrApp);
            Assert.Contains("No applications were published into ConfigMgr.", configMgr);
            Assert.Contains("Zoom 5 has failed to be published into ConfigMgr (using local content): Other - timeout", configMgr);
            Assert.DoesNotContain("*** Successes ***", notificator.GetTextReport(LogTextReportType.IntuneApp));
        }

        [Fact]
        public void HtmlReports_ShowPublishedFailedAndPausedItems()
        {
            var notificator = SyncRun();

            var classic = notificator.GetHtmlReport();
            Assert.Contains("Chrome 120", classic);
            Assert.Contains("Other - timeout", classic);
            Assert.Contains("Paused Updates", classic);
            Assert.Contains("Firefox 121", classic);
            Assert.DoesNotContain("Delayed ConfigMgr Applications", classic);
            Assert.EndsWith("</html>", classic);

            notificator.IsMissingSccmConsole = true;
            var modern = notificator.GetModernHtmlReport();
            Assert.Contains("Environment Errors", modern);
            Assert.Contains("Paused Updates", modern);
            Assert.Contains("Firefox 121", modern);
            Assert.DoesNotContain("Paused ConfigMgr Applications", modern);
        }
    }
}
