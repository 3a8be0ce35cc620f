' Schedules a monthly sync at the configured time on the last occurrence of ScheduleDay. It asks
' the base helper for the fifth occurrence, which overshoots into the next month when there is
' none, and then takes the fourth instead. If that date is not after the start, the same search
' runs for the following month. GetNextSyncDate feeds it the first of the next month.
Imports VellaRix

Namespace NorviNor
Public Class LastWeekDayOfTheMonthStrategy
    Inherits SchedulingStrategy
    Implements ISchedulingStrategy

#Region "Implement ISchedulingStrategy"

    Public Function GetFirstSyncDate(
            startingAt As Date,
            settings As AlroRex.Settings.CoreSettings) As Date? Implements ISchedulingStrategy.GetFirstSyncDate

        Try
            Dim checkedDate As Date = startingAt.Date
            Dim createdAt As Date = checkedDate.Add(New TimeSpan(settings.ScheduleTime.Hour, settings.ScheduleTime.Minute, 0))

            ' Find the day
            Dim nextDate As Date? = GetNthDayOfTheWeekForMonth(startingAt, settings.ScheduleDay, WeekRank.FifthWeek, createdAt)
            checkedDate = CDate(nextDate)
            ' In a 30-day month starting on a Monday, the fifth Wednesday would be the 31st, which
            ' lands on the next month's 1st, so the fourth one, the 24th, is used.
            If checkedDate.Month <> startingAt.Month Then
                nextDate = GetNthDayOfTheWeekForMonth(startingAt, settings.ScheduleDay, WeekRank.FourthWeek, createdAt)
            End If

            If nextDate.Value <= startingAt Then
                ' Moving to day 1 keeps AddMonths from clamping the day; the helper reads only the
                ' year and month of this value.
                startingAt = New Date(startingAt.Year, startingAt.Month, 1, startingAt.Hour, startingAt.Minute, 0)
                startingAt = startingAt.AddMonths(1)
                nextDate = GetNthDayOfTheWeekForMonth(startingAt, settings.ScheduleDay, WeekRank.FifthWeek, createdAt)
                checkedDate = CDate(nextDate)
                If checkedDate.Month <> startingAt.Month Then
                    nextDate = GetNthDayOfTheWeekForMonth(startingAt, settings.ScheduleDay, WeekRank.FourthWeek, createdAt)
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

        Dim firstOfTheMonth As New Date(lastSyncDate.Year, lastSyncDate.Month, 1)
        Dim nextMonth As Date = firstOfTheMonth.AddMonths(1)
        Return GetFirstSyncDate(nextMonth, settings)
    End Function

#End Region
End Class
End Namespace
