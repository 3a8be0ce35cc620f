/*
 * Creates a new NotificationSender on every call, passing the logger given at construction and
 * using the public constructor, so no retry delay provider is supplied.
 */
using AlroRex.Net;
using AlroRex.Notifications.Helpers;
using velveren.Logger;

namespace AlroRex.Notifications
{
    public class NotificationSenderFactory : INotificationSenderFactory
    {
        private readonly VelverenLogger _logger;

        public NotificationSenderFactory(VelverenLogger logger = null)
        {
            _logger = logger;
        }

        public INotificationSender GetInstance(string webhook, IUploader uploader, IRateLimitEnforcer rateLimitEnforcer)
        {
            return new NotificationSender(webhook, uploader, rateLimitEnforcer, _logger);
        }
    }
}
