using AlroRex.Repositories.Interfaces;

namespace AlroRex.Resiliency.Interfaces
{
    /// <summary>
    /// Receiver for inbound work. Accepts a business identity + payload,
    /// persists it, and returns whether the item was accepted.
    /// </summary>
    public interface IInboxReceiver
    {
        /// <summary>
        /// Returns only a bool, so a Duplicate and a Failed accept cannot be told apart through
        /// this method. eventType is optional and defaults to null.
        /// </summary>
        bool Receive(string topic, string businessKey, object payload, string eventType = null);
    }
}
