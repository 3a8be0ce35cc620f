''' <summary>
''' Computes how long to wait before each retry and decides whether a failure is retried. The delay
''' grows linearly from the minimum to the maximum as the shared retry count rises, so callers must
''' call IncrementRetryCount after each retry and ResetRetryCount after a success.
''' </summary>
Public Class MSTeamsRetryPolicy
    Implements IRetryPolicy

    Private _minDelay As TimeSpan
    Private _maxDelay As TimeSpan
    Private _maxRetry As Integer
    Private _retryCount As Integer

    Friend Sub New(minDelay As TimeSpan, maxDelay As TimeSpan, maxRetry As Integer)

        _minDelay = minDelay
        _maxDelay = maxDelay
        _maxRetry = maxRetry

    End Sub

    Public Function GetDelay(delay As TimeSpan?) As TimeSpan Implements IRetryPolicy.GetDelay
        Try

            ' For example, with min 1s, max 11s, maxRetry 5 and retryCount 2, this gives 1 + 10 ×
            ' 2 / 5 = 5s, always clamped between min and max.
            Return TimeSpan.FromTicks(CLng(Math.Min(_maxDelay.Ticks,
                                                    Math.Max(_minDelay.Ticks, _minDelay.Ticks + ((_maxDelay.Ticks - _minDelay.Ticks) * _retryCount) / _maxRetry)
                                                    )
                                            )
                                     )

        Catch

            ' If the arithmetic or the conversion to Long throws, wait one second per retry so
            ' far.
            Return TimeSpan.FromSeconds(_retryCount)
        End Try
    End Function

    Public Sub IncrementRetryCount() Implements IRetryPolicy.IncrementRetryCount

        _retryCount += 1
    End Sub

    Public Sub ResetRetryCount() Implements IRetryPolicy.ResetRetryCount

        _retryCount = 0
    End Sub

    Public Function ShouldRetry(ex As Exception) As Boolean Implements IRetryPolicy.ShouldRetry

        ' Only HTTP 429 (too many requests) is retried: the uploader reports it as
        ' TooManyRequestsException, other senders with "429" in the message.
        If (TypeOf ex Is AlroRex.TooManyRequestsException OrElse ex.Message.Contains("429")) AndAlso (_retryCount < _maxRetry) Then

            ' Retries stop once the count reaches maxRetry.
            Return True
        End If

        Return False
    End Function
End Class
