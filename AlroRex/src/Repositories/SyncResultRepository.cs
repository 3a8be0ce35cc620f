/*
 * Stores sync results and their per-item records in a LiteDB file, in two collections linked by
 * each item's SyncResultId. Write stamps that link, normalizes timestamps to UTC, inserts the
 * result and its items, then prunes everything that ended more than the retention period ago.
 * Reads open the database per call, clamp their limits and convert dates back to UTC. On any
 * failure they log a warning and return an empty list or default bounds instead of throwing.
 * Writes and prunes share one lock so they do not overlap within an instance; reads take no lock.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using LiteDB;
using AlroRex.Factories;
using AlroRex.Helpers;
using AlroRex.Reporting;
using velveren.Logger;
using velveren.Logger.Extensions;

namespace AlroRex.Repositories
{
    public class SyncResultRepository : Interfaces.ISyncResultRepository
    {
        /// <summary>
        /// Write prunes results whose EndUtc is more than 60 days before the current UTC time,
        /// together with their items.
        /// </summary>
        private static readonly TimeSpan RetentionPeriod = TimeSpan.FromDays(60);

        private readonly LiteDBHelper _liteDbHelper;
        private readonly VelverenLogger _logger;
        private readonly string _databasePath;
        /// <summary>
        /// Only Write and the public PruneOlderThan take this lock, so those two never run at once
        /// on this instance; it does not cover other instances or processes opening the same file.
        /// </summary>
        private readonly object _writeLock = new object();

        public SyncResultRepository(ILoggerFactory loggerFactory, string databasePathOverride = null)
        {
            _liteDbHelper = new LiteDBHelper("SyncResultRepository", loggerFactory);
            _logger = loggerFactory?.CreateInstance("SyncResultRepository");
            _databasePath = databasePathOverride ?? SyncResultDatabaseHelper.GetDatabasePath();

            // Registers Id as the document key for both entity types on BsonMapper.Global. That
            // mapper is shared by every LiteDB use in the process that relies on it, and the
            // registration repeats on each construction.
            BsonMapper.Global.Entity<SyncResult>()
                .Id(x => x.Id);
            BsonMapper.Global.Entity<SyncResultItem>()
                .Id(x => x.Id);
        }

        public bool Write(SyncResult result)
        {
            // The null check sits outside the try, so a null argument throws instead of being
            // logged and turned into false.
            if (result == null) throw new ArgumentNullException(nameof(result));

            lock (_writeLock)
            {
                try
                {
                    result.StartUtc = EnsureUtc(result.StartUtc);
                    result.EndUtc = EnsureUtc(result.EndUtc);

                    // Null items are dropped before counting, so ItemCount reflects only stored
                    // items; for example, three items with one null gives ItemCount 2.
                    var items = (result.Items ?? new List<SyncResultItem>())
                        .Where(i => i != null)
                        .ToList();

                    foreach (var item in items)
                    {
                        // Items are changed in place: the caller's objects receive the parent's Id
                        // and UTC timestamps.
                        item.SyncResultId = result.Id;
                        item.TimestampUtc = EnsureUtc(item.TimestampUtc);
                    }

                    result.ItemCount = items.Count;

                    using (var database = _liteDbHelper.OpenDatabase(_databasePath))
                    {
                        GetCollection(database).Insert(result);

                        if (items.Count > 0)
                        {
                            GetItemCollection(database).InsertBulk(items);
                        }

                        // Pruning runs on every successful write using the same database handle,
                        // so history is trimmed without a separate job. A result written with an
                        // EndUtc more than 60 days old is removed in the same call.
                        PruneOlderThan(database, DateTime.UtcNow.Subtract(RetentionPeriod));
                        return true;
                    }
                }
                catch (Exception ex)
                {
                    _logger?.LogWarning($"Failed to write sync result '{result.Id}': {ex.Message}");
                    return false;
                }
            }
        }

        public List<SyncResult> GetRecentSyncResults(int days, int count)
        {
            // Both inputs are clamped. A non-positive days falls back to 90 and days never exceeds
            // 90; a non-positive count falls back to 100 and count never exceeds 500. For example,
            // days=120 and count=0 reads the last 90 days, newest 100 results.
            var retentionDays = days <= 0 ? 90 : Math.Min(days, 90);
            var limit = count <= 0 ? 100 : Math.Min(count, 500);
            var fromUtc = DateTime.UtcNow.AddDays(-retentionDays);

            try
            {
                using (var database = _liteDbHelper.OpenDatabase(_databasePath))
                {
                    return NormalizeDates(GetCollection(database).Query()
                        .Where(x => x.StartUtc >= fromUtc)
                        .OrderByDescending(x => x.StartUtc)
                        .Limit(limit)
                        .ToList());
                }
            }
            catch (Exception ex)
            {
                _logger?.LogWarning("Failed to read recent sync results: " + ex.Message);
                return new List<SyncResult>();
            }
        }

        public List<SyncResult> GetCompletedBetween(DateTime afterUtc, DateTime throughUtc)
        {
            // The window on EndUtc is open at the start and closed at the end. Consecutive calls
            // that reuse one call's through as the next call's after therefore neither skip nor
            // repeat a result. Results come oldest-first by completion.
            var normalizedStart = EnsureUtc(afterUtc);
            var normalizedEnd = EnsureUtc(throughUtc);

            try
            {
                using (var database = _liteDbHelper.OpenDatabase(_databasePath))
                {
                    return NormalizeDates(GetCollection(database).Query()
                        .Where(x => x.EndUtc > normalizedStart && x.EndUtc <= normalizedEnd)
                        .OrderBy(x => x.EndUtc)
                        .ToList());
                }
            }
            catch (Exception ex)
            {
                _logger?.LogWarning(
                    $"Failed to read sync results completed after {normalizedStart:u}: {ex.Message}");
                return new List<SyncResult>();
            }
        }

        public List<SyncResult> GetLatestSyncResults(int count)
        {
            // A non-positive count returns the single newest result rather than none; larger
            // counts are capped at 500.
            var limit = count <= 0 ? 1 : Math.Min(count, 500);

            try
            {
                using (var database = _liteDbHelper.OpenDatabase(_databasePath))
                {
                    return NormalizeDates(GetCollection(database).Query()
                        .OrderByDescending(x => x.StartUtc)
                        .Limit(limit)
                        .ToList());
                }
            }
            catch (Exception ex)
            {
                _logger?.LogWarning("Failed to read latest sync results: " + ex.Message);
                return new List<SyncResult>();
            }
        }

        public List<SyncResult> GetStartedBetween(DateTime fromUtc, DateTime toUtc)
        {
            var normalizedFrom = EnsureUtc(fromUtc);
            var normalizedTo = EnsureUtc(toUtc);

            try
            {
                using (var database = _liteDbHelper.OpenDatabase(_databasePath))
                {
                    // Unlike the completion query, this one filters on StartUtc with both ends
                    // inclusive, orders newest first and applies no row limit.
                    return NormalizeDates(GetCollection(database).Query()
                        .Where(x => x.StartUtc >= normalizedFrom && x.StartUtc <= normalizedTo)
                        .OrderByDescending(x => x.StartUtc)
                        .ToList());
                }
            }
            catch (Exception ex)
            {
                _logger?.LogWarning(
                    $"Failed to read sync results started between {normalizedFrom:u} and {normalizedTo:u}: {ex.Message}");
                return new List<SyncResult>();
            }
        }

        public SyncHistoryBounds GetHistoryBounds()
        {
            try
            {
                using (var database = _liteDbHelper.OpenDatabase(_databasePath))
                {
                    var collection = GetCollection(database);
                    var totalCount = collection.Count();

                    // An empty collection yields default bounds without running the ordering
                    // queries; a failed read returns the same value.
                    if (totalCount == 0)
                    {
                        return new SyncHistoryBounds();
                    }

                    var oldestResult = collection.Query()
                        .OrderBy(x => x.StartUtc)
                        .Limit(1)
                        .FirstOrDefault();

                    var newestResult = collection.Query()
                        .OrderByDescending(x => x.StartUtc)
                        .Limit(1)
                        .FirstOrDefault();

                    return new SyncHistoryBounds
                    {
                        Count = totalCount,
                        OldestStartUtc = oldestResult != null ? EnsureUtc(oldestResult.StartUtc) : (DateTime?)null,
                        NewestStartUtc = newestResult != null ? EnsureUtc(newestResult.StartUtc) : (DateTime?)null
                    };
                }
            }
            catch (Exception ex)
            {
                _logger?.LogWarning("Failed to read sync history bounds: " + ex.Message);
                return new SyncHistoryBounds();
            }
        }

        public List<SyncResultItem> GetItems(Guid syncResultId)
        {
            return GetItems(new[] { syncResultId });
        }

        public List<SyncResultItem> GetItems(IEnumerable<Guid> syncResultIds)
        {
            // Duplicate ids are removed so no result's items are fetched twice. An empty or null
            // id set returns early without opening the database.
            var ids = (syncResultIds ?? Enumerable.Empty<Guid>())
                .Distinct()
                .ToList();

            if (ids.Count == 0)
            {
                return new List<SyncResultItem>();
            }

            try
            {
                using (var database = _liteDbHelper.OpenDatabase(_databasePath))
                {
                    var collection = GetItemCollection(database);
                    var results = new List<SyncResultItem>();

                    foreach (var id in ids)
                    {
                        // Find is called once per parent id with no skip and an int.MaxValue
                        // limit, so every item of each result is collected.
                        results.AddRange(collection.Find(x => x.SyncResultId == id, 0, int.MaxValue));
                    }

                    foreach (var item in results)
                    {
                        item.TimestampUtc = EnsureUtc(item.TimestampUtc);
                    }

                    // Items from all requested results are merged into one timestamp-ordered list,
                    // so items of different results can interleave.
                    return results.OrderBy(x => x.TimestampUtc).ToList();
                }
            }
            catch (Exception ex)
            {
                _logger?.LogWarning("Failed to read sync result items: " + ex.Message);
                return new List<SyncResultItem>();
            }
        }

        /// <summary>
        /// Returns the number of SyncResult documents deleted, not items. It returns 0 both when
        /// nothing is stale and when pruning fails.
        /// </summary>
        public int PruneOlderThan(DateTime olderThanUtc)
        {
            lock (_writeLock)
            {
                try
                {
                    using (var database = _liteDbHelper.OpenDatabase(_databasePath))
                    {
                        return PruneOlderThan(database, EnsureUtc(olderThanUtc));
                    }
                }
                catch (Exception ex)
                {
                    _logger?.LogWarning("Failed to prune sync results: " + ex.Message);
                    return 0;
                }
            }
        }

        private ILiteCollection<SyncResult> GetCollection(LiteDatabase database)
        {
            var collection = _liteDbHelper.GetCollection<SyncResult>(database, "SyncResults");
            // EnsureIndex runs on every access, so the StartUtc and EndUtc filters and orderings
            // have indexes even on a fresh file.
            collection.EnsureIndex(x => x.StartUtc);
            collection.EnsureIndex(x => x.EndUtc);
            return collection;
        }

        private ILiteCollection<SyncResultItem> GetItemCollection(LiteDatabase database)
        {
            var collection = _liteDbHelper.GetCollection<SyncResultItem>(database, "SyncResultItems");
            collection.EnsureIndex(x => x.SyncResultId);
            return collection;
        }

        private int PruneOlderThan(LiteDatabase database, DateTime olderThanUtc)
        {
            var resultsCollection = GetCollection(database);
            // Stale ids are collected first so their items can be deleted before the parents. The
            // cutoff is strict, so a result ending exactly at olderThanUtc is kept.
            var staleResultIds = resultsCollection.Query()
                .Where(x => x.EndUtc < olderThanUtc)
                .Select(x => x.Id)
                .ToList();

            if (staleResultIds.Count == 0)
            {
                return 0;
            }

            var itemsCollection = GetItemCollection(database);
            foreach (var resultId in staleResultIds)
            {
                itemsCollection.DeleteMany(x => x.SyncResultId == resultId);
            }

            // Deletes parents with the same predicate used to pick the ids, and returns that
            // delete count.
            return resultsCollection.DeleteMany(x => x.EndUtc < olderThanUtc);
        }

        private static List<SyncResult> NormalizeDates(List<SyncResult> results)
        {
            foreach (var result in results ?? Enumerable.Empty<SyncResult>())
            {
                result.StartUtc = EnsureUtc(result.StartUtc);
                result.EndUtc = EnsureUtc(result.EndUtc);
            }

            return results ?? new List<SyncResult>();
        }

        private static DateTime EnsureUtc(DateTime value)
        {
            // Values already marked UTC pass through. Local and Unspecified kinds both go through
            // ToUniversalTime, which treats Unspecified as local time; for example, 10:00 local at
            // UTC+2 becomes 08:00 UTC.
            return value.Kind == DateTimeKind.Utc
                ? value
                : value.ToUniversalTime();
        }
    }
}
