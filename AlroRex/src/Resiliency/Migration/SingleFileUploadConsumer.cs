using Microsoft.Extensions.Options;
using AlroRex.Events;
using AlroRex.Services.Interfaces;
using System.Threading;
using System.Threading.Tasks;

namespace AlroRex.Resiliency.Migration
{

    /// <summary>
    /// Handles incoming triggered single-file migration trigger uploads (<see cref="TriggerSingleFileUploadEvent"/>).
    /// Registered with <see cref="InboxProcessor"/> to receive dispatched messages.
    /// </summary>
    /// <remarks>
    /// Delegates to <see cref="IMigrationUploadService.UploadSingleFileAsync"/>, which uploads the application package
    /// to the enterprise file share and dispatches a <see cref="SingleFileApplicationUploadedEvent"/>
    /// to the cloud upon successful upload.<br/>
    /// <strong>Final attempt behaviour:</strong> the upload service always raises
    /// <see cref="SingleFileApplicationUploadedEvent"/> — sharePath is a valid UNC path on success and an empty
    /// <see cref="string"/> (basePath) on failure — so the cloud always has a signal even after max delivery
    /// attempts are exhausted.
    /// </remarks>
    public class SingleFileUploadConsumer : MigrationUploadConsumerBase<TriggerSingleFileUploadEvent>
    {
        /// <summary>
        /// Held for the consumer's lifetime and used for every delivery; the base class receives
        /// only the settings service and inbox options, so upload work never passes through it.
        /// </summary>
        private readonly IMigrationUploadService _uploadService;

        /// <summary>
        /// Constructs a new instance of the <see cref="SingleFileUploadConsumer"/>.
        /// </summary>
        public SingleFileUploadConsumer(IMigrationUploadService uploadService, ICoreSettingsService coreSettingsService, IOptions<InboxOptions> options) : base(coreSettingsService, options)
        {
            // Not checked for null here, so a missing registration surfaces only when the first
            // message is uploaded.
            _uploadService = uploadService;
        }

        /// <inheritdoc />
        protected override Task<InboxProcessResult> UploadAsync(TriggerSingleFileUploadEvent payload, bool isFinalAttempt, CancellationToken cancellationToken)
            => _uploadService.UploadSingleFileAsync(payload, isFinalAttempt, cancellationToken);
    }
}
