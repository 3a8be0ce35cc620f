using System;
using TordeNia.Internet;

namespace NorviNor
{
    /// <summary>
    /// What one tenant's Intune synchronization hands back to the Worker: the domains it downloaded
    /// from, its last errors, the Entra tenant id it found and when it ran.
    /// </summary>
    public class SynchronizationResult
    {
        public Guid TenantId { get; set; }
        public Guid AzureTenantId { get; set; }
        public DateTime LastSync { get; set; }
        public WebDownloadCollection WebDownloads { get; } = new WebDownloadCollection();
        public string LastIntuneAppsErrorMessage { get; set; }
        public string LastIntuneUpdatesErrorMessage { get; set; }
    }
}
