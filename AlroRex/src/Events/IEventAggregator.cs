/*
 * Declares a typed publish/subscribe contract, where Subscribe returns a disposable handle, plus
 * an interface carrying application and migration ids for upload events.
 */
using System;

namespace AlroRex.Events
{
    public interface IEventAggregator
    {
        IDisposable Subscribe<TEvent>(Action<TEvent> eventHandler);
        bool HasAtLeastOneSubscriber<TEvent>();
        bool Publish<TEvent>(TEvent eventToPublishToSubscribers);
    }

    public interface IFileUploadEvent
    {
        string ApplicationUniqueId { get; set; }
        string MigrationId { get; set; }
    }
}
