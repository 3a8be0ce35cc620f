''' <summary>
''' Returns whatever is left of a two-second gap since the last recorded send, never less than zero.
''' The last-send time starts at construction, so a first send may also wait. For example, with a
''' last send at 10.0 s, a query at 10.5 s gives 1.5 s and a query at 13 s gives zero.
''' </summary>
Public Class SlackRateLimitEnforcer
    Implements IRateLimitEnforcer

    Private _lastTimeSent As DateTime = DateTime.Now
    Private ReadOnly _twoSeconds As Long = TimeSpan.FromSeconds(2).Ticks

    Friend Sub New()
    End Sub

    Public Sub MessageSent() Implements IRateLimitEnforcer.MessageSent
        _lastTimeSent = DateTime.Now
    End Sub

    Public Sub MessageSent(ByVal time As Date) Implements IRateLimitEnforcer.MessageSent
        _lastTimeSent = time
    End Sub

    ' NOTE: Only 1 message per 2 seconds
    Public Function GetDelay() As TimeSpan Implements IRateLimitEnforcer.GetDelay
        Return GetDelay(DateTime.Now)
    End Function

    Public Function GetDelay(ByVal time As Date) As TimeSpan Implements IRateLimitEnforcer.GetDelay
        Return TimeSpan.FromTicks(Math.Max(0, _twoSeconds - (time.Ticks - _lastTimeSent.Ticks)))
    End Function
End Class
