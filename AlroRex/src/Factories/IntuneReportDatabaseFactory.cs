/*
 * Keeps one LiteDB connection per tenant id. Each connection is opened on first request and kept
 * until it is evicted or the factory is disposed. GetOrCreate stores a Lazy wrapper per key, so
 * concurrent callers for a tenant share a single open. If opening throws, the entry is dropped so
 * a later call can try again. Evict and Dispose close only connections that were actually opened;
 * a failed close is logged as a warning and not rethrown.
 */
using System.Collections.Concurrent;
using LiteDB;
using AlroRex.Helpers;
using velveren.Logger;
using velveren.Logger.Extensions;
using System;
using System.Threading;

namespace AlroRex.Factories;

public class IntuneReportDatabaseFactory : AlroRex.Factories.Interfaces.IIntuneReportDatabaseFactory, IDisposable
{
    private readonly ConcurrentDictionary<Guid, Lazy<LiteDatabase>> _connections = new();
    private readonly LiteDBHelper _liteDbHelper;
    private readonly VelverenLogger _logger;
    private bool _disposed;

    public IntuneReportDatabaseFactory(ILoggerFactory loggerFactory)
    {
        _liteDbHelper = new(nameof(IntuneReportDatabaseFactory), loggerFactory);
        _logger = loggerFactory.CreateInstance(nameof(IntuneReportDatabaseFactory));
    }

    public LiteDatabase GetOrCreate(Guid tenantId)
    {
        if (_disposed)
        {
            throw new ObjectDisposedException(nameof(IntuneReportDatabaseFactory));
        }

        // The factory delegate defers construction to the one call that wins a key.
        var connection = _connections.GetOrAdd(tenantId, CreateLazyConnection);
        try
        {
            return connection.Value;
        }
        catch
        {
            // In ExecutionAndPublication mode a Lazy caches an exception thrown by its factory.
            // Without this removal, every later call for the tenant would rethrow that same error
            // instead of reopening.
            _connections.TryRemove(tenantId, out _);
            throw;
        }
    }

    public void Evict(Guid tenantId)
    {
        if (_connections.TryRemove(tenantId, out var connection))
        {
            DisposeLazy(tenantId, connection);
        }
    }

    public void Dispose()
    {
        if (_disposed)
        {
            return;
        }

        _disposed = true;

        foreach (var entry in _connections)
        {
            DisposeLazy(entry.Key, entry.Value);
        }
        _connections.Clear();
    }

    private Lazy<LiteDatabase> CreateLazyConnection(Guid tenantId)
        => new(() =>
        {
            var dbPath = IntuneReportDatabaseHelper.GetTenantDatabasePath(tenantId);
            _logger.LogDebug($"Opening cached LiteDB connection for tenant {tenantId}: {dbPath}");
            return _liteDbHelper.OpenDatabase(dbPath);
        }, LazyThreadSafetyMode.ExecutionAndPublication);

    private void DisposeLazy(Guid tenantId, Lazy<LiteDatabase> lazy)
    {
        // Reading Value on an unopened entry would run the factory and open a database just to
        // close it.
        if (!lazy.IsValueCreated)
        {
            return;
        }

        try
        {
            lazy.Value.Dispose();
            _logger.LogDebug($"Disposed cached LiteDB connection for tenant {tenantId}.");
        }
        catch (Exception ex)
        {
            _logger.LogWarning($"Failed to dispose cached LiteDB connection for tenant {tenantId}: {ex.Message}");
        }
    }
}
