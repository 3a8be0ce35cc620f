/*
 * Stores publish-identity ledger rows in a LiteDB collection named "ProductConfigurationTracking".
 * Each row is keyed by an id built from the scope and the optional tenant. Every public method
 * opens the database, does one operation and disposes the context, so no connection is held
 * between calls. Reads pass their results through NormalizeDatesToUtc, and failures become null,
 * false, 0 or an empty list after a warning is logged. AtomicUpdate runs TryGetByScope, the
 * caller's delegate, CapHistories and Upsert in that order under one lock, which serializes the
 * sequence only among callers sharing this instance.
 */
using LiteDB;
using AlroRex.Helpers;
using AlroRex.Factories;
using TordeNia;
using velveren.Logger;
using velveren.Logger.Extensions;
using System;
using System.Collections.Generic;
using System.Linq;
using AlroRex.Repositories.Interfaces;

namespace AlroRex.Repositories
{
    /// <summary>
    /// Persists <see cref="ProductConfigurationTrackingEntry"/> publish-identity rows.
    /// Read and write failures are logged and reported through return values; they never
    /// throw into the caller, because the ledger is informational only.
    /// </summary>
    public class ProductConfigurationTrackingRepository : IProductConfigurationTrackingRepository
    {
        private readonly LiteDBHelper _liteDbHelper;
        private readonly VelverenLogger _logger;
        /// <summary>
        /// Fixed at construction; every operation reopens this same file rather than keeping it
        /// open.
        /// </summary>
        private readonly string _databasePath;

        // Each tracked history is capped so a runaway writer cannot grow a single row
        // without bound. Oldest entries are dropped first and a warning is logged.
        private const int MaxHistoryEntries = 10000;

        // Serializes the in-process read-modify-write in AtomicUpdate.
        private readonly object _writeLock = new object();

        public ProductConfigurationTrackingRepository(ILoggerFactory loggerFactory, string databasePathOverride = null)
        {
            _liteDbHelper = new LiteDBHelper("ProductConfigurationTrackingRepository", loggerFactory);
            // A null loggerFactory leaves _logger null, and every log call in this class uses the
            // null-conditional operator, so logging is then skipped silently.
            _logger = loggerFactory?.CreateInstance("ProductConfigurationTrackingRepository");
            // When no override is given, the path comes from ProductConfigurationDatabaseHelper.
            _databasePath = databasePathOverride ?? ProductConfigurationDatabaseHelper.GetDatabasePath();

            // The mapping is registered on the process-wide BsonMapper.Global, so it is repeated
            // on every construction and applies to any database that uses the global mapper.
            BsonMapper.Global.Entity<ProductConfigurationTrackingEntry>()
                .Id(x => x.EntryId, autoId: true);
        }

        public ProductConfigurationTrackingEntry GetByScope(Guid scopeId, Guid? tenantId)
        {
            ProductConfigurationTrackingEntry found;
            // Both a missing row and a read failure come back as null here; callers that need to
            // tell them apart use TryGetByScope.
            return TryGetByScope(scopeId, tenantId, out found) ? found : null;
        }

        public bool TryGetByScope(Guid scopeId, Guid? tenantId, out ProductConfigurationTrackingEntry entry)
        {
            try
            {
                using (var context = _liteDbHelper.OpenDatabase(_databasePath))
                {
                    var collection = _liteDbHelper.GetCollection<ProductConfigurationTrackingEntry>(context, "ProductConfigurationTracking");
                    // FindById yields null when no row has the id, so a result of true with a null
                    // entry means the ledger was readable but holds nothing for this key, which is
                    // distinct from false.
                    entry = NormalizeDatesToUtc(collection.FindById(ProductConfigurationTrackingEntry.BuildEntryId(scopeId, tenantId)));
                    return true;
                }
            }
            catch (Exception ex)
            {
                // Ledger unreadable: hand callers a definite no-data result (false + null)
                // rather than throwing.
                _logger?.LogWarning($"Failed to read the publish-identity ledger row for scope '{scopeId}' (tenant '{tenantId}'): {ex.Message}. Callers should fall back to old-school reconciliation.");
                entry = null;
                return false;
            }
        }

