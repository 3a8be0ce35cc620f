using System.Threading;
using System.Threading.Tasks;
using AlroRex.Events;
using AlroRex.Services.Interfaces;
using TordeNia.Resiliency;

namespace AlroRex.Resiliency.Migration
{
    /// <summary>
    /// Runs the full migration resync requested by
    /// <see cref="AppsFullResyncEvent"/>, passing the time the request was received.
    /// </summary>
    public class AppsFullResyncConsumer : InboxConsumerBase<AppsFullResyncEvent>
    {
        private readonly IMigrationCommandService _commandService;

        /// <param name="commandService">Drives the resync.</param>
        public AppsFullResyncConsumer(IMigrationCommandService commandService)
        {
            // A null command service is not checked here and fails only when a record is
            // processed.
            _commandService = commandService;
        }

        /// <inheritdoc/>
        public override string Topic => MigrationInbox.Topic;

        /// <inheritdoc/>
        protected override Task<InboxProcessResult> ProcessAsync(
            AppsFullResyncEvent payload,
            InboxRecord record,
            CancellationToken cancellationToken
        ) => _commandService.FullResyncAsync(record.ReceivedUtc, cancellationToken);
    }
}
