using AlroRex.Events;
using AlroRex.Resiliency;
using System.Threading;
using System.Threading.Tasks;

namespace AlroRex.Services.Interfaces
{
    /// <summary>
    /// Core-side upload receiver for the three migration single/multi/additional file commands the hub pushes.
    /// The endpoint's listening port is the USER PORT (the UI owns the single core-hostname SSL binding), while
    /// the hub queues these commands on the CORE port and the core replays them — so they must run in the core
    /// process. Returns an <see cref="InboxProcessResult"/> so the inbox
    /// drainer can Complete or retry/dead-letter the queued row.
    /// </summary>
    public interface IMigrationUploadService
    {
        /// <summary>
        /// isFinalAttempt tells the implementation that this run is the last attempt for the row.
        /// </summary>
        Task<InboxProcessResult> UploadSingleFileAsync(TriggerSingleFileUploadEvent fileUploadEvent, bool isFinalAttempt, CancellationToken cancellationToken);
        /// <summary>
        /// Multi-file form, with the same final-attempt and result contract as the single-file
        /// form.
        /// </summary>
        Task<InboxProcessResult> UploadMultiFileAsync(TriggerMultiFileUploadEvent fileUploadEvent, bool isFinalAttempt, CancellationToken cancellationToken);
        /// <summary>
        /// Additional-file form, with the same final-attempt and result contract.
        /// </summary>
        Task<InboxProcessResult> UploadAdditionalFileAsync(TriggerAdditionalFileUploadEvent fileUploadEvent, bool isFinalAttempt, CancellationToken cancellationToken);
    }
}
