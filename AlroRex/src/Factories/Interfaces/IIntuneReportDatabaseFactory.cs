/*
 * Declares a disposable per-tenant LiteDB provider with get-or-create and evict by tenant id.
 */
using LiteDB;
using System;

namespace AlroRex.Factories.Interfaces
{
    public interface IIntuneReportDatabaseFactory : IDisposable
    {
        LiteDatabase GetOrCreate(Guid tenantId);

        void Evict(Guid tenantId);
    }
}
