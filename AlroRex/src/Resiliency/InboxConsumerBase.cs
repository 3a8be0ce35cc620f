/*
 * Deserializes an inbox record's JSON payload into the event type with Json.NET and passes it,
 * with the record and cancellation token, to the subclass handler. Unreadable or null payloads
 * become failed results instead of exceptions, while a null record throws.
 */
using System;
using System.Threading;
using System.Threading.Tasks;
using Newtonsoft.Json;
using AlroRex.Resiliency.Interfaces;
using TordeNia.Resiliency;

namespace AlroRex.Resiliency
{
    /// <summary>
    /// Convenience base for consumers that deserialize the stored JSON payload into
    /// <typeparamref name="TEvent"/> and hand it to the concrete handler.
    /// </summary>
    public abstract class InboxConsumerBase<TEvent> : IInboxConsumer where TEvent : class
    {
        public abstract string Topic { get; }

        /// <summary>Event name; defaults to the payload type name.</summary>
        public virtual string EventType => typeof(TEvent).Name;

        public Task<InboxProcessResult> ProcessAsync(InboxRecord record, CancellationToken cancellationToken)
        {
            if (record == null)
            {
                throw new ArgumentNullException(nameof(record));
            }

            TEvent payload;
            try
            {
                payload = JsonConvert.DeserializeObject<TEvent>(record.PayloadJson);
            }
            catch (Exception ex)
            {
                // The deserialization error message is kept in the failure text, and the handler
                // is not called.
                return Task.FromResult(InboxProcessResult.Fail("The stored payload could not be read as " + typeof(TEvent).Name + ": " + ex.Message));
            }

            // Json.NET can return null without throwing, for example for the JSON literal null.
            if (payload == null)
            {
                return Task.FromResult(InboxProcessResult.Fail("The stored payload deserialized to null as " + typeof(TEvent).Name + "."));
            }

            // Only a non-null payload reaches the abstract overload.
            return ProcessAsync(payload, record, cancellationToken);
        }

        protected abstract Task<InboxProcessResult> ProcessAsync(TEvent payload, InboxRecord record, CancellationToken cancellationToken);
    }
}
