Imports VellaRix
Public Class MSTeamsRateLimitEnforcer
    Implements IRateLimitEnforcer

    Private ReadOnly _thresholds As New List(Of RateLimitThreshold)

    Private ReadOnly _sentHistory As New Queue(Of Date)

    Private ReadOnly _maxThreshold As TimeSpan

    Friend Sub New(thresholds As List(Of RateLimitThreshold))

        If thresholds Is Nothing Then Throw New ArgumentNullException(NameOf(thresholds))
        If thresholds.Count = 0 Then Throw New ArgumentException("You must provide at least one threshold.", NameOf(thresholds))

        ' Sorted shortest period first, so the shortest exceeded period is the one reported and
        ' used for the delay.
        _thresholds = thresholds.OrderBy(Function(t) t.Period).ToList()

        _maxThreshold = GetMaxThreshold()
    End Sub

    Public Function GetDelay(time As Date) As TimeSpan Implements IRateLimitEnforcer.GetDelay

        ' Zero means no threshold is reached and the send can go ahead now.
        Dim threshold = GetReachedThreshold(time)
        If threshold Is Nothing Then

            Return TimeSpan.Zero
        End If

        Return GetClearTime(threshold, time)
    End Function

    Public Function GetDelay() As TimeSpan Implements IRateLimitEnforcer.GetDelay

        Return GetDelay(DateTime.Now)
    End Function

    Public Sub MessageSent(time As Date) Implements IRateLimitEnforcer.MessageSent
        ' Track outgoing message time.
        _sentHistory.Enqueue(time)

        CleanSentHistory(time)
    End Sub

    Public Sub MessageSent() Implements IRateLimitEnforcer.MessageSent

        MessageSent(DateTime.Now)
    End Sub

    Private Sub CleanSentHistory(time As Date)

        ' Only the oldest entry is checked, which assumes times arrive in non-decreasing order.
        ' Entries older than the longest period cannot count toward any threshold.
        While _sentHistory.Count > 0 AndAlso time.Subtract(_sentHistory.Peek()) > _maxThreshold

            _sentHistory.Dequeue()
        End While
    End Sub

    Private Function GetMaxThreshold() As TimeSpan

        ' The constructor requires at least one threshold, so MinValue is always replaced.
        Dim maxPeriod = TimeSpan.MinValue

        For Each threshold In _thresholds

            If threshold.Period > maxPeriod Then

                maxPeriod = threshold.Period
            End If
        Next

        Return maxPeriod
    End Function

    Private Function GetReachedThreshold(time As Date) As RateLimitThreshold
        ' Loop through the thresholds, beginning with the lowest.
        For Each threshold In _thresholds

            Dim count = 0

            For Each sentTime In _sentHistory

                ' A message exactly Period old still counts.
                If time.Subtract(sentTime) <= threshold.Period Then

                    ' If sent time is within the period threshold, increment count.
                    count += 1
                End If
            Next
            ' Check if the count reaches the specific threshold
            If count >= threshold.MaxAllowedRequests Then

                ' A threshold is hit once the count reaches MaxAllowedRequests, so the next
                ' message cannot exceed it.
                Logger.Write($"Threshold {threshold.Period} has been hit.", Logger.Severity.Warning)
                Return threshold
            End If
        Next

        Return Nothing
    End Function

    ''' <summary>
    ''' Waits until the oldest message inside the window ages out. Example: period 1s, oldest at
    ''' 10:00:00.2, now 10:00:00.9 gives 0.3s.
    ''' </summary>
    Private Function GetClearTime(threshold As RateLimitThreshold, time As Date) As TimeSpan
        ' Threshold reached. Find the message that keeps this threshold from resetting.
        Dim times = New List(Of DateTime)()

        For Each [date] In _sentHistory

            If time.Subtract([date]) <= threshold.Period Then times.Add([date])
        Next

        If times.Count = 0 OrElse times.Count < (threshold.MaxAllowedRequests - 1) Then

            ' Nothing here; we haven't come close to this threshold.
            Return TimeSpan.Zero
        End If

        ' Sort the selected history.
        times.Sort()

        ' Get the first message in the selected group.
        Dim firstMessage = times(0)

        ' The count returns to normal when the first message is more than [Period] old.
        ' Therefore, find the point in time at which this message * becomes * more than [Period] old.
        Dim clearTime = firstMessage.Add(threshold.Period)

        ' Get the different from requested time and returns it. If it's at least 1 tick, it's > period.
        Return TimeSpan.FromTicks(Math.Max(0, clearTime.Subtract(time).Ticks))
    End Function
End Class
