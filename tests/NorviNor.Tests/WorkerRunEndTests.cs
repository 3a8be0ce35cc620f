using System;
using System.Diagnostics;
using AlroRex.Events;
using Xunit;

namespace NorviNor.Tests
{
    public class WorkerRunEndTests
    {
        [Fact]
        public void EndOfRunEntriesCarryTheSameCountsInTheirOwnFormats()
        {
            var elapsed = new TimeSpan(1, 2, 3);

            string audit = Worker.BuildSyncEndAuditDetails("Scheduled", true, elapsed, 1, 2, 3, 4, 5);
            var (message, type, eventId) = Worker.BuildSyncEndEventLogEntry(false, elapsed, 1, 2, 3, 4, 5);

            Assert.Equal("Trigger=Scheduled; Outcome=Failed; Duration=01:02:03; PublishedApps=1; PublishedUpdates=2; PublishedCves=3; IntuneAppsChanged=4; IntuneUpdatesChanged=5", audit);
            Assert.Equal("End of synchronization. Duration: 01:02:03; Published apps: 1; Published updates: 2; Published CVEs: 3; Intune apps changed: 4; Intune updates changed: 5", message);
            Assert.Equal(EventLogEntryType.Information, type);
            Assert.Equal(VelverenEventIds.EndOfSync.Id, eventId.Id);
        }
    }
}
