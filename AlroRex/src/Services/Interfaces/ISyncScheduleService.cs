using AlroRex.Settings;
using TordeNia;
using System;
using System.Collections.Generic;

namespace AlroRex.Services.Interfaces;

/// <summary>
/// Manages the schedule for applications synchronization.
/// </summary>
public interface ISyncScheduleService
{
    /// <summary>
    /// Clears the cached next synchronization date.
    /// </summary>
    void ClearCachedNextSync();

    /// <summary>
    /// Gets the next synchronization date based on the configured schedules.
    /// </summary>
    /// <param name="forceRecalculate">If true, forces recalculation even if cached date exists.</param>
    /// <returns>The next synchronization date, or null if no schedules are configured.</returns>
    DateTime? GetNextSyncDate(Boolean forceRecalculate = false);

    /// <summary>
    /// Gets the next synchronization date for a specific schedule entry.
    /// </summary>
    /// <param name="schedule">The schedule entry to calculate the next sync date for.</param>
    /// <param name="forceRecalculate">If true, forces recalculation even if cached date exists.</param>
    /// <returns>The next synchronization date for the specified schedule, or null if the schedule is disabled or invalid.</returns>
    DateTime? GetNextSyncDate(SyncScheduleEntry schedule, Boolean forceRecalculate = false);

    /// <summary>
    /// Gets the specific schedule that is currently due (has passed its time today). This allows
    /// missed schedules to run when the service starts after a scheduled time has passed.
    /// If multiple schedules have passed their time, returns the most recent one.
    /// </summary>
    ScheduledSyncOccurrence GetNextDueSchedule(DateTime now, Boolean forceRecalculate = false);

    /// <summary>
    /// Computes the next pending schedule after a sync run has completed, without reversing a
    /// schedule that became due while that sync was executing. The persisted lastRun entries are
    /// the source of truth: every listed scheduleId is treated as handled for its original due
    /// occurrence, regardless of when it finished.
    /// </summary>
    ScheduledSyncOccurrence GetNextDueScheduleAfterRun(DateTime now, IEnumerable<Guid> ranScheduleIds);

    /// <summary>
    /// Re-runs the occurrence model after a Settings change and returns the timer state the queue
    /// should use: the next schedule the user has not yet handled, or a clear result when no
    /// pending schedule remains. Forces a fresh calculation instead of returning the cached next sync date.
    /// </summary>
    ScheduledSyncOccurrence RecalculateAfterSettingsChange(DateTime now);

    /// <summary>
    /// Returns every schedule that is enabled and has passed its time today.
    /// </summary>
    IReadOnlyList<SyncScheduleEntry> GetDueSchedules(DateTime now);

    /// <summary>
    /// Records the specified sync date as the last sync date.
    /// </summary>
    /// <param name="scheduleIds">
    /// Schedules included in the completed run. Each entry's own <see cref="SyncScheduleEntry.Time"/> is recorded for
    /// per-schedule gating. Null or empty falls back to persisting the run at its actual processing time.
    /// </param>
    void SetLastSyncDate(IEnumerable<Guid> scheduleIds = null);

    /// <summary>
    /// Gets the last recorded synchronization time for a specific schedule.
    /// </summary>
    DateTime? GetLastSyncDate(Guid scheduleId);

    /// <summary>
    /// Gets the original time of the current/next scheduled sync (before randomization).
    /// This is used to determine if new results came from this scheduled run vs unknown causes.
    /// </summary>
    DateTime? GetOriginalScheduleDate();

    /// <summary>
    /// Gets the next possible schedule preview date.
    /// </summary>
    /// <param name="fromDate">The date from which to calculate the next sync date.</param>
    /// <param name="settings">The core settings containing the schedule configuration.</param>
    /// <returns>The next sync date to preview.</returns>
    DateTime? GetSchedulePreview(DateTime fromDate, CoreSettings settings);

    /// <summary>Returns enabled schedules with a parseable daily time.</summary>
    IReadOnlyList<SyncScheduleEntry> GetActiveSchedules();

    /// <summary>
    /// Returns every schedule in <see cref="CoreSettings"/>
    /// regardless of its <see cref="SyncScheduleEntry.Enabled"/> flag. Useful for UI
    /// contexts (conflict overview) that need to evaluate what the user has configured
    /// including disabled rows.
    /// </summary>
    IReadOnlyList<SyncScheduleEntry> GetAllSchedules();

    /// <summary>
    /// Calculates the scheduled time that is most likely missed by the service.
    /// Returns the most recent past scheduled time that should have run today
    /// but was not recorded in the last sync date history.
    /// </summary>
    /// <returns>The missed scheduled time, or null if no schedules are missed or configured.</returns>
    DateTime? GetMissedScheduledSync();

    /// <summary>
    /// Calculates the next/previous time a sync should run based on the core settings and schedule configuration.
    /// </summary>
    /// <param name="startingAt">The date from which to calculate the next sync date.</param>
    /// <param name="settings">The core settings containing the schedule configuration.</param>
    /// <returns>The next sync date, or null if no schedules are configured.</returns>
    DateTime? GetSyncDate(DateTime startingAt, CoreSettings settings);

    /// <summary>
    /// Determines if the schedule settings have changed between old and new settings.
    /// </summary>
    bool HasScheduleChanged(CoreSettings oldSettings, CoreSettings newSettings);

    /// <summary>
    /// Randomizes the time component of a DateTime if randomization is configured in settings.
    /// </summary>
    /// <param name="currentHour">The original scheduled time.</param>
    /// <returns>The randomized time if randomization is configured, otherwise the original time.</returns>
    DateTime? RandomizeTime(DateTime? currentHour);

    /// <summary>
    /// Returns the schedule's occurrence dates inside <c>[from, to]</c> for <paramref name="entry"/>.
    /// </summary>
    IReadOnlyList<DateTime> GetOccurrences(SyncScheduleEntry entry, DateTime from, DateTime to);
}
