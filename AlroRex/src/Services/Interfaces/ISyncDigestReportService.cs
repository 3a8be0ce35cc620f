using AlroRex.Settings;
using System;

namespace AlroRex.Services.Interfaces;

/// <summary>
/// Orchestrates the end-of-day everything-is-OK digest notification.
/// Reads <c>SyncResults</c> rows newer than the settings-backed
/// <c>DigestWatermarkYyyyMmDdHhMmSs</c> row, composes a plural-event mail body,
/// fires it (email + teams + alert) on success, and advances the watermark to
/// the newest row that was included. Owns the
/// <c>DigestWatermarkYyyyMmDdHhMmSs</c> lifecycle - every read / write / bootstrap
/// goes through this interface so the watermark has a single owner.
/// </summary>
public interface ISyncDigestReportService
{
    /// <summary>
    /// Idempotent check - used by <c>SyncScheduleWorker</c> to decide whether to
    /// schedule the daily timer. Returns <c>false</c> when Notifications is off
    /// or <c>WaitForDelivery == false</c>; otherwise compares today's date
    /// against the last-sent date from the settings watermark.
    /// </summary>
    bool IsDailyDigestDue(CoreSettings settings, DateTime nowLocal);

    /// <summary>
    /// Evaluates the digest gate (notifications + WaitForDelivery + date
    /// rollover) and, when due, sends the digest if new sync results are pending,
    /// otherwise just advances the watermark so an idle day stays silent.
    /// </summary>
    bool SendDailyDigestIfDue(DateTime nowLocal);
}
