' Schedules a monthly sync on the ScheduleRank occurrence of ScheduleDay, optionally shifted by
' OffsetDay days. GetNextSyncDate undoes the shift, moves to the first of the following month and
' reuses GetFirstSyncDate. That method moves one more month ahead when its candidate is not after
' its start.
Imports VellaRix

Namespace NorviNor
Public Class DayOfTheNthWeekStrategy
    Inherits SchedulingStrategy
    Implements ISchedulingStrategy

#Region "Implement ISchedulingStrategy"

    Public Function GetFirstSyncDate(
            startingAt As Date,
            settings As AlroRex.Settings.CoreSettings) As Date? Implements ISchedulingStrategy.GetFirstSyncDate

        Try
            Dim startDay As Date = startingAt.Date
            Dim createdAt As Date = startDay.Add(New TimeSpan(settings.ScheduleTime.Hour, settings.ScheduleTime.Minute, 0))

            ' Find the day
            Dim nextDate As Date? = GetNthDayOfTheWeekForMonth(startingAt, settings.ScheduleDay, settings.ScheduleRank, createdAt)

            ' The helper starts from the weekday's first occurrence. For a month starting on a
            ' Wednesday and a SecondWeek Tuesday, the Sunday before the 1st plus two days falls
            ' before the month, so a week is added to reach the 7th, and one more week gives the
            ' 14th.
            If settings.AddOffsetDay Then
                nextDate = nextDate.Value.AddDays(settings.OffsetDay)
            End If

            If nextDate.Value <= startingAt Then
                nextDate = GetNthDayOfTheWeekForMonth(nextDate.Value.Date.AddMonths(1), settings.ScheduleDay, settings.ScheduleRank, settings.ScheduleTime)

                If settings.AddOffsetDay Then
                    nextDate = nextDate.Value.AddDays(settings.OffsetDay)
                End If
            End If

            Return nextDate
        Catch ex As Exception
            Logger.WriteException("while computing the first sync date", ex, Logger.Severity.Errors, "", False)
        End Try

        Return startingAt.AddDays(1)
    End Function

    Public Function GetNextSyncDate(
            lastSyncDate As Date,
            settings As AlroRex.Settings.CoreSettings) As Date? Implements ISchedulingStrategy.GetNextSyncDate

        Dim baseDate As Date = lastSyncDate
        If settings.AddOffsetDay Then
            ' Removing the offset finds the month the rank belongs to; otherwise an offset that
            ' pushed the sync into the next month would skip a month.
            baseDate = lastSyncDate.AddDays(-settings.OffsetDay)
        End If
        Dim firstOfTheMonth As New Date(baseDate.Year, baseDate.Month, 1)
        Dim nextMonth As Date = firstOfTheMonth.AddMonths(1)
        Return GetFirstSyncDate(nextMonth, settings)
    End Function

#End Region
End Class
End Namespace
