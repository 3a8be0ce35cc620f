using System;


namespace AlroRex.Events
{
    /// <summary>
    /// Broadcast when the active tenant changes, so the
    /// per-tenant UI caches can flush tenant-scoped state (e.g. report data) and re-render instead
    /// of presenting the previous tenant's data until the next sync.
    /// </summary>
    public class ActiveTenantChangedEvent
    {
        /// <summary>The newly active tenant id.</summary>
        public Guid? TenantId { get; set; }
    }
}
