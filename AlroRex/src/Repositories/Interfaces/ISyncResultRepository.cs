using AlroRex.Reporting;
using System;
using System.Collections.Generic;

namespace AlroRex.Repositories.Interfaces
{
    /// <summary>
    /// Persisted sync run history, with items, warnings and errors stored as child rows.
    /// </summary>
    public interface ISyncResultRepository
    {
        /// <summary>
        /// Flushes all registered tables of the injected result to the
        /// local reporting store. Idempotent on SyncId: a SyncResult that
        /// already exists is skipped (returns false).
        ///
        /// <para>Does NOT trigger a UNC share write — that is the filtered
        /// IService caller's responsibility under the service-only-writes
        /// invariant chosen for the env-gated filter policy.</para>
        /// </summary>
        bool Write(SyncResult result);

        /// <summary>
        /// Most-recent completed SyncResults within the given look-back
        /// window, newest-first, capped at <paramref name="count"/>.
        /// Window defaults are configurable via SyncResultRepositoryP's
        /// reader-side default constants; this method takes them as
        /// explicit parameters so the read API stays unambiguous.
        /// </summary>
        List<SyncResult> GetRecentSyncResults(int days, int count);

        /// <summary>
        /// Completed SyncResults with SyncEndTimeUtc &gt; <paramref name="afterUtc"/>
        /// AND &lt;= <paramref name="throughUtc"/>. Newest-first. Used by
        /// the alert service's per-run dedup sweep: IAlertService supplies
        /// afterUtc = user-configured SuppressionHours ago and throughUtc =
        /// this loop's startup time, surfacing each completed sync exactly
        /// once per loop iteration.
        /// <para>No implicit cap — caller filters by topic subscription
        /// afterwards, and the prune cycle bounds row count long before
        /// any single window's results can grow unmanageable.</para>
        /// </summary>
        List<SyncResult> GetCompletedBetween(DateTime afterUtc, DateTime throughUtc);

        /// <summary>
        /// Returns the <paramref name="count"/> most recently STARTED
        /// SyncResults from the reporting DB, ordered newest-first.
        /// Bounded only by row count — no date filter, matching the
        /// historical purge-page behavior (the previous ReportDb
        /// implementation queried <c>TOP (@count) ORDER BY SyncStartTimeUtc DESC</c>).
        /// Use this for unbounded recent-page lookups; the date-windowed
        /// GetRecentSyncResults / GetCompletedBetween methods are for
        /// completed-syncs analytics and have inverted default semantics.
        /// </summary>
        List<SyncResult> GetLatestSyncResults(int count);

        /// <summary>
        /// All SyncResults whose SyncStartTimeUtc lies in
        /// [<paramref name="fromUtc"/>, <paramref name="toUtc"/>). Used by
        /// <c>GetCurrentlyRunningReportSummary</c> to compute the in-flight
        /// view: in this architecture, in-flight = started-but-not-ended.
        /// Bound is generous enough (the caller passes a 365-day window)
        /// to capture any single legitimately-running sync without
        /// pulling in the entire history.
        /// </summary>
        List<SyncResult> GetStartedBetween(DateTime fromUtc, DateTime toUtc);

        /// <summary>
        /// Oldest and newest SyncEndTimeUtc values across all SyncResults.
        /// Returns (null, null) when the store is empty. Used by the
        /// SyncReport page's date-picker default range — the page pre-populates
        /// from-to fields with the available history.
        /// </summary>
        SyncHistoryBounds GetHistoryBounds();
        /// <summary>
        /// Items for one sync run; use the batched overload across many runs to avoid one query per
        /// run.
        /// </summary>
        List<SyncResultItem> GetItems(Guid syncResultId);

        /// <summary>
        /// Batched variant of GetItems for callers that need items across
        /// many sync runs (e.g. email body assembly that walks all latest
        /// SyncIds in one pass). Returns items keyed implicitly by their
        /// SyncId — the caller groups by SyncId itself if needed.
        /// </summary>
        List<SyncResultItem> GetItems(IEnumerable<Guid> syncResultIds);

        /// <summary>
        /// Deletes SyncResults whose SyncEndTimeUtc is strictly older than
        /// <paramref name="olderThanUtc"/>. Cascading FK removes
        /// SyncResultItem / SyncWarning / SyncError rows along the way.
        /// Returns the count of deleted SyncResults rows (cascaded children
        /// not counted).
        /// </summary>
        int PruneOlderThan(DateTime olderThanUtc);
    }
}
