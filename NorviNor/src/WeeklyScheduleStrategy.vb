' Schedules a weekly sync at the configured time on ScheduleDay, comparing weekdays by their
' Sunday-first numbering. A start on a later weekday, or on the same weekday once the time has
' passed, goes through GetScheduleDayNextWeek. GetNextSyncDate simply adds seven days to the last
' sync.
Imports VellaRix

Namespace NorviNor
Public Class WeeklyScheduleStrategy
    Inherits SchedulingStrategy
    Implements ISchedulingStrategy

#Region "Implement ISchedulingStrategy"

    Public Function GetFirstSyncDate(
            startingAt As Date,
            settings As AlroRex.Settings.CoreSettings) As Date? Implements ISchedulingStrategy.GetFirstSyncDate

        Try
            Dim timeOfTheDay As New TimeSpan(settings.ScheduleTime.Hour, settings.ScheduleTime.Minute, 0)
            Dim nextDate As Date? = startingAt.Date.Add(timeOfTheDay)

            If (startingAt.DayOfWeek = settings.ScheduleDay) Then
                ' The check is strictly positive, so a start exactly at the scheduled minute goes
                ' to next week.
                If (nextDate.Value.Subtract(startingAt).TotalSeconds > 0) Then
                    Return nextDate
                Else
                    Return GetScheduleDayNextWeek(nextDate.Value, settings.ScheduleDay)
                End If
            ElseIf (startingAt.DayOfWeek > settings.ScheduleDay) Then
                ' Start on Thursday (4) with a Tuesday (2) schedule: the helper takes this week's
                ' Sunday plus seven days and picks index 2, which is next week's Tuesday at the
                ' scheduled time.
                Return GetScheduleDayNextWeek(nextDate.Value, settings.ScheduleDay)
            Else
                Return nextDate.Value.AddDays(settings.ScheduleDay - startingAt.DayOfWeek)
            End If
        Catch ex As Exception
            Logger.WriteException("while computing the first sync date", ex, Logger.Severity.Errors, "", False)
        End Try

        Return startingAt.AddDays(1)
    End Function

    Public Function GetNextSyncDate(
            lastSyncDate As Date,
            settings As AlroRex.Settings.CoreSettings) As Date? Implements ISchedulingStrategy.GetNextSyncDate

        Return lastSyncDate.AddDays(7)
    End Function

#End Region
End Class
End Namespace
