/*
 * Reads sync state: current status, optionally recalculating the next sync, plus run options and
 * history filtered by days and count. History can be exported in a chosen format and mode over an
 * optional UTC range. Proposed schedules can be checked for conflicts or projected onto a timeline
 * of a given number of hours. A run can be cancelled by its run id.
 */
using AlroRex.ConfigApi.DTOs;
using AlroRex.Reporting;
using AlroRex.Scheduling;
using TordeNia;
using System.Collections.Generic;
using System.Threading;
using System.Threading.Tasks;

namespace AlroRex.ConfigApi.Client.Interfaces;

public interface ISyncStatusClient
{
    Task<SyncStatusDto> GetSyncStatusAsync(bool recalculateNextSync = false);
    Task<List<SyncResult>> GetSyncHistoryAsync(int days, int count);
    Task<SyncHistoryBounds> GetSyncHistoryBoundsAsync();
    Task<SyncRunOptionsDto> GetRunOptionsAsync();
    Task<SyncHistoryExport> ExportSyncHistoryAsync(string format, string mode, int count, System.DateTime? fromUtc, System.DateTime? toUtc);
    Task<List<SyncScheduleConflict>> ValidateSchedulesAsync(IEnumerable<SyncScheduleEntry> schedules, CancellationToken cancellationToken = default);
    Task<SyncScheduleTimeline> GetTimelineAsync(int hours);
    Task<SyncScheduleTimeline> GetTimelineAsync(IEnumerable<SyncScheduleEntry> schedules, int hours, CancellationToken cancellationToken = default);
    Task<bool> CancelRunAsync(System.Guid runId, CancellationToken cancellationToken = default);
}
