' Retries only rate-limit failures, up to a fixed count. Callers must increment and reset the
' count themselves.
Imports AlroRex

Public Class SlackRetryPolicy
    Implements IRetryPolicy

    Private ReadOnly _maxRetry As Integer
    Private _retryCount As Integer

    Friend Sub New(ByVal maxRetry As Integer)
        _maxRetry = maxRetry
    End Sub

    Public Sub IncrementRetryCount() Implements IRetryPolicy.IncrementRetryCount
        _retryCount += 1
    End Sub

    Public Sub ResetRetryCount() Implements IRetryPolicy.ResetRetryCount
        _retryCount = 0
    End Sub

    ''' <summary>
    ''' A supplied delay is used unchanged; otherwise the wait is one second.
    ''' </summary>
    Public Function GetDelay(ByVal delay As TimeSpan?) As TimeSpan Implements IRetryPolicy.GetDelay
        If delay.HasValue Then
            Return delay.Value
        Else
            Return TimeSpan.FromSeconds(1)
        End If
    End Function

    Public Function ShouldRetry(ByVal ex As Exception) As Boolean Implements IRetryPolicy.ShouldRetry
        ' The exception type must match exactly, so subclasses are not retried. With maxRetry 4,
        ' counts 0 through 3 allow a retry and a count of 4 stops.
        If ex.GetType = GetType(TooManyRequestsException) AndAlso _retryCount < _maxRetry Then
            Return True
        End If
        Return False
    End Function
End Class
