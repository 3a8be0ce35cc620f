using System;
using System.Collections.Generic;
using System.Linq;
using AlroRex.Helpers;
using AlroRex.Notifications;
using AlroRex.Notifications.Helpers;
using AlroRex.Reporting;
using Xunit;
using static PelbeFen.Enums;

namespace AlroRex.Tests
{
    public class ReportingTests
    {
        [Fact]
        public void SyncResultItem_MapsTargetActionAndCause_AndRoundTrips()
        {
            var failed = SyncResultItem.FromNotification(new Notification(TaskKind.IntuneAppCreationWithLocalContent, "7-Zip", PublishingResult.Failed, Causes.DownloadFailed, "timeout"));
            Assert.Equal(("Intune", "Published", "DownloadFailed", true), (failed.Target, failed.Action, failed.Cause, failed.IsLocalContent));

            var revised = SyncResultItem.FromNotification(new Notification(TaskKind.UpdateRevision, "Update", PublishingResult.Success));
            Assert.Equal(("WSUS", "Revised", ""), (revised.Target, revised.Action, revised.Cause));
            Assert.Equal("ConfigMgr", SyncResultItem.FromNotification(new Notification(TaskKind.PackagePaused, "App", PublishingResult.Warning)).Target);

            var back = revised.ToNotification();
            Assert.Equal((TaskKind.UpdateRevision, PublishingResult.Success, Causes.Success, "WSUS Update Revised"), (back.TaskType, back.Status, back.Cause, back.TaskKindToString()));
        }

        [Fact]
        public void CveReport_ListsPublishedAndFailedUpdates_AndWarningsMatchByTitle()
        {
            var collector = new NotificationCollector();
            collector.Add(new Notification(TaskKind.UpdateFullPublicationWithOnlineContent, "Chrome 1", PublishingResult.Success));
            collector.Add(new Notification(TaskKind.UpdateFullPublicationWithLocalContent, "Zoom 2", PublishingResult.Failed, Causes.LocalFileMissing, "gone"));
            collector.Add(new Notification(TaskKind.LicenseVerification, "Licence", PublishingResult.Warning, Causes.Other, "expires"));

            var report = new PlainTextCveReportBuilder(collector).GetCveTextReport("cves.csv", 3, 2, 0, new List<string> { "CVE-1" });

            Assert.Contains("A total of 1 updates were published", report);
            Assert.Contains("Chrome 1 was published with full content", report);
            Assert.Contains("Zoom 2 has failed to be published with full content: LocalFileMissing : gone", report);
            Assert.Single(collector.GetWarningItems(TaskKind.LicenseVerification, "LICENCE"));
            Assert.Empty(collector.GetWarningItems(TaskKind.UpdateFullPublicationWithLocalContent, "Zoom 2"));
        }

        [Fact]
        public void SupersedenceChains_LeadEachSupersededUpdateToTheNewest_AndStopAtLoops()
        {
            Guid a = Guid.NewGuid(), b = Guid.NewGuid(), c = Guid.NewGuid(), x = Guid.NewGuid(), y = Guid.NewGuid();
            var chains = ConfigMgrDuplicateHelper.BuildSupersedenceChains(new[]
            {
                new ConfigMgrDuplicateHelper.SdpSupersedenceInfo { UpdateId = c, Title = "App 3", SupersededPackages = new List<Guid> { b } },
                new ConfigMgrDuplicateHelper.SdpSupersedenceInfo { UpdateId = b, Title = "App 2", SupersededPackages = new List<Guid> { a } },
                new ConfigMgrDuplicateHelper.SdpSupersedenceInfo { UpdateId = x, Title = "X", SupersededPackages = new List<Guid> { y } },
                new ConfigMgrDuplicateHelper.SdpSupersedenceInfo { UpdateId = y, Title = "Y", SupersededPackages = new List<Guid> { x } },
            }, null);

            Assert.Equal((c, "App 3", 2), (chains[a].LatestUpdateId, chains[a].LatestTitle, chains[a].SupersedenceIndex));
            Assert.Equal((c, 1), (chains[b].LatestUpdateId, chains[b].SupersedenceIndex));
            Assert.False(chains.ContainsKey(c));
            Assert.Equal(y, chains[x].LatestUpdateId);
        }
    }
}
