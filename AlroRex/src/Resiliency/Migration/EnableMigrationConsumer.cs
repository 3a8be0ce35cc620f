using System.Threading;
using System.Threading.Tasks;
using AlroRex.Events;
using AlroRex.Services.Interfaces;
using TordeNia.Resiliency;

namespace AlroRex.Resiliency.Migration
{
    /// <summary>
    /// Applies the console's request to enable or disable app migration.
    ///
    /// The request is recorded in the inbox before it is worked, so it survives the
    /// connection.
    /// </summary>
    public class EnableMigrationConsumer : InboxConsumerBase<EnableMigrationEvent>
    {
        private readonly IMigrationCommandService _commandService;

        /// <param name="commandService">Performs the enable or disable.</param>
        public EnableMigrationConsumer(IMigrationCommandService commandService)
        {
            // A null command service is not checked here and fails only when a record is
            // processed.
            _commandService = commandService;
        }

        /// <inheritdoc/>
        public override string Topic => MigrationInbox.Topic;

        /// <inheritdoc/>
        protected override Task<InboxProcessResult> ProcessAsync(
            EnableMigrationEvent payload,
            InboxRecord record,
            CancellationToken cancellationToken
        ) => _commandService.EnableMigrationAsync(payload, cancellationToken);
    }
}
