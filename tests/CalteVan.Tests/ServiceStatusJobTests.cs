using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Threading;
using System.Threading.Tasks;
using AlroRex.ConfigApi.Client.Interfaces;
using AlroRex.ConfigApi.DTOs;
using AlroRex.Events;
using AlroRex.Reporting;
using AlroRex.Repositories;
using AlroRex.Scheduling;
using AlroRex.Services;
using AlroRex.Services.Interfaces;
using CalteVan.ViewModel.ServiceStatus;
using TallaLin.Interfaces;
using TordeNia;
using TordeNia.Licensing;
using Xunit;

namespace CalteVan.Tests
{
    /// <summary>
    /// The Service Status page's sync run list: the runs the service reports (active, queued,
    /// failed) and cancelling one of them through the page.
    /// </summary>
    public class ServiceStatusJobTests
    {
        /// <summary>The service's sync run queue as the status client reports it.</summary>
        private sealed class FakeSyncStatusClient : ISyncStatusClient
        {
            private readonly object _lock = new object();

            public List<SyncRunInfoDto> Active { get; } = new List<SyncRunInfoDto>();
            public List<SyncRunInfoDto> Queued { get; } = new List<SyncRunInfoDto>();
            public List<SyncRunInfoDto> Failed { get; } = new List<SyncRunInfoDto>();
            public List<Guid> CancelledRuns { get; } = new List<Guid>();

            public Task<SyncStatusDto> GetSyncStatusAsync(bool recalculateNextSync = false)
            {
                lock (_lock)
                {
                    return Task.FromResult(new SyncStatusDto
                    {
                        ActiveRuns = Active.ToList(),
                        QueuedRuns = Queued.ToList(),
                        FailedRuns = Failed.ToList()
                    });
                }
            }

            public Task<bool> CancelRunAsync(Guid runId, CancellationToken cancellationToken = default)
            {
                lock (_lock)
                {
                    CancelledRuns.Add(runId);
                    return Task.FromResult(Queued.RemoveAll(r => r.RunId == runId) + Active.RemoveAll(r => r.RunId == runId) > 0);
                }
            }

            public Task<List<SyncResult>> GetSyncHistoryAsync(int days, int count) => throw new NotSupportedException();
            public Task<SyncHistoryBounds> GetSyncHistoryBoundsAsync() => throw new NotSupportedException();
            public Task<SyncRunOptionsDto> GetRunOptionsAsync() => throw new NotSupportedException();
            public Task<SyncHistoryExport> ExportSyncHistoryAsync(string format, string mode, int count, DateTime? fromUtc, DateTime? toUtc) => throw new NotSupportedException();
            public Task<List<SyncScheduleConflict>> ValidateSchedulesAsync(IEnumerable<SyncScheduleEntry> schedules, CancellationToken cancellationToken = default) => throw new NotSupportedException();
            public Task<SyncScheduleTimeline> GetTimelineAsync(int hours) => throw new NotSupportedException();
            public Task<SyncScheduleTimeline> GetTimelineAsync(IEnumerable<SyncScheduleEntry> schedules, int hours, CancellationToken cancellationToken = default) => throw new NotSupportedException();
        }

        /// <summary>No license: the page shows zero counts.</summary>
        internal sealed class NoLicenseService : ILicenseService
        {
            public Task<License> GetLicense() => Task.FromResult<License>(null);
            public Task<License> ForceRefreshLicense() => Task.FromResult<License>(null);
            public Task<bool> TestCatalogUrl() => Task.FromResult(false);
            public Task<IEnumerable<FeatureEnablementInfo>> GetFeatureFlags() => Task.FromResult(Enumerable.Empty<FeatureEnablementInfo>());
            public int GetCachedLicenseFingerprint() => 0;
        }

        private static SyncRunInfoDto Run(SyncRunState state, string name) => new SyncRunInfoDto
        {
            RunId = Guid.NewGuid(),
            State = state,
            ScheduleNames = new List<string> { name }
        };

        private static void WaitFor(Func<bool> condition)
        {
            DateTime end = DateTime.UtcNow.AddSeconds(10);
            while (!condition() && DateTime.UtcNow < end)
            {
                Thread.Sleep(20);
            }

            Assert.True(condition());
        }

        [Fact]
        public void Service_status_lists_the_runs_and_cancels_a_queued_one()
        {
            string folder = Path.Combine(Path.GetTempPath(), "CalteVan.Tests." + Guid.NewGuid().ToString("N"));
            Directory.CreateDirectory(folder);
            try
            {
                // Built off the test's synchronization context, as a view model built before the
                // WPF dispatcher runs: its UI-thread calls then run at once.
                Task.Run(() =>
                {
                    IRegistry registry = new TallaLin.Implementations.Registry(@"SOFTWARE\CalteVan.Tests");
                    var events = new EventAggregator();
                    var repository = new XmlCoreSettingsRepository(Path.Combine(folder, "Settings.xml"), "test-private-key", "test-salt-value", "0123456789abcdef");
                    var settings = new CoreSettingsService(repository, events, SettingsJobTests.Loggers, registry);

                    var client = new FakeSyncStatusClient();
                    SyncRunInfoDto active = Run(SyncRunState.Active, "Nightly");
                    SyncRunInfoDto queued = Run(SyncRunState.Queued, "Weekly");
                    SyncRunInfoDto failed = Run(SyncRunState.Failed, "Monthly");
                    client.Active.Add(active);
                    client.Queued.Add(queued);
                    client.Failed.Add(failed);

                    var page = new ServiceStatusViewModel(events, settings, new NoLicenseService(), registry, null, client, SettingsJobTests.Loggers);

                    // The page loads the service's runs when it is built: active, queued, failed.
                    WaitFor(() => page.SyncRuns.Count == 3);
                    Assert.True(page.HasRuns);
                    Assert.Equal(new[] { active.RunId, queued.RunId, failed.RunId }, page.SyncRuns.Select(r => r.RunId));
                    Assert.True(page.SyncRuns[0].IsActive);
                    Assert.True(page.SyncRuns[1].IsQueued);
                    Assert.True(page.SyncRuns[2].IsFailed);

                    // A failed run can't be cancelled; the queued one can, and is gone after the
                    // service accepted the cancel.
                    Assert.False(page.CancelRunCommand.CanExecute(page.SyncRuns[2]));
                    SyncRunItemViewModel queuedRow = page.SyncRuns[1];
                    Assert.True(page.CancelRunCommand.CanExecute(queuedRow));
                    page.CancelRunCommand.Execute(queuedRow);

                    WaitFor(() => page.SyncRuns.Count == 2);
                    Assert.Equal(new[] { queued.RunId }, client.CancelledRuns);
                    Assert.DoesNotContain(page.SyncRuns, r => r.RunId == queued.RunId);
                }).GetAwaiter().GetResult();
            }
            finally
            {
                try { Directory.Delete(folder, true); } catch (IOException) { }
            }
        }
    }
}
