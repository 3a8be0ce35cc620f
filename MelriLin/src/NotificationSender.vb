' Queues messages for one webhook and delivers them in order on a single consumer loop. Send adds
' to a BlockingCollection; StartMonitoring blocks on Take and hands each message to SendMessage.
' SendMessage waits the rate-limit delay, uploads, and retries according to the retry policy.
' StopMonitoring calls CompleteAdding; once the queue is empty, Take throws
' InvalidOperationException and the loop ends.
Imports System.Collections.Concurrent
Imports AlroRex
Imports VellaRix

Public Class NotificationSender
    Implements INotificationSender

    Private ReadOnly _uploader As AlroRex.Net.IUploader
    Private ReadOnly _webhook As String
    Private ReadOnly _messageQueue As BlockingCollection(Of String)
    Private ReadOnly _rateLimitEnforcer As IRateLimitEnforcer
    Private ReadOnly _retryPolicy As IRetryPolicy

    ''' <summary>
    ''' Counters: totalMsgCount is incremented by Send on the caller's thread, the other three on
    ''' the monitoring thread.
    ''' </summary>
    Private totalMsgCount As Integer
    Private msgSentCount As Integer
    Private retryCount As Integer
    Private discardMsg As Integer

    Public Sub New(webhook As String,
                    uploader As AlroRex.Net.IUploader,
                    rateLimitEnforcer As IRateLimitEnforcer,
                    retryPolicy As IRetryPolicy)
        _messageQueue = New BlockingCollection(Of String)()
        _webhook = webhook
        _uploader = uploader
        _rateLimitEnforcer = rateLimitEnforcer
        _retryPolicy = retryPolicy
    End Sub

    Public Sub Send(message As String) Implements INotificationSender.Send
        Logger.Write($"Adding a notification to the message queue for {_webhook}. {_messageQueue.Count} messages are already in the queue.", Logger.Severity.Information)
        ' After StopMonitoring, TryAdd returns False and the message is not queued, yet
        ' totalMsgCount is still incremented.
        _messageQueue.TryAdd(message)
        totalMsgCount += 1
    End Sub

    Private Sub SendMessage(message As String)
        ' The same message is retried until it is sent or the policy refuses, so later messages
        ' wait behind it.
        While True
            Try
                ' The rate-limit delay is applied before every attempt, retries included.
                Threading.Thread.Sleep(_rateLimitEnforcer.GetDelay())
                _uploader.SendMessage(_webhook, message)
                msgSentCount += 1
                _rateLimitEnforcer.MessageSent()
                ' A success resets the retry count, so the next message starts from zero retries.
                _retryPolicy.ResetRetryCount()
                Logger.Write($"Message sent. {_messageQueue.Count} messages in the queue.", Logger.Severity.Debug)
                Exit While
            Catch ex As Exception
                retryCount += 1
                ' RetryAfter is used only when the exception type is exactly
                ' TooManyRequestsException, not a subclass; otherwise GetDelay receives Nothing.
                Dim retryAfter As TimeSpan? = If(ex.GetType() = GetType(TooManyRequestsException), CType(ex, TooManyRequestsException).RetryAfter, Nothing)
                If _retryPolicy.ShouldRetry(ex) Then
                    Dim delay As TimeSpan = _retryPolicy.GetDelay(retryAfter)
                    Logger.Write($"The message has been rejected by the messaging platform. Waiting {delay} before retrying...", Logger.Severity.Information)
                    Threading.Thread.Sleep(delay)
                    ' The retry count is raised after sleeping, so GetDelay sees the count from
                    ' before this attempt.
                    _retryPolicy.IncrementRetryCount()
                Else
                    ' When the policy gives up, the message is counted as discarded and dropped,
                    ' and the retry count is reset for the next message.
                    discardMsg += 1
                    Logger.WriteException("sending a notification to the messaging platform", ex, Logger.Severity.Errors, "", False)
                    _retryPolicy.ResetRetryCount()
                    Exit While
                End If
            End Try
        End While
    End Sub

    Public Sub StartMonitoring() Implements INotificationSender.StartMonitoring
        Try
            While True
                ' Take blocks while the queue is empty, so this thread idles until Send adds a
                ' message or adding is completed.
                Dim message As String = _messageQueue.Take()
                Logger.Write($"Processing notification to {_webhook}", Logger.Severity.Information)
                SendMessage(message)
            End While
        Catch ex As InvalidOperationException
            Logger.Write("The NotificationSender has received a CompleteAdding signal and is shutting down.", Logger.Severity.Information)
        Catch ex As Exception
            Logger.WriteException($"while sending a message to {_webhook}", ex, Logger.Severity.Errors, "", False)
        End Try
    End Sub

    Public Sub StopMonitoring() Implements INotificationSender.StopMonitoring
        Try
            Logger.Write("Stopping NotificationSender.", Logger.Severity.Debug)
            ' Messages already queued are still delivered before the loop exits.
            _messageQueue.CompleteAdding()
        Catch ex As Exception
            Logger.WriteException("while stopping to monitor the message queue", ex, Logger.Severity.Errors, "", False)
        End Try
    End Sub

    Public Sub Statistics()
        ' Reads the queue length into a local and returns without using it.
        Dim ignore As Integer = _messageQueue.Count
    End Sub
End Class
