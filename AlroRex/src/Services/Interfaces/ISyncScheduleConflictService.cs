using AlroRex.Scheduling;
using TordeNia;
using System.Collections.Generic;

namespace AlroRex.Services.Interfaces;

/// <summary>
/// Detects sync schedules that fire at the same time so the UI can warn about them.
/// </summary>
public interface ISyncScheduleConflictService
{
    /// <summary>
    /// Returns the list of static same-day conflicts across the supplied schedule entries.
    /// Disabled or unparseable entries are skipped. Each unique colliding pair is reported once per day type.
    /// </summary>
    List<SyncScheduleConflict> Validate(IEnumerable<SyncScheduleEntry> entries);

    /// <summary>
    /// Projects every enabled, valid schedule across the next <paramref name="hours"/> hours, groups
    /// entries that fire at the same instant, and segments each 24h day into one half-hour slot per
    /// job. Backs the MMC Sync Schedule Conflict Overview. Returns an empty timeline when
    /// <paramref name="hours"/> is 0 (the Checking Disabled state). A conflict slot holds every job
    /// scheduled to run within that half hour, including ones that merely overlap rather than
    /// colliding exactly.
    /// </summary>
    SyncScheduleTimeline GetTimeline(int hours);

    /// <summary>
    /// Overload of <see cref="GetTimeline(int)"/> that uses the supplied entries instead of reading
    /// from settings. Backs the UI dialog's live preview so adding/removing rows in the not-yet-saved
    /// Sync Schedule grid updates the grid height in real time.
    /// </summary>
    SyncScheduleTimeline GetTimeline(IEnumerable<SyncScheduleEntry> entries, int hours);
}
