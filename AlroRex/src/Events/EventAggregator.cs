/*
 * Routes published events to handlers, keyed by the exact event type. Subscribe adds a handler to
 * that type's bag under a lock and returns an Unsubscriber. Disposing the Unsubscriber rebuilds
 * the bag without the handler and swaps it in under the same lock. Publish reads the current bag
 * without locking and calls the handlers synchronously on the caller's thread.
 */
using System;
using System.Collections.Concurrent;
using AlroRex.Factories;
using velveren.Logger;
using velveren.Logger.Extensions;

namespace AlroRex.Events
{
    public class EventAggregator : IEventAggregator
    {
        private readonly ConcurrentDictionary<Type, ConcurrentBag<Delegate>> _eventHandlers = new ConcurrentDictionary<Type, ConcurrentBag<Delegate>>();
        private readonly VelverenLogger _logger;

        public EventAggregator(ILoggerFactory loggerFactory = null)
        {
            // With no factory the logger stays null and every log call is skipped.
            _logger = loggerFactory?.CreateInstance(nameof(EventAggregator));
        }
        
        public IDisposable Subscribe<TEvent>(Action<TEvent> eventHandler)
        {
            lock (_eventHandlers)
            {
                var eventHandlerBag = _eventHandlers.GetOrAdd(typeof(TEvent), type => new ConcurrentBag<Delegate>());
                eventHandlerBag.Add(eventHandler);
            }
            _logger?.LogDebug($"Subscribed to event of type {typeof(TEvent).Name}");

            return new Unsubscriber<TEvent>(_eventHandlers, eventHandler, _logger);
        }

        public bool HasAtLeastOneSubscriber<TEvent>()
        {
            // A type whose handlers were all removed keeps an empty bag, so this returns false for
            // it while Publish still returns true.
            return _eventHandlers.TryGetValue(typeof(TEvent), out var eventHandlerBag) && eventHandlerBag.Count > 0;
        }

        /// <summary>
        /// True means a bag exists for the type, not that a handler ran. Bag order is not
        /// guaranteed, and a handler that throws stops the rest because nothing catches the
        /// exception.
        /// </summary>
        public bool Publish<TEvent>(TEvent eventToPublishToSubscribers)
        {
            if (_eventHandlers.TryGetValue(typeof(TEvent), out var eventHandlerBag))
            {
                foreach (var handler in eventHandlerBag)
                {
                    // Only delegates of exactly Action<TEvent> are called; a handler stored under
                    // this type in any other shape is skipped.
                    if (handler is Action<TEvent> eventHandler)
                    {
                        eventHandler(eventToPublishToSubscribers);
                    }
                }
                _logger?.LogDebug($"Published event of type {typeof(TEvent).Name}");
                return true;
            }
            
            var msg = $"Event of type {typeof(TEvent).Name} does not have a handler subscribed; ignoring";
            _logger?.LogDebug(msg);
            
            return false;
        }

        private class Unsubscriber<TEvent> : IDisposable
        {
            private readonly ConcurrentDictionary<Type, ConcurrentBag<Delegate>> _eventHandlers;
            private readonly Action<TEvent> _eventHandler;
            private readonly VelverenLogger _logger;

            public Unsubscriber(ConcurrentDictionary<Type, 
                ConcurrentBag<Delegate>> eventHandlers, 
                Action<TEvent> eventHandler,
                VelverenLogger logger)
            {
                _eventHandlers = eventHandlers;
                _eventHandler = eventHandler;
                _logger = logger;
            }

            /// <summary>
            /// Each call removes at most one entry equal to the handler. A handler subscribed twice
            /// therefore stays registered once after a single disposal.
            /// </summary>
            public void Dispose()
            {
                lock (_eventHandlers)
                if (_eventHandlers.TryGetValue(typeof(TEvent), out var eventHandlerBag))
                {
                    // remove the event handler by creating a new collection
                    var newEventHandlerBag = new ConcurrentBag<Delegate>();
                    bool removed = false;

                    foreach (var argument in eventHandlerBag)
                    {
                        if (!removed && argument.Equals(_eventHandler))
                        {
                            removed = true;
                            continue;
                        }

                        newEventHandlerBag.Add(argument);
                    }

                    // Copy and replace run under the same lock as Subscribe, so no change is lost.
                    _eventHandlers[typeof(TEvent)] = newEventHandlerBag;

                    _logger?.LogDebug($"Unsubscribed from event of type {typeof(TEvent).Name}");
                }
            }
        }
    }
}
