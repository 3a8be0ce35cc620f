/*
 * Declares a disposable notification sender with send, monitoring and statistics calls. It also
 * declares a factory that builds a sender from a webhook, with the uploader and rate limit
 * enforcer supplied by the caller.
 */
using AlroRex.Factories;
using AlroRex.Net;
using AlroRex.Notifications.Helpers;
using velveren.Logger;
using System;
using System.Timers;
using Helpers = AlroRex.Notifications.Helpers;

namespace AlroRex.Notifications
{
    public interface INotificationSender : IDisposable
    {
        void Send(string message);
        void StartMonitoring();
        void Statistics();
        void StopMonitoring();
    }

    public interface INotificationSenderFactory
    {
        INotificationSender GetInstance(string webhook, IUploader uploader, IRateLimitEnforcer rateLimitEnforcer);
    }
}
