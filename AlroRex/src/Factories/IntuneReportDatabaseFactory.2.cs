using LiteDB;
using AlroRex.Factories.Interfaces;
using AlroRex.Helpers;
using velveren.Logger;
using velveren.Logger.Extensions;
using System;
using System.Collections.Concurrent;
using System.Threading;
using SystemException = System.Exception;

namespace AlroRex.Factories
{
    /// <summary>
    /// Holds at most one open LiteDatabase per tenant for the factory's lifetime; callers must not
    /// dispose the returned instances, because Evict and Dispose own them.
    /// </summary>
    public class IntuneReportDatabaseFactory : IIntuneReportDatabaseFactory, IDisposable
    {
        private readonly LiteDBHelper _liteDbHelper;
        private readonly VelverenLogger _logger;

        private bool _disposed;

        /// <summary>
        /// Using Lazy&lt;LiteDatabase&gt; (LazyThreadSafetyMode.ExecutionAndPublication) as the dict
        /// value guarantees that the expensive file-open runs exactly once per tenant, even under
        /// concurrent access. ConcurrentDictionary.GetOrAdd may call its factory delegate more than
        /// once under races, but the Lazy wrapper collapses those into a single execution.
        /// </summary>
        private readonly ConcurrentDictionary<Guid, Lazy<LiteDatabase>> _connections =
            new ConcurrentDictionary<Guid, Lazy<LiteDatabase>>();

        public IntuneReportDatabaseFactory(ILoggerFactory loggerFactory) {
            // The helper and the logger both use the "IntuneReportDatabaseFactory" name, so their
            // entries share one log.
            _liteDbHelper = new LiteDBHelper("IntuneReportDatabaseFactory", loggerFactory);
            _logger = loggerFactory.CreateInstance("IntuneReportDatabaseFactory");
        }

        /// <summary>
        /// Returns a cached LiteDB connection for the tenant, opening one on first access.
        /// Subsequent calls for the same tenant return the existing instance without
        /// reopening the file.
        /// </summary>
        public LiteDatabase GetOrCreate(Guid tenantId) {
            if (_disposed) {
                throw new ObjectDisposedException(nameof(IntuneReportDatabaseFactory));
            }

            // GetOrAdd with a Lazy wrapper collapses multiple in-flight factory callbacks into
            // exactly one OpenDatabase call.
            var lazy = _connections.GetOrAdd(tenantId, CreateLazyConnection);

            // If OpenDatabase threw on the first invocation, the Lazy is in a faulted
            // state and would rethrow forever. Evict it so the next caller gets a fresh Lazy.
            try {
                // Entries that were added but never had a value created are disposed lazily too,
                // since DisposeLazy skips them.
                return lazy.Value;
            } catch {
                // Removes by key only, so a concurrent caller's fresh Lazy added after the failure
                // could be removed as well; that caller just opens again.
                _connections.TryRemove(tenantId, out _);
                throw;
            }
        }

        public void Evict(Guid tenantId) {
            if (_connections.TryRemove(tenantId, out var lazy)) {
                DisposeLazy(tenantId, lazy);
            }
        }

        public void Dispose() {
            if (_disposed) {
                return;
            }

            // Set before disposal so GetOrCreate throws from here on; a call already past the
            // check may still add an entry after Clear.
            _disposed = true;
            foreach (var kvp in _connections) {
                // The ConcurrentDictionary enumerator tolerates concurrent changes, so disposal
                // does not throw if another thread is mid-update.
                DisposeLazy(kvp.Key, kvp.Value);
            }

            _connections.Clear();
        }

        private Lazy<LiteDatabase> CreateLazyConnection(Guid tenantId) {
            return new Lazy<LiteDatabase>(() => {
                string path = IntuneReportDatabaseHelper.GetTenantDatabasePath(tenantId);
                _logger.LogDebug($"Opening cached LiteDB connection for tenant {tenantId}: {path}");
                return _liteDbHelper.OpenDatabase(path);
            }, LazyThreadSafetyMode.ExecutionAndPublication);
        }

        private void DisposeLazy(Guid tenantId, Lazy<LiteDatabase> lazy) {
            // Never instantiated; nothing to dispose. Skipping the value accessor avoids opening
            // a file just to close it.
            if (!lazy.IsValueCreated) {
                return;
            }

            try {
                // Failures are logged as warnings and swallowed so one bad connection does not
                // stop the rest being closed.
                lazy.Value.Dispose();
                _logger.LogDebug($"Disposed cached LiteDB connection for tenant {tenantId}.");
            } catch (SystemException ex) {
                _logger.LogWarning($"Failed to dispose cached LiteDB connection for tenant {tenantId}: {ex.Message}");
            }
        }
    }
}
