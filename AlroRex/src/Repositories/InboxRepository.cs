/*
 * Keeps a durable inbox of inbound events in a LiteDB collection and moves each record through the
 * Pending, Processing, Failed, DeadLettered and Completed states. Accept deduplicates on a record
 * id derived from topic, event type and business key. ClaimDueRecords leases due records to a
 * processor, the Mark methods record the outcome through UpdateStatus, RecoverAbandonedRecords
 * returns expired leases to the queue and PurgeCompleted deletes old completed records. Each
 * operation that reaches storage opens the database file and disposes it before returning. Writes
 * hold one per-instance lock, reads do not, and storage errors become a neutral result that is
 * logged when a logger exists.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using LiteDB;
using AlroRex.Factories;
using AlroRex.Helpers;
using AlroRex.Repositories.Interfaces;
using TordeNia.Resiliency;
using velveren.Logger;
using velveren.Logger.Extensions;

namespace AlroRex.Repositories
{
    /// <summary>
    /// LiteDB-backed inbox.
    ///
    /// The inbox lives in the same local database file as the outbox (see <see cref="InboxDatabaseHelper"/>),
    /// so both halves of the contract read and write one durable store.
    ///
    /// Lease handling: see <see cref="IInboxRepository.RecoverAbandonedRecords"/>.
    /// </summary>
    public class InboxRepository : IInboxRepository
    {
        private readonly LiteDBHelper _liteDbHelper;
        /// <summary>
        /// Null when no logger factory is passed; every log call goes through ?. so logging is then
        /// skipped without error.
        /// </summary>
        private readonly VelverenLogger? _logger;
        /// <summary>
        /// Fixed at construction, either the override or the helper's default path; every operation
        /// opens this same file.
        /// </summary>
        private readonly string _databasePath;
        /// <summary>
        /// Serializes the read-modify-write sequences of this instance only; another instance
        /// pointed at the same file has its own lock.
        /// </summary>
        private readonly object _writeLock = new object();

        public InboxRepository(ILoggerFactory? loggerFactory, string databasePathOverride = null)
        {
            _liteDbHelper = new LiteDBHelper(nameof(InboxRepository), loggerFactory);
            _logger = loggerFactory?.CreateInstance(nameof(InboxRepository));
            _databasePath = databasePathOverride ?? InboxDatabaseHelper.GetDatabasePath();

            // RecordId is the deduplication key, so it must be the document key. By default LiteDB 5
            // WOULD find a property literally named "Id" and use it instead.
            BsonMapper.Global.Entity<InboxRecord>()
                .Id(x => x.RecordId, autoId: true);
        }

        public InboxAcceptResult Accept(InboxRecord record)
        {
            if (record == null)
            {
                throw new ArgumentNullException(nameof(record));
            }

            if (string.IsNullOrWhiteSpace(record.Topic) || string.IsNullOrWhiteSpace(record.EventType))
            {
                throw new ArgumentException("An inbox record must carry a topic and an event type.", nameof(record));
            }

            // Any id the caller set is overwritten, so the same topic, event type and business key
            // always map to the same stored document, and that is what makes the lookup below a
            // duplicate check.
            record.RecordId = InboxRecord.BuildRecordId(record.Topic, record.EventType, record.BusinessKey);

            // The lookup and the insert or update happen under the lock, so two concurrent Accept
            // calls for the same id on this instance cannot both see no existing record.
            lock (_writeLock)
            {
                try
                {
                    using var database = _liteDbHelper.OpenDatabase(_databasePath);
                    var collection     = GetCollection(database);

                    var existing       = collection.FindById(record.RecordId);

                    if (existing == null)
                    {
                        // Lifecycle fields are reset rather than trusted from the caller, so a new
                        // record always starts Pending with zero attempts and is due at once
                        // because NextAttemptUtc is null.
                        record.Status         = InboxRecordStatus.Pending;
                        record.AttemptCount   = 0;
                        record.ReceivedUtc    = DateTime.UtcNow;
                        record.NextAttemptUtc = null;
                        record.LastAttemptStartedUtc = null;
                        record.CompletedUtc   = null;
                        record.ProcessorInstanceId = null;
                        record.LastError      = null;

                        collection.Insert(record);
                        return InboxAcceptResult.Accepted;
                    }

                    //--
                    // A dead-lettered record that has been RE-SENT is resurrected: the script is deterministic
                    // and the sending end may have fixed whatever was wrong, so the record is given a fresh run of
                    // attempts rather than being thrown away. Completed records never are, because the side
                    // effect already happened and running the script again would apply it twice.
                    //--

                    if (existing.Status != InboxRecordStatus.DeadLettered)
                    {
                        // Pending, Processing, Failed and Completed records all land here, so a
                        // re-send leaves them untouched.
                        return InboxAcceptResult.Duplicate;
                    }

                    // The re-sent payload replaces the stored one. ReceivedUtc is kept, so the
                    // record keeps its original place in the ReceivedUtc ordering used by
                    // ClaimDueRecords. LastError is not cleared, which lets the log line below
                    // report the previous failure.
                    existing.PayloadJson          = record.PayloadJson;
                    existing.Status               = InboxRecordStatus.Pending;
                    existing.AttemptCount         = 0;
                    existing.NextAttemptUtc       = null;
                    existing.LastAttemptStartedUtc = null;
                    existing.CompletedUtc         = null;
                    existing.ProcessorInstanceId  = null;

                    collection.Update(existing);

                    _logger?.LogInformation($"Inbox record '{existing.RecordId}' was dead-lettered and has been re-sent, so it has been returned to the queue with a fresh attempt budget. Previous failure: {existing.LastError}");

                    return InboxAcceptResult.Resurrected;
                }
                catch (Exception ex)
                {
                    // Only the argument checks above throw; any storage failure is reported as
                    // Failed, so callers must check the result rather than rely on an exception.
                    _logger?.LogException($"while durably recording inbound event '{record.RecordId}'. It has NOT been accepted, so the sender should re-send it", ex);
                    return InboxAcceptResult.Failed;
                }
            }
        }

        public List<InboxRecord> ClaimDueRecords(ISet<string> topics, string processorInstanceId, int maxRecords)
        {
            // Returns an empty list without opening the database when there is nothing to match or
            // no room to claim.
            if (topics == null || topics.Count == 0 || maxRecords <= 0)
            {
                return new List<InboxRecord>();
            }

            lock (_writeLock)
            {
                try
                {
                    using var database = _liteDbHelper.OpenDatabase(_databasePath);
                    var collection     = GetCollection(database);

                    var now = DateTime.UtcNow;

                    // Only the status filter runs in the indexed query. Topic and due-time filters
                    // run in memory after the dates are normalized, because NextAttemptUtc is
                    // compared with now. Example: with maxRecords 2 and three due records received
                    // 3, 2 and 1 minutes ago, the two oldest are claimed.
                    var due = collection
                        .Find(x => x.Status == InboxRecordStatus.Pending || x.Status == InboxRecordStatus.Failed)
                        .Select(NormalizeDatesToUtc)
                        .Where(x => topics.Contains(x.Topic))
                        .Where(x => !x.NextAttemptUtc.HasValue || x.NextAttemptUtc.Value <= now)
                        .OrderBy(x => x.ReceivedUtc)
                        .Take(maxRecords)
                        .ToList();

                    // Claiming increments AttemptCount, so a first claim takes it from 0 to 1. The
                    // start time is what RecoverAbandonedRecords later compares against its
                    // cutoff.
                    foreach (var record in due)
                    {
                        record.Status                   = InboxRecordStatus.Processing;
                        record.AttemptCount++;
                        record.LastAttemptStartedUtc    = now;
                        record.ProcessorInstanceId      = processorInstanceId;

                        collection.Update(record);
                    }

                    // The returned objects already carry the Processing status and new attempt
                    // count that were written back.
                    return due;
                }
                catch (Exception ex)
                {
                    // A failed claim looks the same as having nothing due; no record is left
                    // half-claimed for the caller to handle.
                    _logger?.LogWarning($"Failed to claim due inbox records: {ex.Message}. The next poll will retry.");
                    return new List<InboxRecord>();
                }
            }
        }

        public int RecoverAbandonedRecords(DateTime olderThanUtc)
        {
            lock (_writeLock)
            {
                try
                {
                    using var database = _liteDbHelper.OpenDatabase(_databasePath);
                    var collection     = GetCollection(database);

                    // A record is abandoned when it is still Processing and its attempt started
                    // before the cutoff, or has no start time at all. Example: with a cutoff of
                    // now minus 5 minutes, an attempt started 7 minutes ago is recovered and one
                    // started 3 minutes ago is left alone.
                    var abandoned = collection
                        .Find(x => x.Status == InboxRecordStatus.Processing)
                        .Select(NormalizeDatesToUtc)
                        .Where(x => !x.LastAttemptStartedUtc.HasValue || x.LastAttemptStartedUtc.Value < olderThanUtc)
                        .ToList();

                    foreach (var record in abandoned)
                    {
                        // AttemptCount is not reset, so the lost attempt still counts and the next
                        // claim increments it again. A null NextAttemptUtc makes the record due
                        // immediately.
                        record.Status                   = InboxRecordStatus.Pending;
                        record.NextAttemptUtc           = null;
                        // The message reads ProcessorInstanceId before the next line clears it, so
                        // this order must stay.
                        record.LastError                = $"The attempt started at {record.LastAttemptStartedUtc:u} by processor '{record.ProcessorInstanceId}' never reported an outcome and its lease expired.";
                        record.ProcessorInstanceId      = null;

                        collection.Update(record);

                        _logger?.LogWarning($"Inbox record '{record.RecordId}' (topic '{record.Topic}') was left mid-flight and has been returned to the queue. Attempt {record.AttemptCount} started at {record.LastAttemptStartedUtc:u} and never completed.");
                    }

                    return abandoned.Count;
                }
                catch (Exception ex)
                {
                    _logger?.LogWarning($"Failed to recover abandoned inbox records: {ex.Message}. The next poll will retry.");
                    return 0;
                }
            }
        }

        public bool MarkCompleted(string recordId)
        {
            // The update is checked against the status but not the current processor. A late outcome
            // from a processor whose lease was recovered is ignored once the record has completed.
            return UpdateStatus(recordId, record =>
            {
                record.Status         = InboxRecordStatus.Completed;
                record.CompletedUtc   = DateTime.UtcNow;
                record.NextAttemptUtc = null;
                record.ProcessorInstanceId = null;
            });
        }

        /// <summary>
        /// The record stays claimable because Failed is matched by ClaimDueRecords, but only once
        /// nextAttemptUtc has passed.
        /// </summary>
        public bool MarkFailed(string recordId, string error, DateTime nextAttemptUtc)
        {
            return UpdateStatus(recordId, record =>
            {
                record.Status         = InboxRecordStatus.Failed;
                record.LastError      = error;
                record.NextAttemptUtc = nextAttemptUtc;
                record.ProcessorInstanceId = null;
            });
        }

        public bool MarkDeadLettered(string recordId, string error)
        {
            return UpdateStatus(recordId, record =>
            {
                // DeadLettered is not matched by ClaimDueRecords, so the record waits until a
                // re-send through Accept resurrects it.
                record.Status         = InboxRecordStatus.DeadLettered;
                record.LastError      = error;
                record.NextAttemptUtc = null;
                record.ProcessorInstanceId = null;
            });
        }

        /// <summary>
        /// Reads without the write lock. A blank id, a missing record and a storage error all
        /// return null and cannot be told apart by the caller.
        /// </summary>
        public InboxRecord GetById(string recordId)
        {
            if (string.IsNullOrWhiteSpace(recordId))
            {
                return null;
            }

            try
            {
                using var database = _liteDbHelper.OpenDatabase(_databasePath);
                return NormalizeDatesToUtc(GetCollection(database).FindById(recordId));
            }
            catch (Exception ex)
            {
                _logger?.LogWarning($"Failed to read inbox record '{recordId}': {ex.Message}.");
                return null;
            }
        }

        public List<InboxRecord> GetOutstanding(string topic)
        {
            try
            {
                using var database = _liteDbHelper.OpenDatabase(_databasePath);

                // A blank or null topic returns every topic. Processing and DeadLettered records
                // count as outstanding, and the topic match here ignores case.
                return GetCollection(database)
                    .Find(x => x.Status != InboxRecordStatus.Completed)
                    .Select(NormalizeDatesToUtc)
                    .Where(x => string.IsNullOrWhiteSpace(topic) || string.Equals(x.Topic, topic, StringComparison.OrdinalIgnoreCase))
                    .OrderBy(x => x.ReceivedUtc)
                    .ToList();
            }
            catch (Exception ex)
            {
                _logger?.LogWarning($"Failed to read outstanding inbox records for topic '{topic}': {ex.Message}.");
                return new List<InboxRecord>();
            }
        }

        public List<InboxTopicSnapshot> GetSnapshots()
        {
            try
            {
                using var database = _liteDbHelper.OpenDatabase(_databasePath);

                var now = DateTime.UtcNow;

                // Null topics group under the empty string, and topics differing only in case
                // share one group. PendingCount includes Failed records. Example: a topic with
                // records received 10 and 4 minutes ago and one dead-lettered record reports an
                // oldest age of 10 minutes; if every record is dead-lettered, DefaultIfEmpty makes
                // Max return null.
                return GetCollection(database)
                    .Find(x => x.Status != InboxRecordStatus.Completed)
                    .Select(NormalizeDatesToUtc)
                    .GroupBy(x => x.Topic ?? string.Empty, StringComparer.OrdinalIgnoreCase)
                    .Select(group => new InboxTopicSnapshot
                    {
                        Topic                = group.Key,
                        PendingCount         = group.Count(x => x.Status == InboxRecordStatus.Pending || x.Status == InboxRecordStatus.Failed),
                        ProcessingCount      = group.Count(x => x.Status == InboxRecordStatus.Processing),
                        DeadLetteredCount    = group.Count(x => x.Status == InboxRecordStatus.DeadLettered),
                        OldestOutstandingAge = group
                            .Where(x => x.Status != InboxRecordStatus.DeadLettered)
                            .Select(x => (TimeSpan?)(now - x.ReceivedUtc))
                            .DefaultIfEmpty(null)
                            .Max()
                    })
                    .ToList();
            }
            catch (Exception ex)
            {
                _logger?.LogWarning($"Failed to read inbox snapshots: {ex.Message}.");
                return new List<InboxTopicSnapshot>();
            }
        }

        public int PurgeCompleted(DateTime completedBeforeUtc)
        {
            lock (_writeLock)
            {
                try
                {
                    using var database = _liteDbHelper.OpenDatabase(_databasePath);
                    var collection     = GetCollection(database);

                    // The ids are collected into a list first, so the deletes run after the query
                    // has finished reading. The comparison is strict, so a record completed
                    // exactly at the cutoff is kept.
                    var ids = collection
                        .Find(x => x.Status == InboxRecordStatus.Completed)
                        .Select(NormalizeDatesToUtc)
                        .Where(x => x.CompletedUtc.HasValue && x.CompletedUtc.Value < completedBeforeUtc)
                        .Select(x => x.RecordId)
                        .ToList();

                    foreach (var id in ids)
                    {
                        collection.Delete(id);
                    }

                    return ids.Count;
                }
                catch (Exception ex)
                {
                    _logger?.LogWarning($"Failed to purge completed inbox records: {ex.Message}. The next purge will retry.");
                    return 0;
                }
            }
        }

        /// <summary>
        /// This is shared by all outcome updates. It returns false and never throws for a blank id,
        /// a missing or already completed record, or a storage error.
        /// </summary>
        private bool UpdateStatus(string recordId, Action<InboxRecord> mutate)
        {
            if (string.IsNullOrWhiteSpace(recordId))
            {
                return false;
            }

            lock (_writeLock)
            {
                try
                {
                    using var database = _liteDbHelper.OpenDatabase(_databasePath);
                    var collection     = GetCollection(database);

                    // The record is not date-normalized here; the mutations only assign new
                    // values, so its stored dates are written back unchanged.
                    var record         = collection.FindById(recordId);

                    if (record == null)
                    {
                        _logger?.LogWarning($"Cannot update inbox record '{recordId}' because it no longer exists.");
                        return false;
                    }

                    // Only Completed blocks an update; a record in any other status, including
                    // DeadLettered, takes the mutation.
                    if (record.Status == InboxRecordStatus.Completed)
                    {
                        _logger?.LogWarning($"Ignoring outcome for inbox record '{recordId}' because it has already completed.");
                        return false;
                    }

                    mutate(record);
                    collection.Update(record);

                    return true;
                }
                catch (Exception ex)
                {
                    // Returning false leaves the record in its current state, typically
                    // Processing, where RecoverAbandonedRecords can later pick it up.
                    _logger?.LogException($"while recording the outcome of inbox record '{recordId}'. It will be retried once its lease expires", ex);
                    return false;
                }
            }
        }

        private ILiteCollection<InboxRecord> GetCollection(LiteDatabase database)
        {
            // The indexes are ensured every time the collection is opened. The Status index serves
            // the Find filters used throughout this class.
            var collection = _liteDbHelper.GetCollection<InboxRecord>(database, "EventInbox");

            collection.EnsureIndex(x => x.Status);
            collection.EnsureIndex(x => x.Topic);

            return collection;
        }

        /// <summary>
        /// Mutates and returns the same instance, so it can be used directly inside Select and on a
        /// possibly null FindById result.
        /// </summary>
        private static InboxRecord NormalizeDatesToUtc(InboxRecord record)
        {
            if (record == null)
            {
                return null;
            }

            //--
            // The inbox and the outbox share one LiteDB file, so some datetimes can land back in local time
            // for one store and UTC for another depending on how it was serialized. Any date compared (>) or
            // subtracted (-) against another must therefore be normalized to UTC first.
            //--

            record.ReceivedUtc          = record.ReceivedUtc.ToUniversalTime();
            // ToUniversalTime leaves a Utc value unchanged, converts a Local value, and treats an
            // Unspecified value as local time.
            record.LastAttemptStartedUtc = record.LastAttemptStartedUtc?.ToUniversalTime();
            record.NextAttemptUtc       = record.NextAttemptUtc?.ToUniversalTime();
            record.CompletedUtc         = record.CompletedUtc?.ToUniversalTime();

            return record;
        }
    }
}
