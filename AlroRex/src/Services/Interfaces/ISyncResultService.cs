/*
 * Reads stored sync results, either a recent set or an export over a chosen date range.
 */
using AlroRex.ConfigApi.DTOs;
using AlroRex.Events;
using AlroRex.Reporting;
using TordeNia.Dtos;
using static PelbeFen.Enums;
using System;
using System.Collections.Generic;

namespace AlroRex.Services.Interfaces;

public interface ISyncResultService
{
    List<SyncResult> GetRecentSyncResults(Int32 days, Int32 count);

    /// <summary>
    /// Returns the stored date range currently available for export.
    /// </summary>
    SyncHistoryBounds GetHistoryBounds();

    /// <summary>
    /// fromUtc and toUtc are nullable UTC bounds, while format and mode are passed as plain
    /// strings.
    /// </summary>
    SyncHistoryExport ExportSyncHistory(String format,
        String mode,
        Int32 count,
        DateTime? fromUtc,
        DateTime? toUtc);


}
