using System;
using System.Collections.Generic;
using System.Threading.Tasks;
using AlroRex.Net;
using AlroRex.Notifications.Helpers;
using static PelbeFen.Enums;
using velveren.Logger;
using velveren.Logger.Extensions;
using TordeNia;

namespace AlroRex.Notifications
{
    /// <summary>
    /// Routes messages to webhooks, keeping one NotificationSender and one background
    /// queue-draining task per distinct webhook string.
    /// </summary>
    public class NotificationDispatcher : IDisposable
    {
        private readonly INotificationSenderFactory _notificationSenderFactory;
        private readonly RateLimitEnforcerFactory _rateLimitEnforcerFactory;
        private readonly IUploader _uploader;
        private readonly VelverenLogger _logger;

        /// <summary>
        /// Keyed by the exact webhook string, so URLs that differ only in case or formatting get
        /// separate senders and separate rate limits.
        /// </summary>
        private readonly Dictionary<string, NotificationSender> _senders =
            new Dictionary<string, NotificationSender>();

        private readonly List<Task> _senderTasks = new List<Task>();

        public NotificationDispatcher(INotificationSenderFactory notificationSenderFactory, IUploader uploader,
            RateLimitEnforcerFactory rateLimitEnforcerFactory, VelverenLogger logger = null)
        {
            _notificationSenderFactory = notificationSenderFactory;
            _uploader = uploader;
            _rateLimitEnforcerFactory = rateLimitEnforcerFactory;
            _logger = logger;
        }

        /// <summary>
        /// Cancels all enqueued notifications
        /// </summary>
        public void CancelAll()
        {
            foreach (var sender in _senders.Values)
            {
                try
                {
                    sender.StopMonitoring();
                }
                catch (Exception ex)
                {
                    _logger?.LogException("cancelling NotificationSender", ex);
                    continue;
                }
            }

            try
            {
                Task.WaitAll(_senderTasks.ToArray());
            }
            catch (AggregateException ex)
            {
                _logger?.LogException("waiting for NotificationSender tasks", ex);
            }

            _senderTasks.Clear();

            foreach (var sender in _senders.Values)
            {
                sender?.Dispose();
            }

            _senders.Clear();
        }

        /// <summary>
        /// Completes every queue before disposing the senders so their Take loops leave through the
        /// CompleteAdding path; CancelAll waits for the tasks in _senderTasks before disposing.
        /// </summary>
        public void Dispose()
        {
            try
            {
                CancelAll();
            }
            catch
            {
                // ignored
            }
        }

        /// <summary>
        /// Sends the same message to a list of webhooks
        /// </summary>
        public void SendNotification(List<string> webHooks, string message)
        {
            foreach (var webHook in webHooks)
            {
                // setup a new NotificationSender if needed
                SendNotification(webHook, message);
            }
        }

        /// <summary>
        /// Sends different messages to given webhooks. Every webhook will receive a custom message based on their <see cref="MessagingSystem"/>.
        /// </summary>
        /// <param name="messages">Contains the MessagingSystem as a key and a message as a value</param>
        public void SendNotification(List<NotificationWebhook> webHooks, Dictionary<MessagingSystem, string> messages)
        {
            foreach (var webHook in webHooks)
            {
                // Webhooks whose messaging system has no entry in messages are skipped without
                // sending anything.
                if (!messages.TryGetValue(webHook.MessagingSystem, out var message))
                    continue;

                SendNotification(webHook.WebHook, message);
            }
        }

        public void SendNotification(string webhook, string message)
        {
            // start sender if webhook is not in the list yet
            if (!_senders.ContainsKey(webhook))
            {
                // Every new sender gets its own rate limit enforcer from the factory, so limits
                // apply per webhook rather than across all of them.
                var sender = (NotificationSender)_notificationSenderFactory.GetInstance(webhook, _uploader,
                        _rateLimitEnforcerFactory.GetInstance());

                _senders.Add(webhook, sender);
                // StartMonitoring blocks until the queue is completed, so it runs on a pool task;
                // messages queued before the task starts wait in the queue.
                _senderTasks.Add(Task.Run(() => { sender.StartMonitoring(); }));
            }

            // send the message to the webhook
            _senders[webhook].Send(message);
        }

        public void Statistics()
        {
            foreach (var sender in _senders.Values)
            {
                sender.Statistics();
            }
        }
    }
}
