using AlroRex.Events;
using AlroRex.Services.Interfaces;
using TordeNia.Resiliency;
using System.Threading;
using System.Threading.Tasks;

namespace AlroRex.Resiliency.Migration
{

    /// <summary>
    /// Handles Migration resync requests dispatched to the "Migration" inbox topic.
    /// </summary>
    /// <remarks>
    /// The <see cref="InboxRecord.ReceivedUtc"/> of the inbox record is point-in-time (captured when the message
    /// was received), so redelivery or retries do not re-sync the same rows.
    /// </remarks>
    public class ResyncMigrationConsumer : InboxConsumerBase<ResyncMigrationEvent>
    {
        private readonly IMigrationCommandService _commandService;

        /// <summary>
        /// Unlike the upload consumers, this one takes no inbox options or settings, so it has no
        /// final-attempt handling of its own.
        /// </summary>
        public ResyncMigrationConsumer(IMigrationCommandService commandService)
        {
            // Only this service is kept; the payload itself carries nothing the resync uses.
            _commandService = commandService;
        }

        /// <inheritdoc />
        public override string Topic => "Migration";

        /// <inheritdoc />
        protected override Task<InboxProcessResult> ProcessAsync(ResyncMigrationEvent payload, InboxRecord record, CancellationToken cancellationToken)
            => _commandService.ResyncAsync(record.ReceivedUtc, cancellationToken);
    }
}
