using System.Threading;
using System.Threading.Tasks;
using Microsoft.Extensions.Options;
using AlroRex.Services.Interfaces;
using TordeNia.Resiliency;

namespace AlroRex.Resiliency.Migration
{
    /// <summary>
    /// Shared behaviour for inbox consumers that upload migration material.
    /// </summary>
    public abstract class MigrationUploadConsumerBase<TEvent> : InboxConsumerBase<TEvent>
        where TEvent : class
    {
        private readonly InboxOptions _options;
        private readonly ICoreSettingsService _coreSettingsService;

        /// <summary>
        /// Performs the upload for this event type.
        /// </summary>
        protected abstract Task<InboxProcessResult> UploadAsync(
            TEvent payload,
            bool isFinalAttempt,
            CancellationToken cancellationToken
        );

        /// <param name="coreSettingsService">Supplies the migration setting.</param>
        /// <param name="options">Inbox processing options.</param>
        protected MigrationUploadConsumerBase(
            ICoreSettingsService coreSettingsService,
            IOptions<InboxOptions> options
        )
        {
            _coreSettingsService = coreSettingsService
                ?? throw new System.ArgumentNullException(nameof(coreSettingsService));
            // The options must match the processor's MaxAttempts, or the final-attempt flag will
            // be wrong.
            _options = options?.Value ?? new InboxOptions();
        }

        /// <inheritdoc/>
        public override string Topic => MigrationInbox.Topic;

        /// <inheritdoc/>
        protected sealed override Task<InboxProcessResult> ProcessAsync(
            TEvent payload,
            InboxRecord record,
            CancellationToken cancellationToken
        )
        {
            // While migration is switched off the upload is held for retry rather than
            // discarded, so it goes ahead once migration is enabled again.
            var settings = _coreSettingsService?.GetCoreSettings();
            // A null settings service or null settings counts as disabled, so the upload is held
            // for retry instead of throwing.
            if (settings?.MigrationEnabled != true)
            {
                // Each disabled check uses up an attempt, so migration left off across all
                // attempts ends with the upload dead-lettered.
                return Task.FromResult(InboxProcessResult.Retry(
                    "App migration is not enabled, so the requested upload cannot be carried out yet."
                ));
            }

            return UploadAsync(payload, isFinalAttempt: IsFinalAttempt(record), cancellationToken);
        }

        /// <summary>
        /// True when the record has used the last of its attempts.
        /// </summary>
        private bool IsFinalAttempt(InboxRecord record)
        {
            // This uses the same at-or-above-MaxAttempts test as the processor's Retry, so a
            // retryable result returned here is dead-lettered.
            return record != null && record.AttemptCount >= _options.MaxAttempts;
        }
    }
}
