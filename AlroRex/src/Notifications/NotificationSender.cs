/*
 * Queues messages for a single webhook and sends them one at a time from StartMonitoring's loop,
 * which blocks on the queue until StopMonitoring marks it complete. Each message goes through a
 * retry policy. Before every attempt the rate limiter's delay is slept, then the uploader is
 * called. Counters for total, sent, retried and discarded messages are updated with Interlocked
 * and reported by Statistics. Dispose stops the queue before disposing it.
 */
using System;
using System.Collections.Concurrent;
using System.Threading;
using Polly;
using AlroRex.Net;
using AlroRex.Notifications.Helpers;
using velveren.Logger;
using velveren.Logger.Extensions;

namespace AlroRex.Notifications
{
    public class NotificationSender : INotificationSender
    {

        /// <summary>
        /// Unbounded, so Send's TryAdd never waits. After CompleteAdding, TryAdd throws
        /// InvalidOperationException instead of returning false.
        /// </summary>
        private readonly BlockingCollection<string> _messageQueue = new BlockingCollection<string>();
        private readonly IRateLimitEnforcer _rateLimitEnforcer;
        private readonly ISyncPolicy _sendPolicy;
        private readonly IUploader _uploader;
        private readonly string _webhook;
        private readonly VelverenLogger _logger;
        private int _discardMsg;
        private int _msgSentCount;
        private int _retryCount;
        private int _totalMsgCount;

        public NotificationSender(string webhook, IUploader uploader, IRateLimitEnforcer rateLimitEnforcer,
            VelverenLogger logger = null)
            : this(webhook, uploader, rateLimitEnforcer, logger, null)
        {
        }

        internal NotificationSender(string webhook, IUploader uploader, IRateLimitEnforcer rateLimitEnforcer,
            VelverenLogger logger, Func<int, Exception, TimeSpan> retryDelayProvider)
        {
            _webhook = webhook;
            _uploader = uploader;
            _rateLimitEnforcer = rateLimitEnforcer;
            _logger = logger;
            // One policy instance is built here and reused for every message this sender handles.
            _sendPolicy = NotificationRetryPolicy.CreateSyncPolicy(logger, "webhook", retryDelayProvider);
        }

        internal int SentCount => _msgSentCount;

        internal int RetryCount => _retryCount;

        internal int DiscardedCount => _discardMsg;

        public void Dispose()
        {
            StopMonitoring();
            _messageQueue?.Dispose();
        }

        public void Send(string message)
        {
            _logger?.LogInformation(
                $"Adding a notification to the message queue for {RedactWebhook(_webhook)}. {_messageQueue.Count} messages are already in the queue.");
            // Once StopMonitoring has run, this throws and the total below is not incremented.
            _messageQueue.TryAdd(message);
            Interlocked.Increment(ref _totalMsgCount);
        }

        public void StartMonitoring()
        {
            try
            {
                while (true)
                {
                    // Take blocks while the queue is empty. After CompleteAdding it still returns
                    // the remaining messages and throws InvalidOperationException only once the
                    // queue is drained, so queued messages are sent before the loop ends.
                    var message = _messageQueue.Take();
                    _logger?.LogInformation("Processing notification to " + RedactWebhook(_webhook));
                    SendMessage(message);
                }
            }
            catch (InvalidOperationException)
            {
                _logger?.LogInformation(
                    "The NotificationSender has received a CompleteAdding signal and is shutting down.");
            }
            catch (Exception ex)
            {
                // Any other exception ends the loop for good. Later Sends still queue messages,
                // but nothing takes them.
                _logger?.LogException("while sending a message to " + RedactWebhook(_webhook), ex);
            }
        }

        public void Statistics()
        {
            var inQueue = _messageQueue.Count;
            _logger?.LogInformation($"NotificationSender Statistics for {RedactWebhook(_webhook)}: Total: {_totalMsgCount}, Sent: {_msgSentCount}, Retries: {_retryCount}, Discarded: {_discardMsg}, In Queue: {inQueue}");
        }

        public void StopMonitoring()
        {
            try
            {
                _logger?.LogDebug("Stopping NotificationSender.");
                // Marks the queue complete so the loop drains it and exits. A call on an already
                // disposed queue throws, and the exception is logged here.
                _messageQueue.CompleteAdding();
            }
            catch (Exception ex)
            {
                _logger?.LogException("while stopping to monitor the message queue", ex);
                return;
            }
        }

        internal void SendMessage(string message)
        {
            // Captured by the lambda so each policy execution sees how many ran before it. For
            // example, success on the third try adds 2 to RetryCount and 1 to SentCount.
            var attempt = 0;

            try
            {
                _sendPolicy.Execute(() =>
                {
                    var currentAttempt = attempt++;
                    if (currentAttempt > 0)
                        Interlocked.Increment(ref _retryCount);

                    // Retries wait for the rate limiter's delay too, not just first attempts.
                    Thread.Sleep(_rateLimitEnforcer.GetDelay());
                    _uploader.SendMessage(_webhook, message);
                    Interlocked.Increment(ref _msgSentCount);
                    _rateLimitEnforcer.MessageSent();
                    _logger?.LogDebug($"Message sent. {_messageQueue.Count} messages in the queue.");
                });
            }
            catch (Exception ex)
            {
                // Reached when the policy stops retrying. The message is dropped and counted, and
                // the monitoring loop moves on to the next one.
                Interlocked.Increment(ref _discardMsg);
                _logger?.LogException("sending a notification to the messaging platform", ex);
                return;
            }
        }

        // Webhook URLs carry access tokens in their path, so only the host is logged.
        private static string RedactWebhook(string webhook)
        {
            Uri uri;
            // Keeps only scheme, host and port, dropping path and query. A string that is not an
            // absolute URI is replaced by a fixed phrase.
            if (Uri.TryCreate(webhook, UriKind.Absolute, out uri))
                return uri.GetLeftPart(UriPartial.Authority);
            return "the webhook";
        }
    }
}
