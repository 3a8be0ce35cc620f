using TordeNia.Resiliency;
using System.Threading;
using System.Threading.Tasks;

namespace AlroRex.Resiliency.Interfaces
{
    /// <summary>
    /// A per-business-concern handler for inbox items. The drainer calls
    /// <see cref="ProcessAsync"/> for each item whose (Topic, EventType) matches.
    /// </summary>
    public interface IInboxConsumer
    {
        /// <summary>Matches the InboxRecord.Topic this consumer handles.</summary>
        string Topic { get; }

        /// <summary>Matches the InboxRecord.EventType this consumer handles.</summary>
        string EventType { get; }

        /// <summary>
        /// Called only for records whose Topic and EventType both equal this consumer's values.
        /// Honour the token, because the drainer may stop mid-item.
        /// </summary>
        Task<InboxProcessResult> ProcessAsync(InboxRecord record, CancellationToken cancellationToken);
    }
}
