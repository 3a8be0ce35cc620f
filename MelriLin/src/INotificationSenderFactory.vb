' Builds a notification sender from a webhook string, an uploader, a rate-limit enforcer and a
' retry policy.
Imports AlroRex.Net

Public Interface INotificationSenderFactory
    Function GetInstance(ByVal webhook As String, ByVal uploader As IUploader, ByVal rateLimitEnforcer As IRateLimitEnforcer, ByVal retryPolicy As IRetryPolicy) As INotificationSender
End Interface
