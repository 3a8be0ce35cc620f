/*
 * Persists audit records to the Windows Application Event Log under a fixed source, or through the
 * host logger when that source cannot be used. Record picks an entry type from the outcome,
 * renders the record into one text message and clamps the event id, then hands all three to a
 * writer delegate, which by default is WriteToApplicationLog. The source check runs once per
 * instance under a lock, and its result, success or failure, is cached in two flags shared by
 * every later write. Exceptions raised while building or writing an entry are logged and not
 * rethrown.
 */
using System;
using System.Diagnostics;
using System.Text;

using AlroRex.Factories;

using velveren.Logger;
using velveren.Logger.Extensions;

namespace AlroRex.Audit;

/// <summary>
/// Default <see cref="IAuditService"/> implementation.
/// </summary>
/// <remarks>
/// <para>
/// Audit records are written to the <b>Windows Application Event Log</b> under the
/// <c>EvtaLor</c> event source.
/// </para>
/// <para>
/// If the Event Log source cannot be verified or created (e.g. lacking registry permissions),
/// the record falls back to the host <c>VelverenLogger</c>
/// so the audit trail is never silently lost.
/// </para>
/// </remarks>
public sealed class EventLogAuditService : IAuditService
{
    private const string ApplicationLogName = "Application";
    internal const string AuditEventSource = "EvtaLor";

    /// <summary>
    /// Null when the constructor gets a null factory; every use goes through ?. so logging is then
    /// skipped and the fallback path writes nothing.
    /// </summary>
    private readonly VelverenLogger? _logger;
    /// <summary>
    /// Receives each finished entry as message, entry type and clamped event id; the internal
    /// constructor lets a caller supply it, otherwise it is WriteToApplicationLog.
    /// </summary>
    private readonly Action<string, EventLogEntryType, int> _writeEntry;
    private readonly object _sourceLock = new();
    /// <summary>
    /// Becomes true after the first source check whatever its result, while _sourceUsable holds
    /// that result, so the registry is not queried on every write.
    /// </summary>
    private bool _sourceChecked;
    private bool _sourceUsable;

    public EventLogAuditService(ILoggerFactory loggerFactory)
        : this(loggerFactory, null)
    {
    }

    internal EventLogAuditService(
        ILoggerFactory loggerFactory,
        Action<string, EventLogEntryType, int>? writeEntry)
    {
        _logger = loggerFactory?.CreateInstance(nameof(EventLogAuditService));
        _writeEntry = writeEntry ?? WriteToApplicationLog;
    }

    /// <summary>Persists an audit record to the Windows Event Log via <c>EvtaLor</c>.</summary>
    /// <param name="record">The audit record to persist.</param>
    public void Record(AuditRecord record)
    {
        if (record is null)
        {
            return;
        }

        try
        {
            // Only Failure maps to Warning; every other outcome is written as Information.
            var entryType = record.Outcome == AuditOutcome.Failure
                ? EventLogEntryType.Warning
                : EventLogEntryType.Information;

            _writeEntry(
                BuildMessage(record),
                entryType,
                NormalizeEventId(record.EventId.Id));
        }
        catch (Exception ex)
        {
            _logger?.LogException("Failed to write audit record to the Windows Event Log.", ex);
        }
    }

    private void WriteToApplicationLog(string message, EventLogEntryType entryType, int eventId)
    {
        // When the source is unusable the same message, entry type and id go to the host logger
        // instead.
        if (TryEnsureSource())
        {
            EventLog.WriteEntry(AuditEventSource, message, entryType, eventId);
            _logger?.LogDebug(
                $"Audit record written to '{ApplicationLogName}' log under source '{AuditEventSource}' " +
                $"(event {eventId}).");
        }
        else
        {
            _logger?.LogDebug(
                $"Audit Event Log source '{AuditEventSource}' unavailable; routing audit record through the host logger (event {eventId}).");
            _logger?.LogEvent(message, entryType, new Microsoft.Extensions.Logging.EventId(eventId));
        }
    }

    private bool TryEnsureSource()
    {
        // Fast path without the lock once a check has finished.
        if (_sourceChecked)
        {
            return _sourceUsable;
        }

        lock (_sourceLock)
        {
            // Re-checked inside the lock so a thread that waited here reuses the first thread's
            // result instead of repeating the check.
            if (_sourceChecked)
            {
                return _sourceUsable;
            }

            try
            {
                if (!EventLog.SourceExists(AuditEventSource))
                {
                    // Creating a source usually needs administrative rights; a failure here lands
                    // in the catch and switches this instance to the fallback.
                    EventLog.CreateEventSource(new EventSourceCreationData(AuditEventSource, ApplicationLogName));
                }
                _sourceUsable = true;
            }
            catch (Exception ex)
            {
                _sourceUsable = false;
                _logger?.LogException(
                    $"Audit Event Log source '{AuditEventSource}' could not be verified or created; audit records will fall back to the host logger.",
                    ex);
            }
            finally
            {
                // Set in finally so a failed check is cached too; the source is not retried for
                // the lifetime of this instance.
                _sourceChecked = true;
            }

            return _sourceUsable;
        }
    }

    /// <summary>
    /// Event Log entries accept ids from 0 to 65535, so ids are clamped: -5 becomes 0, 70000
    /// becomes 65535, 4100 is unchanged.
    /// </summary>
    private static int NormalizeEventId(int id)
    {
        if (id < 0)
        {
            return 0;
        }

        return id > ushort.MaxValue ? ushort.MaxValue : id;
    }

    private static string BuildMessage(AuditRecord record)
    {
        var sb = new StringBuilder();
        sb.Append("[AUDIT] ")
          .Append(record.Action)
          .Append(" | Outcome=")
          .Append(record.Outcome)
          .Append(" | Actor=")
          .Append(string.IsNullOrWhiteSpace(record.Actor) ? "(unknown)" : record.Actor);

        // Target appears when either part is present: TargetType "Config" with TargetId "42" gives
        // "Target=Config:42", TargetId alone gives "Target=:42".
        if (!string.IsNullOrWhiteSpace(record.TargetType) || !string.IsNullOrWhiteSpace(record.TargetId))
        {
            sb.Append(" | Target=").Append(record.TargetType);
            if (!string.IsNullOrWhiteSpace(record.TargetId))
            {
                sb.Append(':').Append(record.TargetId);
            }
        }

        if (!string.IsNullOrWhiteSpace(record.CorrelationId))
        {
            sb.Append(" | CorrelationId=").Append(record.CorrelationId);
        }

        // Round-trip "o" format keeps the full UTC timestamp in sortable ISO 8601 form.
        sb.Append(" | TimestampUtc=").Append(record.TimestampUtc.ToString("o"));

        if (!string.IsNullOrWhiteSpace(record.Details))
        {
            sb.AppendLine().Append("Details: ").Append(record.Details);
        }

        // Each change is appended through AuditChange.ToString, so changes flagged IsSecret appear
        // with both values redacted.
        if (record.Changes is { Count: > 0 })
        {
            sb.AppendLine().Append("Changes (").Append(record.Changes.Count).Append("):");
            foreach (var change in record.Changes)
            {
                sb.AppendLine().Append("  - ").Append(change);
            }
        }

        return sb.ToString();
    }
}
