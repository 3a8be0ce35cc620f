' Routes outgoing messages to one NotificationSender per webhook string, creating it lazily on the
' first message for that webhook. Each new sender gets its own rate-limit enforcer and retry
' policy, and its StartMonitoring loop runs on a Task.Run worker. After that, the dispatcher only
' enqueues messages through Send. CancelAll, which Dispose calls, asks every sender to stop
' accepting messages. The sender dictionary is read and written without a lock.
Imports AlroRex.Net
Imports VellaRix
Imports TordeNia
Imports PelbeFen.Enums

Public Class NotificationDispatcher
    Implements IDisposable

    Private ReadOnly _senders As Dictionary(Of String, NotificationSender)
    ''' <summary>
    ''' Holds the worker task running each sender's monitoring loop, one per webhook added.
    ''' </summary>
    Private ReadOnly _senderTasks As List(Of Threading.Tasks.Task)
    Private ReadOnly _notificationSenderFactory As INotificationSenderFactory
    Private ReadOnly _uploader As IUploader
    ''' <summary>
    ''' Each sender gets its own rate-limit enforcer and its own retry policy, so one webhook's
    ''' retry count is not changed by another's sends.
    ''' </summary>
    Private ReadOnly _rateLimitEnforcerFactory As RateLimitEnforcerFactory
    Private ReadOnly _retryPolicyFactory As Func(Of IRetryPolicy)

    Public Sub New(notificationSenderFactory As INotificationSenderFactory, uploader As IUploader, rateLimitEnforcerFactory As RateLimitEnforcerFactory, retryPolicyFactory As Func(Of IRetryPolicy))
        _senders = New Dictionary(Of String, NotificationSender)
        _senderTasks = New List(Of Threading.Tasks.Task)
        _notificationSenderFactory = notificationSenderFactory
        _uploader = uploader
        _rateLimitEnforcerFactory = rateLimitEnforcerFactory
        _retryPolicyFactory = retryPolicyFactory
    End Sub

    ''' <summary>
    ''' Each sender is stopped in its own Try, so one failure is logged and the remaining senders
    ''' are still stopped.
    ''' </summary>
    Public Sub CancelAll()
        For Each sender In _senders.Values
            Try
                sender.StopMonitoring()
            Catch ex As Exception
                Logger.WriteException("cancelling NotificationSender", ex, Logger.Severity.Errors, "", False)
            End Try
        Next sender
    End Sub

    Public Sub SendNotification(webHooks As List(Of String), message As String)

        For Each webhook In webHooks
            SendNotification(webhook, message)
        Next webhook
    End Sub

    ''' <summary>
    ''' The message is picked by each webhook's MessagingSystem. A system with no entry in messages
    ''' makes the Dictionary indexer throw KeyNotFoundException.
    ''' </summary>
    Public Sub SendNotification(webHooks As List(Of NotificationWebhook), messages As Dictionary(Of MessagingSystem, String))
        For Each notificationWebhook In webHooks
            Dim message As String = messages(notificationWebhook.MessagingSystem)
            SendNotification(notificationWebhook.WebHook, message)
        Next notificationWebhook
    End Sub

    Public Sub SendNotification(webhook As String, message As String)
        ' Only the first message for a webhook creates a sender; later calls reuse the same sender
        ' and queue.
        If Not _senders.ContainsKey(webhook) Then
            Dim notificationSender = _notificationSenderFactory.GetInstance(webhook,
                                                                            _uploader,
                                                                            _rateLimitEnforcerFactory.GetInstance(),
                                                                            _retryPolicyFactory())
            ' The CType requires the factory to return a NotificationSender; any other
            ' INotificationSender implementation raises InvalidCastException.
            _senders.Add(webhook, CType(notificationSender, NotificationSender))
            ' The loop may not have started yet when Send runs below, but the message waits in the
            ' sender's queue until it does.
            _senderTasks.Add(Task.Run(Sub() notificationSender.StartMonitoring()))
        End If

        _senders(webhook).Send(message)
    End Sub

    ''' <summary>
    ''' Swallows any exception from CancelAll.
    ''' </summary>
    Public Sub Dispose() Implements IDisposable.Dispose
        Try
            CancelAll()
        Catch
        End Try
    End Sub

    ''' <summary>
    ''' Forwards to each sender's Statistics in turn.
    ''' </summary>
    Public Sub Statistics()
        For Each sender In _senders.Values
            sender.Statistics()
        Next
    End Sub
End Class