        public List<ProductConfigurationTrackingEntry> GetAllByScope(Guid scopeId)
        {
            try
            {
                using (var context = _liteDbHelper.OpenDatabase(_databasePath))
                {
                    var collection = _liteDbHelper.GetCollection<ProductConfigurationTrackingEntry>(context, "ProductConfigurationTracking");
                    // The filter ignores TenantId, so this returns the row for every tenant under
                    // the scope, including the row with no tenant.
                    return NormalizeDatesToUtc(collection.Query().Where(x => x.ScopeId == scopeId).ToList());
                }
            }
            catch (Exception ex)
            {
                _logger?.LogWarning($"Failed to read the publish-identity ledger rows for scope '{scopeId}': {ex.Message}. Callers should fall back to old-school reconciliation.");
                return new List<ProductConfigurationTrackingEntry>();
            }
        }

        public List<ProductConfigurationTrackingEntry> GetByProductId(Guid productId)
        {
            try
            {
                using (var context = _liteDbHelper.OpenDatabase(_databasePath))
                {
                    var collection = _liteDbHelper.GetCollection<ProductConfigurationTrackingEntry>(context, "ProductConfigurationTracking");
                    // Matches across all scopes and tenants; the ProductId index ensured in Upsert
                    // serves this query.
                    return NormalizeDatesToUtc(collection.Query().Where(x => x.ProductId == productId).ToList());
                }
            }
            catch (Exception ex)
            {
                _logger?.LogWarning($"Failed to read the publish-identity ledger rows for ProductId '{productId}': {ex.Message}. Callers should fall back to old-school reconciliation.");
                return new List<ProductConfigurationTrackingEntry>();
            }
        }

        public List<ProductConfigurationTrackingEntry> GetAll()
        {
            try
            {
                using (var context = _liteDbHelper.OpenDatabase(_databasePath))
                {
                    var collection = _liteDbHelper.GetCollection<ProductConfigurationTrackingEntry>(context, "ProductConfigurationTracking");
                    // Loads the entire collection into memory.
                    return NormalizeDatesToUtc(collection.FindAll().ToList());
                }
            }
            catch (Exception ex)
            {
                _logger?.LogWarning($"Failed to read all publish-identity ledger rows: {ex.Message}.");
                return new List<ProductConfigurationTrackingEntry>();
            }
        }

        // LastUpdatedUtc is written as DateTime.UtcNow on every persist; convert it back
        // to UTC at the read boundary.
        private static ProductConfigurationTrackingEntry NormalizeDatesToUtc(ProductConfigurationTrackingEntry entry)
        {
            if (entry == null) return null;
            // ToUniversalTime treats Local and Unspecified kinds as local time and leaves a
            // Utc-kind value unchanged, so applying it twice gives the same value.
            entry.LastUpdatedUtc = entry.LastUpdatedUtc.ToUniversalTime();
            return entry;
        }

        private static List<ProductConfigurationTrackingEntry> NormalizeDatesToUtc(List<ProductConfigurationTrackingEntry> entries)
        {
            // A null list passes straight through. Elements are mutated in place, so the same list
            // instance is returned, and null elements are handled by the single-entry overload.
            if (entries == null) return entries;

            foreach (var entry in entries)
            {
                NormalizeDatesToUtc(entry);
            }

            return entries;
        }

        public bool Upsert(ProductConfigurationTrackingEntry entry)
        {
            // A null entry throws here, before the try, instead of being logged and reported as
            // false.
            if (entry == null) throw new ArgumentNullException(nameof(entry));

            try
            {
                // Overwriting EntryId ties the key to ScopeId and TenantId, so an entry with a
                // changed scope writes a different row rather than moving the old one. Both
                // assignments change the caller's object even if the write later fails.
                entry.EntryId = ProductConfigurationTrackingEntry.BuildEntryId(entry.ScopeId, entry.TenantId);
                entry.LastUpdatedUtc = DateTime.UtcNow;

                using (var context = _liteDbHelper.OpenDatabase(_databasePath))
                {
                    var collection = _liteDbHelper.GetCollection<ProductConfigurationTrackingEntry>(context, "ProductConfigurationTracking");
                    // EnsureIndex runs on every write. These non-unique indexes support the
                    // ScopeId and ProductId queries in GetAllByScope, GetByProductId and
                    // DeleteScope.
                    collection.EnsureIndex(x => x.ScopeId, false);
                    collection.EnsureIndex(x => x.ProductId, false);
                    collection.Upsert(entry);
                    return true;
                }
            }
            catch (Exception ex)
            {
                // The tracking ledger is informational only; a failed write must not
                // abort the caller.
                _logger?.LogWarning($"Failed to persist the publish-identity ledger row for scope '{entry.ScopeId}' (tenant '{entry.TenantId}'): {ex.Message}. This does not affect publishing; the ledger is informational only.");
                return false;
            }
        }

