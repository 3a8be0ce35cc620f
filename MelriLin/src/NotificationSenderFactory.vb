''' <summary>
''' Creates a NotificationSender for a webhook from the uploader, rate-limit enforcer and retry
''' policy passed in; the dispatcher calls it once per new webhook.
''' </summary>
Public Class NotificationSenderFactory
    Implements INotificationSenderFactory

    Public Function GetInstance(webhook As String, uploader As AlroRex.Net.IUploader, rateLimitEnforcer As IRateLimitEnforcer, retryPolicy As IRetryPolicy) As INotificationSender Implements INotificationSenderFactory.GetInstance
        Return New NotificationSender(webhook, uploader, rateLimitEnforcer, retryPolicy)
    End Function
End Class
