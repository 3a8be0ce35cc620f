using System.Threading;
using System.Threading.Tasks;
using Microsoft.Extensions.Options;
using AlroRex.Events;
using AlroRex.Services.Interfaces;

namespace AlroRex.Resiliency.Migration
{
    /// <summary>
    /// Receives a request to upload named additional files for an already-imported
    /// migration product, durably and through the inbox.
    /// </summary>
    public class AdditionalFileUploadConsumer : MigrationUploadConsumerBase<TriggerAdditionalFileUploadEvent>
    {
        private readonly IMigrationUploadService _uploadService;

        /// <param name="uploadService">Performs the upload and completes the request event.</param>
        public AdditionalFileUploadConsumer(
            IMigrationUploadService uploadService,
            ICoreSettingsService coreSettingsService,
            IOptions<InboxOptions> options
        ) : base(coreSettingsService, options)
        {
            // A null upload service is not rejected here and shows up only when the first upload
            // runs.
            _uploadService = uploadService;
        }

        /// <inheritdoc/>
        protected override Task<InboxProcessResult> UploadAsync(
            TriggerAdditionalFileUploadEvent payload,
            bool isFinalAttempt,
            CancellationToken cancellationToken
        )
            => _uploadService.UploadAdditionalFileAsync(payload, isFinalAttempt, cancellationToken);
    }
}
