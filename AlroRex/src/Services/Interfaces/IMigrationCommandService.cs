using AlroRex.Events;
using AlroRex.Resiliency;
using System.Threading;
using System.Threading.Tasks;

namespace AlroRex.Services.Interfaces
{
    /// <summary>
    /// Core-side execution of the three migration control commands the hub pushes (enable migration, resync,
    /// full resync). These were formerly reachable only through the migration API's <c>ConnectorSyncService</c>
    /// (which lost them for subscription products post-migration). Each returns the outcome the
    /// inbox drainer should use to Complete or retry/dead-letter the queued row, so queued hub commands are
    /// no longer destroyed as "jobs without session" when a migration API exists.
    /// </summary>
    public interface IMigrationCommandService
    {
        /// <summary>
        /// Each command returns the result the drainer uses to complete the queued row, retry it or
        /// dead-letter it.
        /// </summary>
        Task<InboxProcessResult> EnableMigrationAsync(EnableMigrationEvent enableMigrationEvent, CancellationToken cancellationToken);
        /// <summary>
        /// The requested time is passed as a DateTime with a Utc suffix in its name.
        /// </summary>
        Task<InboxProcessResult> ResyncAsync(System.DateTime requestedUtc, CancellationToken cancellationToken);
        /// <summary>
        /// Same contract as ResyncAsync, but for a full resync.
        /// </summary>
        Task<InboxProcessResult> FullResyncAsync(System.DateTime requestedUtc, CancellationToken cancellationToken);
    }
}