        /// <summary>
        /// In-process atomic read-modify-write of a single publish row.
        /// Returns false without writing if the row cannot be read or the delegate
        /// returns null; otherwise caps the histories and persists the result.
        /// </summary>
        public bool AtomicUpdate(Guid scopeId, Guid? tenantId, Func<ProductConfigurationTrackingEntry, ProductConfigurationTrackingEntry> mutate)
        {
            if (mutate == null) throw new ArgumentNullException(nameof(mutate));

            // The lock covers only this instance in this process; another instance or process
            // opening the same file can still write between the read and the Upsert.
            lock (_writeLock)
            {
                ProductConfigurationTrackingEntry current;
                if (!TryGetByScope(scopeId, tenantId, out current))
                {
                    // Ledger unreadable: nothing safe to write.
                    return false;
                }

                // current is null when the row does not exist yet, so the delegate receives null
                // for a first write and must handle it.
                var updated = mutate(current);
                if (updated == null)
                {
                    // The mutate delegate declined to write.
                    return false;
                }

                // Trimming happens in place on the delegate's result before it is persisted, so
                // the cap applies to new and existing rows alike.
                CapHistories(updated);

                // Upsert derives EntryId again from the returned entry's ScopeId and TenantId, so
                // a delegate that changes them writes to a different row than the one it read. A
                // failed write reports false, just like an unreadable ledger.
                return Upsert(updated);
            }
        }

        /// <summary>
        /// Caps each tracked history list at <see cref="MaxHistoryEntries"/>, dropping the
        /// oldest entries first.
        /// </summary>
        private void CapHistories(ProductConfigurationTrackingEntry entry)
        {
            this.TrimOldest(entry.WsusUpdateIdHistory, entry, nameof(entry.WsusUpdateIdHistory));
            this.TrimOldest(entry.ConfigMgrModelNameHistory, entry, nameof(entry.ConfigMgrModelNameHistory));
            this.TrimOldest(entry.IntuneWin32AppIdHistory, entry, nameof(entry.IntuneWin32AppIdHistory));
            this.TrimOldest(entry.IntuneUpdateWin32AppIdHistory, entry, nameof(entry.IntuneUpdateWin32AppIdHistory));
        }

        private void TrimOldest<T>(List<T> history, ProductConfigurationTrackingEntry entry, string historyName)
        {
            if (history == null) return;

            // For example, with 10,003 items overflow is 3, so RemoveRange(0, 3) drops indices 0
            // to 2 and leaves the last 10,000. This treats index 0 as the oldest item. At or below
            // the cap, overflow is zero or negative and the list is left alone.
            var overflow = history.Count - MaxHistoryEntries;
            if (overflow > 0)
            {
                history.RemoveRange(0, overflow);
                _logger?.LogWarning(
                    $"Trimmed the {overflow} oldest entries from {historyName} for scope [{entry?.ScopeId}] because it exceeded the {MaxHistoryEntries} entry cap. " +
                    "Those published identities are no longer recoverable from this store. This is not expected in normal operation - " +
                    "check for a republish loop appending on every sync.");
            }
        }

        public bool Delete(Guid scopeId, Guid? tenantId)
        {
            try
            {
                using (var context = _liteDbHelper.OpenDatabase(_databasePath))
                {
                    var collection = _liteDbHelper.GetCollection<ProductConfigurationTrackingEntry>(context, "ProductConfigurationTracking");
                    // LiteDB's Delete returns false when no row has the id, so false means either
                    // that the row was absent or that a failure was logged.
                    return collection.Delete(ProductConfigurationTrackingEntry.BuildEntryId(scopeId, tenantId));
                }
            }
            catch (Exception ex)
            {
                _logger?.LogWarning($"Failed to delete the publish-identity ledger row for scope '{scopeId}' (tenant '{tenantId}'): {ex.Message}.");
                return false;
            }
        }

        public int DeleteScope(Guid scopeId)
        {
            try
            {
                using (var context = _liteDbHelper.OpenDatabase(_databasePath))
                {
                    var collection = _liteDbHelper.GetCollection<ProductConfigurationTrackingEntry>(context, "ProductConfigurationTracking");
                    // Removes the rows for every tenant under the scope and returns how many were
                    // removed. A result of 0 looks the same whether no rows existed or a failure
                    // was logged.
                    return collection.DeleteMany(x => x.ScopeId == scopeId);
                }
            }
            catch (Exception ex)
            {
                _logger?.LogWarning($"Failed to delete the publish-identity ledger rows for scope '{scopeId}': {ex.Message}.");
                return 0;
            }
        }
    }
}
